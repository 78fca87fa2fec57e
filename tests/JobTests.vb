Imports Xunit
Imports Agilent.RALVITRA.EldaLor
Imports Agilent.RALVITRA.Solnono.InstrumentObjects
Imports Agilent.RALVITRA.Solnono.InstrumentObjects.ODACommon

''' <summary>
''' One test a job, through the engine as a host drives it, against the bench of stubs/bench.ini.
''' </summary>
<Collection("Engine")>
Public Class JobTests
    ''' <summary>
    ''' The collection fixture holds the one engine, its documents and its event log, so each test
    ''' starts from whatever earlier tests left; Configure and the Finally blocks put back what
    ''' later tests depend on.
    ''' </summary>
    Private ReadOnly F As EngineFixture

    ''' <summary>
    ''' xUnit passes the shared EngineFixture of the "Engine" collection to each instance of this
    ''' class it builds.
    ''' </summary>
    Public Sub New(ByVal oFixture As EngineFixture)
        F = oFixture
    End Sub

    ''' <summary>
    ''' Expected values are read from the stub bench's named figures, so the asserts follow the
    ''' bench settings instead of fixed numbers.
    ''' </summary>
    Private Shared Function Bench(ByVal sName As String) As Double
        Return Stubs.Bench.Setting(sName)
    End Function

    ''' <summary>
    ''' The device's dispersion in ps/nm at a set wavelength, which the laser emits with its error.
    ''' </summary>
    Private Shared Function Dispersion(ByVal dWavelength As Double) As Double
        ' The model is linear about the device's reference wavelength, and the laser's error is
        ' added because the laser emits the set value plus that error. For example, an error of
        ' 0.01 nm and a reference of 1550 nm put the set point 1549.25 at 1549.26, which is 0.74
        ' nm below the reference.
        Return Bench("DutDispersion") + Bench("DutDispersionSlope") * (dWavelength + Bench("LaserWavelengthError") - Bench("DutReferenceWavelength"))
    End Function

    Private Shared Function Loss(ByVal dWavelength As Double) As Double
        ' Loss uses the same linear model. The gain asserts compare against its negative, since a
        ' loss of L dB is a gain of -L dB.
        Return Bench("DutLoss") + Bench("DutLossSlope") * (dWavelength + Bench("LaserWavelengthError") - Bench("DutReferenceWavelength"))
    End Function

    Private Sub Configure(ByVal eMode As eDispersionMode, ByVal dStart As Double, ByVal dStop As Double, Optional ByVal dStep As Double = 0.5)
        ' ResetNormalization runs first, so earlier normalization results can't shift this
        ' measurement, and the modulator bias is put back at the bench peak.
        F.ResetNormalization()
        With F.Meas.Settings
            .DispersionMode = eMode
            .PortMode = ePortsEnabled.ePort1
            .XAxisParams.XAxisStart = dStart
            .XAxisParams.XAxisStop = dStop
            ' In stepped mode, 1549 to 1551 at 0.5 nm gives five points: 1549, 1549.5, 1550,
            ' 1550.5 and 1551.
            .Resolution.IncrementSteppedMode = dStep
            ' 801 swept points give 800 intervals. The swept test reads 800 dispersion values and
            ' group delay at indices 0 and 800.
            .Resolution.TracePointsSweptMode = ODAResolution.eTracePointsSweptMode.eSweptPoints801
            .Sensitivity.RFPower = 0
            .TriggerModeParams.TriggerType = eTriggerType.eSingle
            ' Manual length keeps a length step out of a run. The tests that want one switch to
            ' automatic after calling Configure.
            .Length.LengthMode = ODALength.eLengthMode.eManual
        End With
    End Sub

    ''' <summary>
    ''' The tests that reported a status, in order, as "eGD, eCD_PMD".
    ''' </summary>
    Private Shared Function Tests(ByVal oEvents As List(Of EngineEvent), ByVal eStatus As enumStatus) As String
        ' Only SweepProgress events carry a test type, in Args(2). The names are joined in arrival
        ' order, so an equality assert checks both which tests ran and their order.
        Return String.Join(", ", oEvents.Where(Function(e) e.Name = "SweepProgress" AndAlso CType(e.Args(0), enumStatus) = eStatus).Select(Function(e) CType(e.Args(2), enumTestType).ToString()))
    End Function

    <Fact>
    Public Sub StartBringsUpEveryInstrumentAndTakesTheLaserRange()
        ' Reading from index 0 includes the statuses raised while the fixture's constructor waited
        ' for initialization.
        Dim oStatuses As List(Of String) = F.Statuses(0)
        ' The engine starts initializing inside its constructor, before a host's handlers are
        ' attached, so the host may first hear of it when it completes.
        Assert.Equal(enumStatus.eComplete, CType(F.Events(0, "InitializationProgress").First(Function(e) CType(e.Args(0), enumStatus) <> enumStatus.eInProgress).Args(0), enumStatus))
        ' Each of the four drivers must report this exact status text once it is up.
        For Each sDriver As String In {"Phase driver", "Multi-Wavelength Meter driver", "Tunable Laser Source driver", "Optical Test Set driver"}
            Assert.Contains(sDriver & " initialized...", oStatuses)
        Next
        Assert.False(F.Engine.InitializationInProgress)
        Assert.Equal(enumEngineState.eIdle, F.Engine.EngineState)
        ' A count of 1 shows that all the tests share the single fixture engine.
        Assert.Equal(1, F.Engine.InstanceCount)
        ' The laser reports its sweep range, which the driver narrows by 0.75 nm and rounds.
        Assert.Equal(Math.Round(Bench("LaserMinWavelength") + 0.75), F.Meas.Settings.XAxisParams.ValidXAxisStartStop.LimitMin)
        Assert.Equal(Math.Round(Bench("LaserMaxWavelength") - 0.75), F.Meas.Settings.XAxisParams.ValidXAxisStartStop.LimitMax)
    End Sub

    <Fact>
    Public Sub SteppedMeasurementAfterALengthGivesTheBenchDispersionLossAndLength()
        Configure(eDispersionMode.eSTEPPED, 1549, 1551)
        F.Meas.Settings.Length.LengthMode = ODALength.eLengthMode.eAutomatic
        ' With automatic length and LengthBeforeEveryGDMeas, the absolute reference run measures
        ' length before group delay, which is the completion order "eMeasureLength, eGD".
        F.Meas.Settings.Length.LengthBeforeEveryGDMeas = True
        Dim oEvents As List(Of EngineEvent) = F.Run(enumAcquisitionMode.eAbsoluteReference)

        Assert.Equal("eMeasureLength, eGD", Tests(oEvents, enumStatus.eComplete))
        ' Five stepped points give five updates whose group delay is valid, one per wavelength.
        Assert.Equal(5, oEvents.Where(Function(e) e.Name = "NewDataUpdate" AndAlso CType(e.Args(0), tstObject.structUpdateData).GD.bValid).Count())
        Dim oPort As ODAMeasPort = F.Meas.Results.Port1
        For i As Integer = 0 To 3
            ' Four dispersion values come from five delays, one per neighbouring pair. Each is
            ' expected at the pair's midpoint: 1549.25, 1549.75, 1550.25 and 1550.75.
            Assert.InRange(oPort.CD.RawData(i), Dispersion(1549.25 + 0.5 * i) - 0.5, Dispersion(1549.25 + 0.5 * i) + 0.5)
        Next
        For i As Integer = 0 To 4
            ' Gain is read at the five set points themselves, within 0.02 dB of minus the loss
            ' there.
            Assert.InRange(oPort.Gain.RawData(i), -Loss(1549 + 0.5 * i) - 0.02, -Loss(1549 + 0.5 * i) + 0.02)
        Next
        ' ResetNormalization set the reference length to 0, so the measured length is the whole
        ' device length.
        Assert.InRange(oPort.FiberLengthResults, Bench("DutLength") - 0.1, Bench("DutLength") + 0.1)
    End Sub

    <Fact>
    Public Sub PmdMeasurementGivesTheBenchDgdAndPdl()
        ' PMD mode runs the single combined test eCD_PMD, which also yields a dispersion value at
        ' the first midpoint.
        Configure(eDispersionMode.ePMD, 1549, 1551)
        Dim oEvents As List(Of EngineEvent) = F.Run(enumAcquisitionMode.eAbsoluteReference)

        Assert.Equal("eCD_PMD", Tests(oEvents, enumStatus.eComplete))
        Dim oPort As ODAMeasPort = F.Meas.Results.Port1
        Assert.True(oPort.PMD.Enabled And oPort.PDL.Enabled)
        ' DGD and PDL are averaged over all points and may lie within 25% either side of the bench
        ' figures.
        Assert.InRange(oPort.PMD.RawData.Average(), 0.75 * Bench("DutDGD"), 1.25 * Bench("DutDGD"))
        Assert.InRange(oPort.PDL.RawData.Average(), 0.75 * Bench("DutPDL"), 1.25 * Bench("DutPDL"))
        Assert.InRange(oPort.CD.RawData(0), Dispersion(1549.25) - 0.5, Dispersion(1549.25) + 0.5)
    End Sub

    <Fact>
    Public Sub SweptMeasurementGivesTheBenchDispersionOverTheRange()
        ' The 10 nm swept range is centred on 1550 nm.
        Configure(eDispersionMode.eSWEPT, 1545, 1555)
        Dim oEvents As List(Of EngineEvent) = F.Run(enumAcquisitionMode.eAbsoluteReference)

        Assert.Equal("eGD_CD", Tests(oEvents, enumStatus.eComplete))
        Dim oPort As ODAMeasPort = F.Meas.Results.Port1
        ' Dispersion has one value per interval, 800 in all, while group delay keeps all 801
        ' points, indexed 0 to 800.
        Assert.Equal(800, oPort.CD.RawData.Length)
        ' Over the range the mean dispersion is the one at its centre.
        Assert.InRange(oPort.CD.RawData.Average(), Dispersion(1550) - 1, Dispersion(1550) + 1)
        ' With dispersion linear in wavelength, the delay change over the span is the centre
        ' dispersion times 10 nm. For example, 17 ps/nm gives 170 ps.
        Dim dDelayChange As Double = Dispersion(1550) * 10
        Assert.InRange(oPort.GD.RawData(800) - oPort.GD.RawData(0), dDelayChange - 1, dDelayChange + 1)
        ' Index 400 is the middle of the 801 points, which is 1550 nm.
        Assert.InRange(oPort.Gain.RawData(400), -Loss(1550) - 0.05, -Loss(1550) + 0.05)
    End Sub

    <Fact>
    Public Sub ContinuousMeasurementRepeatsUntilAborted()
        Configure(eDispersionMode.eSWEPT, 1549, 1551)
        F.Meas.Settings.TriggerModeParams.TriggerType = eTriggerType.eContinuous
        ' The continuous trigger repeats the swept test until the third data update, then aborts.
        ' The assert after it needs at least two completed sweeps before the abort.
        Dim oEvents As List(Of EngineEvent) = F.RunUntilAborted(enumAcquisitionMode.eAbsoluteReference, "NewDataUpdate", 3)

        Assert.StartsWith("eGD_CD, eGD_CD", Tests(oEvents, enumStatus.eComplete))
        ' The last TriggerProgress of the run reports eAborted, not eComplete.
        Assert.Equal(enumStatus.eAborted, CType(oEvents.Last(Function(e) e.Name = "TriggerProgress").Args(0), enumStatus))
        Assert.InRange(F.Meas.Results.Port1.CD.RawData.Average(), Dispersion(1550) - 3, Dispersion(1550) + 3)
    End Sub

    <Fact>
    Public Sub NormalizationCalibratesTheStationAndTakesTheReference()
        Configure(eDispersionMode.eSTEPPED, 1549, 1551)
        F.Meas.Settings.Length.LengthMode = ODALength.eLengthMode.eAutomatic
        F.Norm.ModBiasVoltage.RawDataValue = 0
        ' A bias of 0 with the bias step enabled, together with PDA enabled, brings the bias
        ' search and the PDA calibration into the relative reference run.
        F.Norm.ModBiasVoltage.Enabled = True
        F.Norm.PDAEnabled = True
        ' Normalization gets 300 s instead of the default 120, since it runs five tests.
        Dim oEvents As List(Of EngineEvent) = F.Run(enumAcquisitionMode.eRelativeReference, 300)
        ' PDA is switched off again at once, so later runs on the shared documents don't include
        ' the calibration.
        F.Norm.PDAEnabled = False

        Assert.Equal("eQuickModBias, eWavelengthCorrection, ePDACalibration, eMeasureLength, eGD", Tests(oEvents, enumStatus.eComplete))
        ' The bias search must land within 0.05 V of the bench's modulator peak, starting from 0.
        Assert.InRange(F.Norm.ModBiasVoltage.RawDataValue, Bench("ModulatorPeakBias") - 0.05, Bench("ModulatorPeakBias") + 0.05)
        ' The offset is what the laser must be set off by to emit the wavelength asked for.
        Assert.InRange(F.Norm.WavelengthOffset.RawDataValue, -Bench("LaserWavelengthError") - 0.0005, -Bench("LaserWavelengthError") + 0.0005)
        Dim oPort As ODANormPort = F.Norm.Results.Port1
        Dim aoElements As ODAPdaDataElement() = oPort.PDA.PDAArray(0).PDAElements
        ' Element i was taken at the laser's minimum attenuation plus i dB.
        Assert.Equal(CInt(Bench("LaserMaxAttenuation") - Bench("LaserMinAttenuation")) + 1, aoElements.Length)
        ' Elements 0 and 30 were taken 30 dB apart in attenuation, so their gains must differ by
        ' 30 dB within 0.2.
        Assert.InRange(aoElements(0).Gain - aoElements(30).Gain, 29.8, 30.2)
        ' Sigma at element 39, the one the noise lookup reads, must be larger than at the lowest
        ' attenuation.
        Assert.True(aoElements(39).SigmaGain > aoElements(0).SigmaGain)
        ' Element 40 exists but holds NaN, so calibrated sigma is present only up to index 39.
        Assert.True(Double.IsNaN(aoElements(40).SigmaGain))
        Assert.InRange(oPort.FiberLengthResults, Bench("DutLength") - 0.1, Bench("DutLength") + 0.1)
        Assert.Equal(5, oPort.GD.RawData.Length)
        ' Five stepped points span 2 nm, so the delay change from the first point to the last is
        ' about twice the centre dispersion.
        Assert.InRange(oPort.GD.RawData(4) - oPort.GD.RawData(0), Dispersion(1550) * 2 - 1, Dispersion(1550) * 2 + 1)
    End Sub

    <Fact>
    Public Sub DriftMonitorFollowsTheBenchDrift()
        Configure(eDispersionMode.eSTEPPED, 1549, 1551)
        ' The drift run is aborted once 20 drift readings have arrived, and only those readings
        ' are kept.
        Dim oReadings As List(Of EngineEvent) = F.RunUntilAborted(enumAcquisitionMode.eDriftMonitor, "NewPowerDriftMonitorData", 20).
            Where(Function(e) e.Name = "NewPowerDriftMonitorData").ToList()
        ' Args(2) is the Stopwatch time in seconds that the fixture added when it recorded each
        ' reading.
        Dim adTime = oReadings.Select(Function(e) CDbl(e.Args(2))).ToArray()
        Dim adDrift = oReadings.Select(Function(e) CType(e.Args(0), tstObject.structUpdateData).DriftMonitor.dData).ToArray()
        Dim dSlope, dIntercept As Double
        glbUtilities.LinearCurveFit(adTime, adDrift, dSlope, dIntercept)
        ' The fitted slope is per second, so times 60 gives per minute, which must lie within 20%
        ' of DutDrift.
        Assert.InRange(dSlope * 60, 0.8 * Bench("DutDrift"), 1.2 * Bench("DutDrift"))
        Dim dPower As Double = CType(oReadings.Last().Args(1), tstObject.structUpdateData).PowerMonitor.dData
        ' The power monitor must read the laser's high power less the device loss at 1550 nm,
        ' within 0.05 dB.
        Assert.InRange(dPower, F.Meas.Settings.TLSParams.TLSHighPower - Loss(1550) - 0.05, F.Meas.Settings.TLSParams.TLSHighPower - Loss(1550) + 0.05)
    End Sub

    <Fact>
    Public Sub QuickModBiasFindsTheModulatorPeak()
        Configure(eDispersionMode.eSTEPPED, 1549, 1551)
        ' Starting the bias at 0 makes the search move it to the peak.
        F.Norm.ModBiasVoltage.RawDataValue = 0
        F.Run(enumAcquisitionMode.eQuickModBias)

        Assert.InRange(F.Norm.ModBiasVoltage.RawDataValue, Bench("ModulatorPeakBias") - 0.05, Bench("ModulatorPeakBias") + 0.05)
        ' The found bias must also be the voltage on DAC channel 1, equal to six decimal places.
        Assert.Equal(F.Norm.ModBiasVoltage.RawDataValue, Stubs.Bench.DacVoltage(1), 6)
    End Sub

    <Fact>
    Public Sub LengthMeasurementGivesTheBenchLengthLessTheReference()
        Configure(eDispersionMode.eSTEPPED, 1549, 1551)
        ' With a reference length of 5, the measured length is the device length less 5. For
        ' example, a device of 25 gives 20.
        F.Norm.Results.Port1.FiberLengthResults = 5
        Dim oEvents As List(Of EngineEvent) = F.Run(enumAcquisitionMode.eMeasureLength)

        Dim dExpected As Double = Bench("DutLength") - 5
        Assert.InRange(F.Meas.Results.Port1.FiberLengthResults, dExpected - 0.1, dExpected + 0.1)
        Dim oUpdate As tstObject.structUpdateData = CType(oEvents.Last(Function(e) e.Name = "NewDataUpdate").Args(0), tstObject.structUpdateData)
        ' The last data update must carry the same length the results hold.
        Assert.Equal(F.Meas.Results.Port1.FiberLengthResults, oUpdate.Length.dData)
    End Sub

    <Fact>
    Public Sub AbortStopsARunningTestAndIsReportedWhenIdle()
        Configure(eDispersionMode.eSTEPPED, 1545, 1555)
        ' 1545 to 1555 at 0.5 nm gives 21 points. Aborting after the first update leaves the last
        ' point, index 20, at NaN.
        Dim oEvents As List(Of EngineEvent) = F.RunUntilAborted(enumAcquisitionMode.eAbsoluteReference, "NewDataUpdate", 1)

        Assert.Equal(enumStatus.eAborted, CType(oEvents.Last(Function(e) e.Name = "TriggerProgress").Args(0), enumStatus))
        ' The engine posts this status while it cancels.
        Assert.Contains("Attempting to cancel the measurement.  Please be patient...", oEvents.Where(Function(e) e.Name = "NewStatus").Select(Function(e) CStr(e.Args(2))))
        Assert.True(Double.IsNaN(F.Meas.Results.Port1.GD.RawData(20)))

        Dim iFrom As Integer = F.EventCount
        F.Engine.Abort()
        ' Abort called while idle still raises exactly one TriggerProgress, and it reports
        ' eAborted.
        Assert.Equal(enumStatus.eAborted, CType(F.Events(iFrom, "TriggerProgress").Single().Args(0), enumStatus))
    End Sub

    <Fact>
    Public Sub PresetInitializesTheInstrumentsAgain()
        Dim iFrom As Integer = F.EventCount
        F.Engine.Preset()
        ' Both conditions are waited on, the two InitializationProgress events and the flag going
        ' false, before anything is checked.
        EngineFixture.WaitUntil(Function() F.Events(iFrom, "InitializationProgress").Count = 2 And Not F.Engine.InitializationInProgress, 60)

        Assert.Equal("eInProgress, eComplete", String.Join(", ", F.Events(iFrom, "InitializationProgress").Select(Function(e) e.Args(0).ToString())))
        Assert.Contains("Tunable Laser Source driver initialized...", F.Statuses(iFrom))
        Configure(eDispersionMode.eSTEPPED, 1550, 1550.5)
        ' A measurement after Preset shows the drivers work again.
        F.Run(enumAcquisitionMode.eAbsoluteReference)
        Assert.InRange(F.Meas.Results.Port1.CD.RawData(0), Dispersion(1550.25) - 0.5, Dispersion(1550.25) + 0.5)
    End Sub

    <Fact>
    Public Sub LaserStateSwitchesTheLaserOutput()
        F.Engine.LaserState(enumOnOff.eOff)
        ' The stub bench records the laser output state, so each call can be checked there
        ' directly.
        Assert.False(Stubs.Bench.LaserOutputOn)
        F.Engine.LaserState(enumOnOff.eOn)
        Assert.True(Stubs.Bench.LaserOutputOn)
    End Sub

    <Fact>
    Public Sub ForcedLambdaZeroHoldsTheEngineUntilTheLaserHasSettled()
        Dim iFrom As Integer = F.EventCount
        F.Engine.ForceLambdaZero()
        EngineFixture.WaitUntil(Function() F.Events(iFrom, "LambdaZeroProgress").Count = 2, 30)

        Dim oProgress As List(Of EngineEvent) = F.Events(iFrom, "LambdaZeroProgress")
        Assert.Equal(enumStatus.eInProgress, CType(oProgress(0).Args(0), enumStatus))
        ' The fixture records the engine state as each LambdaZeroProgress event fires, so the
        ' first event shows eLZ_InProgress.
        Assert.Equal(enumEngineState.eLZ_InProgress, CType(oProgress(0).Args(1), enumEngineState))
        Assert.Equal(enumStatus.eComplete, CType(oProgress(1).Args(0), enumStatus))
        Assert.Equal(enumEngineState.eIdle, F.Engine.EngineState)
        Assert.Contains("Laser Settling Complete.", F.Statuses(iFrom))
    End Sub

    <Fact>
    Public Sub SettlingWatchPredictsWhenTheLaserNeedsALambdaZero()
        ' The first check after a lambda zero has one sample and no estimate; the next comes
        ' a minute later.
        Dim fEstimate As Func(Of EngineEvent, Boolean) = Function(e) CDbl(e.Args(0)) > 0 And CDbl(e.Args(0)) < 1440
        ' Only a check whose remaining time lies strictly between 0 and 1440 counts. The wait
        ' allows 150 s, enough for a second check.
        EngineFixture.WaitUntil(Function() F.Events(0, "LambdaZeroProbability").Any(fEstimate), 150)

        Dim oCheck As EngineEvent = F.Events(0, "LambdaZeroProbability").First(fEstimate)
        ' The remaining minutes are the zero window divided by the drift rate. For example, 0.3 at
        ' 0.01 per minute gives 30, and the estimate must fall within the 15 minutes below that.
        Dim dWindowMinutes As Double = Bench("LaserZeroWindow") / Math.Abs(Bench("LaserTemperatureDrift"))
        Assert.InRange(CDbl(oCheck.Args(0)), dWindowMinutes - 15, dWindowMinutes)
        Assert.Equal(enumTLSSettlingProbability.OK, CType(oCheck.Args(1), enumTLSSettlingProbability))
    End Sub

    <Fact>
    Public Sub HeaterWarmsUpAndRefusesANewSetPointMeanwhile()
        ' A new set point needs heater readings from a hold, which the warm-up reaches only
        ' minutes after it starts.
        Dim iFrom As Integer = F.EventCount
        F.Engine.FindHeaterSetPoint()
        ' A set point asked for at once is refused with code 1450, because the warm-up has not
        ' reached a hold yet.
        Assert.Contains("1450 - Unable to Pick a new Set Point while waiting for temperature stabilization.", F.Statuses(iFrom))

        ' This waits up to 240 s for the heater to report InHold, then checks that the first code
        ' recorded was SlightlyLow.
        EngineFixture.WaitUntil(Function() F.Events(0, "NewHeaterCode").Any(Function(e) CType(e.Args(0), enumHeaterCode) = enumHeaterCode.InHold), 240)
        Dim oCodes = F.Events(0, "NewHeaterCode").Select(Function(e) CType(e.Args(0), enumHeaterCode)).ToList()
        Assert.Equal(enumHeaterCode.SlightlyLow, oCodes(0))
    End Sub

    <Fact>
    Public Sub UpdateReferencesHandsTheInstrumentsNewDocuments()
        Dim oMeas As New ODAMeasure, oNorm As New ODANormal
        oNorm.ModBiasVoltage.RawDataValue = -1.5
        oNorm.CustomNormalizationRange = True
        Try
            ' UpdateReferences must fill the new documents: detection flags and laser limits in
            ' the settings, the custom range cleared, XStart set to LimitMin, and the bias of -1.5
            ' applied to DAC channel 1.
            F.Engine.UpdateReferences(oMeas, oNorm)
            Assert.True(oMeas.Settings.MWMParams.Detected And oMeas.Settings.MWMParams.Enabled)
            Assert.Equal(F.Meas.Settings.XAxisParams.ValidXAxisStartStop.LimitMax, oMeas.Settings.XAxisParams.ValidXAxisStartStop.LimitMax)
            Assert.False(oNorm.CustomNormalizationRange)
            Assert.Equal(oMeas.Settings.XAxisParams.ValidXAxisStartStop.LimitMin, oNorm.XStart)
            Assert.Equal(-1.5, Stubs.Bench.DacVoltage(1))
        Finally
            ' The fixture's own documents are handed back even if an assert fails, so later tests
            ' drive F.Meas and F.Norm.
            F.Engine.UpdateReferences(F.Meas, F.Norm)
        End Try
    End Sub

    <Fact>
    Public Sub SweptTimeEstimateUsesTheFastestSpeedTheBandwidthAllows()
        ' A 40 nm span at 1 kHz IF bandwidth with 801 points must give an estimate of exactly 1.0.
        Assert.Equal(1.0, F.Engine.QuickSetup_SWEPT_TimeEstimate(40, ODASensitivity.eIFBandwidth.e1kHz, ODAResolution.eTracePointsSweptMode.eSweptPoints801))
    End Sub

    <Fact>
    Public Sub AnalyzerHardwareErrorsReachTheStatus()
        Configure(eDispersionMode.eSTEPPED, 1550, 1550.5)
        ' An RF power 2 above the source's maximum leveled power makes the analyzer report
        ' UNLEVELED.
        F.Meas.Settings.Sensitivity.RFPower = Bench("SourceMaxLeveledPower") + 2
        Dim oEvents As List(Of EngineEvent)
        Try
            oEvents = F.Run(enumAcquisitionMode.eAbsoluteReference)
        Finally
            ' The power is reset even if the run times out, so later tests measure at 0.
            F.Meas.Settings.Sensitivity.RFPower = 0
        End Try

        ' The summary of the error status ends with " - Phase Driver Error", and its details, in
        ' Args(3), carry the analyzer's text.
        Dim oError As EngineEvent = oEvents.First(Function(e) e.Name = "NewStatus" AndAlso CStr(e.Args(2)).EndsWith(" - Phase Driver Error"))
        Assert.Equal(EventLogEntryType.Error, CType(oError.Args(0), EventLogEntryType))
        Assert.Contains("UNLEVELED", CStr(oError.Args(3)))
    End Sub

    <Fact>
    Public Sub TriggerIsRefusedWhileATestRunsOrWithTooManyPoints()
        ' 1520 to 1570 at 0.004 nm is 50 / 0.004 + 1 = 12,501 points, over the 10,001 limit, so
        ' the trigger reads back False.
        Configure(eDispersionMode.eSTEPPED, 1520, 1570, 0.004)
        Dim iFrom As Integer = F.EventCount
        F.Engine.Trigger(enumAcquisitionMode.eAbsoluteReference) = True
        Assert.False(F.Engine.Trigger(enumAcquisitionMode.eAbsoluteReference))
        Assert.Contains("Too many Trace Points!  Trace Points cannot be greater than 10,001", F.Statuses(iFrom))

        Configure(eDispersionMode.eSTEPPED, 1549, 1551)
        ' A drift monitor keeps the engine running, so the second trigger below is refused with
        ' code 1600.
        F.Engine.Trigger(enumAcquisitionMode.eDriftMonitor) = True
        EngineFixture.WaitUntil(Function() F.Engine.EngineState = enumEngineState.eRunning, 10)
        iFrom = F.EventCount
        F.Engine.Trigger(enumAcquisitionMode.eAbsoluteReference) = True
        Assert.Contains("1600 - Unable to trigger while a test is in progress.", F.Statuses(iFrom))
        ' The run is aborted and the test waits for idle, so the next test finds the engine free.
        F.Engine.Abort()
        EngineFixture.WaitUntil(Function() F.Events(iFrom, "TriggerProgress").Any(Function(e) CType(e.Args(0), enumStatus) = enumStatus.eAborted), 30)
        EngineFixture.WaitUntil(Function() F.Engine.EngineState = enumEngineState.eIdle, 10)
    End Sub

End Class
