Imports Xunit
Imports Agilent.RALVITRA.Solnono
Imports Agilent.RALVITRA.Solnono.InstrumentObjects

Public Class DocumentTests
    <Fact>
    Public Sub ResultArraysAreSizedAsTheTestsIndexThem()
        ' RedimRawData takes a fill value and an upper bound, not a count, so a bound of 4 gives
        ' five elements, each set to NaN.
        Dim oTrace As New ODAResultArray
        oTrace.RedimRawData(Double.NaN, 4)
        Assert.Equal(5, oTrace.RawData.Length)
        Assert.All(oTrace.RawData, Sub(d) Assert.True(Double.IsNaN(d)))

        ' The PDA noise lookup reads element 39 whatever the attenuation range.
        Dim oTable As New ODAPdaTable
        ' A bound of 10 still leaves 40 elements, so index 39 exists for the noise lookup at any
        ' range. A bound of 60 gives 61, and its last element is created rather than left Nothing.
        oTable.ReDimArray(0, 10)
        Assert.Equal(40, oTable.PDAArray(0).PDAElements.Length)
        oTable.ReDimArray(1, 60)
        Assert.Equal(61, oTable.PDAArray(1).PDAElements.Length)
        Assert.NotNull(oTable.PDAArray(1).PDAElements(60))
    End Sub

    <Fact>
    Public Sub AWavelengthOutsideTheValidRangeIsRefused()
        Dim oAxis As ODAXAxis = New ODASettings().XAxisParams
        oAxis.ValidXAxisStartStop.LimitMin = 1511
        oAxis.ValidXAxisStartStop.LimitMax = 1639
        ' The stop setter checks against ValidXAxisStartStop and throws ODAValidationException for
        ' 1640. It accepts 1639, so LimitMax itself is inside the valid range.
        Assert.Throws(Of ODAValidationException)(Sub() oAxis.XAxisStop = 1640)
        oAxis.XAxisStop = 1639
        Assert.Equal(1639, oAxis.XAxisStop)
    End Sub

    <Fact>
    Public Sub TheNormalizationKeepsTheSettingsInForceWhenItWasTaken()
        Dim oMeas As New ODAMeasure, oNorm As New ODANormal
        oMeas.Settings.PortMode = ODACommon.ePortsEnabled.ePort2
        oMeas.Settings.XAxisParams.XAxisStart = 1530
        ' Both changes made after this call, the top-level PortMode and the nested XAxisStart,
        ' must not show in MeasSettingsCopy, so the saved copy must not share the settings object
        ' or its XAxisParams.
        oNorm.SaveMeasurementCopy(oMeas.Settings)
        oMeas.Settings.PortMode = ODACommon.ePortsEnabled.ePort1
        oMeas.Settings.XAxisParams.XAxisStart = 1540
        Assert.Equal(ODACommon.ePortsEnabled.ePort2, oNorm.MeasSettingsCopy.PortMode)
        Assert.Equal(1530, oNorm.MeasSettingsCopy.XAxisParams.XAxisStart)
    End Sub

    <Fact>
    Public Sub SmoothingKeepsOnlyTheFullyOverlappedPoints()
        Dim adSmoothed() As Double = Nothing
        ' A 3-tap kernel over 5 points leaves 5 - 3 + 1 = 3 outputs. The first is 0.25·1 + 0.5·2 +
        ' 0.25·3 = 2, so the ends, where the kernel would run past the data, are dropped rather
        ' than padded.
        Call New SmoothFIR.Filter().Smooth({1.0, 2.0, 3.0, 4.0, 5.0}, {0.25, 0.5, 0.25}, adSmoothed)
        Assert.Equal(New Double() {2.0, 3.0, 4.0}, adSmoothed)
    End Sub
End Class
