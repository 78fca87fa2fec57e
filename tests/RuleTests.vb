Imports Xunit
Imports Agilent.RALVITRA.EldaLor
Imports Agilent.RALVITRA.Solnono.InstrumentObjects

''' <summary>
''' The rules that the jobs rest on.
''' </summary>
<Collection("Engine")>
Public Class RuleTests
    Private ReadOnly F As EngineFixture

    ''' <summary>
    ''' xUnit passes in the one EngineFixture that is shared by every class in the "Engine"
    ''' collection, so all these tests use the same engine.
    ''' </summary>
    Public Sub New(ByVal oFixture As EngineFixture)
        F = oFixture
    End Sub

    <Fact>
    Public Sub SweptTimeEstimateTakesTheBandBelowTheSampleCountAndRefusesTooLowARate()
        ' 10 nm at 30 Hz with 1601 points: rate 47.6 gives a count of 0.21, in the 0.2 band.
        Assert.Equal(50.0, F.Engine.QuickSetup_SWEPT_TimeEstimate(10, ODASensitivity.eIFBandwidth.e30Hz, ODAResolution.eTracePointsSweptMode.eSweptPoints1601), 9)
        ' Half a nanometre at the same bandwidth and point count gives too low a rate, so no band
        ' applies and the call throws; the error number checked is 1601.
        Dim oError As ODA_SettingsConflictException = Assert.Throws(Of ODA_SettingsConflictException)(
            Function() F.Engine.QuickSetup_SWEPT_TimeEstimate(0.5, ODASensitivity.eIFBandwidth.e30Hz, ODAResolution.eTracePointsSweptMode.eSweptPoints1601))
        Assert.Equal(1601, oError.Number)
    End Sub

    <Fact>
    Public Sub LinearInterpolationInterpolatesInsideAndKeepsTheEndsOutside()
        ' The trace starts at 100 with a step of 0.5 and ends at 101.5, so its four points sit at
        ' 100, 100.5, 101 and 101.5.
        Dim adTrace As Double() = {10.0, 20.0, 40.0, Double.NaN}
        ' 100.75 is halfway between 100.5 (20) and 101 (40), so the result is 30.
        Assert.Equal(30.0, glbUtilities.LinearInterpolation(adTrace, 100, 101.5, 0.5, 100.75), 9)
        ' A position before the start of the trace returns the first point rather than
        ' extrapolating.
        Assert.Equal(10.0, glbUtilities.LinearInterpolation(adTrace, 100, 101.5, 0.5, 99))
        ' In the last interval a NaN last point gives the point before it.
        Assert.Equal(40.0, glbUtilities.LinearInterpolation(adTrace, 100, 101.5, 0.5, 101.25))
        ' When the first point of the interval is NaN, the expected result is 0.
        Assert.Equal(0.0, glbUtilities.LinearInterpolation({Double.NaN, 1.0}, 100, 100.5, 0.5, 100.25))
    End Sub

    <Fact>
    Public Sub PdaCorrectionSubtractsThePhaseErrorAtEachGain()
        ' Builds a table of 41 elements, where element i has gain -i and phase 0.1*i, so gains run
        ' from 0 down to -40.
        Dim oPort As New ODANormPort
        oPort.PDA.ReDimArray(0, 40)
        For i As Integer = 0 To 40
            oPort.PDA.PDAArray(0).PDAElements(i).Gain = -i
            oPort.PDA.PDAArray(0).PDAElements(i).Phase = 0.1 * i
        Next
        oPort.PDA.Enabled = True
        Dim adCorrected() As Double = Nothing

        ' Gain 1 is above the table, so it takes the phase at gain 0 and 10 stays 10. Gain -2.5
        ' interpolates a phase of 0.25, giving 9.75. Gain -50 is below the table, so it clamps to
        ' the phase at -40, which is 4, giving 6.
        glbUtilities.PDA_CorrectPhaseArray(True, oPort, {1.0, -2.5, -50.0}, {10.0, 10.0, 10.0}, adCorrected)
        Assert.Equal(10.0, adCorrected(0), 9)
        Assert.Equal(9.75, adCorrected(1), 9)
        Assert.Equal(6.0, adCorrected(2), 9)

        ' When the first argument is False, the phase comes back unchanged even though the table
        ' is enabled.
        glbUtilities.PDA_CorrectPhaseArray(False, oPort, {-2.5}, {10.0}, adCorrected)
        Assert.Equal(10.0, adCorrected(0))
    End Sub

End Class
