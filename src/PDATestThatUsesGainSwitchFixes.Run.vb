Imports Agilent.RALVITRA.Solnono.InstrumentObjects
Imports Agilent.RALVITRA.Solnono.InstrumentObjects.ODACommon

Partial Friend Class PDATestThatUsesGainSwitchFixes

    ''' <summary>
    ''' Runs the gain-stage subtest, then tstPDA's attenuation sweep from the maximum attenuation
    ''' down to the minimum: a noise sweep and a PDA sweep per dB. Each port's tracker follows the
    ''' measured gain; when it predicts the next reading will cross the receiver's switch point,
    ''' the next gain stage is set, the analyzer is given GAIN_SWITCH_SETTLE_TIME to settle, and
    ''' the phase offset is moved by the phase step between the old and the new stage.
    ''' </summary>
    Public Overrides Function Run(ByRef NewData_P1 As structUpdateData, ByRef NewData_P2 As structUpdateData, ByRef CheckStatusMsg As Boolean, Optional ByRef SleepInterval As Integer = 10) As Boolean
        ' Run is called repeatedly and advances one state per call, so these Static locals carry
        ' values between calls of the same instance. The flag bSweepStarted is shared by the laser
        ' set-up, the PNA sweeps and the settle sweep, and each phase sets it back to False before
        ' it moves on.
        Static bSweepStarted As Boolean
        Static dStartAtten, dStopAtten As Double
        Static iPoint As Integer
        Static dtSwitchTime As Date
        Static adPhaseBeforeSwitch(1) As Double
        ' Index 0 is port 1 and index 1 is port 2, so one loop handles both ports alike.
        Dim abPortEnabled() As Boolean = {m_Port1Enabled, m_Port2Enabled}
        Dim aoTrackers() As GainSwitchTracker = {m_oGSTrackerPort1, m_oGSTrackerPort2}
        Dim aiNoiseRefs() As Integer = {m_PNA_NoiseMeasRef1, m_PNA_NoiseMeasRef2}
        Dim aiPDARefs() As Integer = {m_PNA_PDAMeasRef1, m_PNA_PDAMeasRef2}
        Dim aoPorts() As ODANormPort = {m_oNorm.Results.Port1, m_oNorm.Results.Port2}
        Dim adGain(), adPhase(), adSmoothedGain(), adSmoothedPhase() As Double
        Dim oElement As ODAPdaDataElement

        Try
            ' The flag is cleared on every call and set only in eInitData, so it reads True for
            ' just the call that sets the estimate.
            NewData_P1.bTimeEstimateReady = False
            Select Case NextState
                Case enumPDAState.eDemoMode
                    ' Run returns True to mark the test as finished; every other call leaves it
                    ' False.
                    Run = True
                Case enumPDAState.eInit
                    bSweepStarted = False
                    NextState = enumPDAState.eInitiateGainStages
                Case enumPDAState.eInitiateGainStages
                    m_otstGainStages.Initiate()
                    NextState = enumPDAState.eRunGainStages
                Case enumPDAState.eRunGainStages
                    ' The gain-stage subtest is driven through its own Run, one step per call,
                    ' until it reports that it has finished.
                    If m_otstGainStages.Run(NewData_P1, NewData_P2, CheckStatusMsg, SleepInterval) Then NextState = enumPDAState.eInitTLS
                Case enumPDAState.eInitTLS
                    ' If the laser cannot be acquired, the state is retried on the next call. The
                    ' lock is held across calls until bit &H20 of the status byte is set, and only
                    ' then is it released.
                    If m_oTLS.ThreadProtection(Me.GetType().Name, instAg816x.eThreadProtection.eAcquire) Then
                        If Not bSweepStarted Then
                            bSweepStarted = True
                            m_oTLS.SetOutputPath(m_TLSPowerSelect)
                            m_oTLS.AttenuationAuto = False
                            m_oTLS.Power = FindTLSMaxPower()
                            m_oTLS.OutputState = True
                            ' The sweep index counts down from stop − start to 0, and the
                            ' attenuation set is dStartAtten + iPoint. With limits 0 and 60 dB,
                            ' this gives 61 points from 60 dB down to 0 dB.
                            dStartAtten = m_oTLS.AttenuationLimit(instAg816x.enumMinMax.eMin)
                            dStopAtten = m_oTLS.AttenuationLimit(instAg816x.enumMinMax.eMax)
                            m_oTLS.Attenuation = dStartAtten
                            m_oTLS.SetWavelength(m_TLS_WaveLength, True)
                        ElseIf (m_oTLS.Reg_STB() And &H20) = &H20 Then
                            bSweepStarted = False
                            m_oTLS.ThreadProtection(Me.GetType().Name, instAg816x.eThreadProtection.eRelease)
                            NextState = enumPDAState.eInitPNA
                        End If
                    End If
                Case enumPDAState.eInitPNA
                    PNA_SendSettings()
                    NextState = enumPDAState.eFindPhaseOffset
                Case enumPDAState.eFindPhaseOffset
                    For iPort As Integer = 0 To 1
                        If abPortEnabled(iPort) Then
                            ' The offset of each enabled port's noise trace and PDA trace is set
                            ' to that trace's present mean phase.
                            m_oPNA.SetPhaseOffset(aiNoiseRefs(iPort), m_oPNA.GetMean(aiNoiseRefs(iPort), AgilentPNA835x.NADataFormat.naDataFormat_Phase))
                            m_oPNA.SetPhaseOffset(aiPDARefs(iPort), m_oPNA.GetMean(aiPDARefs(iPort), AgilentPNA835x.NADataFormat.naDataFormat_Phase))
                        End If
                    Next
                    NextState = enumPDAState.eInitGainSwitchTracker
                Case enumPDAState.eInitGainSwitchTracker
                    For iPort As Integer = 0 To 1
                        ' Both trackers receive their switch points even when a port is disabled,
                        ' so SetGainStageBits always finds them initialized.
                        aoTrackers(iPort).Init(m_oPNA.GainStageSwitchPointHigh(CType(iPort, instAg880x.enumPNASource)), m_oPNA.GainStageSwitchPointLow(CType(iPort, instAg880x.enumPNASource)))
                        If abPortEnabled(iPort) Then
                            Dim dOffset As Double
                            m_oPNA.GetPhaseOffset(aiPDARefs(iPort), dOffset)
                            aoTrackers(iPort).InitialPhaseOffset = dOffset
                        End If
                    Next
                    SetGainStageBits()
                    NextState = enumPDAState.eInitData
                Case enumPDAState.eInitData
                    For iPort As Integer = 0 To 1
                        If abPortEnabled(iPort) Then
                            ' The span is converted to an Integer upper bound. ReDimArray raises
                            ' it to at least 39, so a 60 dB span gives 61 elements and a 10 dB
                            ' span gives 40.
                            aoPorts(iPort).PDA.ReDimArray(0, dStopAtten - dStartAtten)
                            aoPorts(iPort).PDA.PDAArray(0).ModulationFrequency = m_PNA_ModFreq
                        End If
                    Next
                    ' This estimate is a fixed value and does not depend on the attenuation span.
                    m_EstimatedTestTime = 420
                    NewData_P1.bTimeEstimateReady = True
                    iPoint = dStopAtten - dStartAtten
                    NextState = enumPDAState.eSetAttenAndModFreq
                Case enumPDAState.eSetAttenAndModFreq
                    If m_oTLS.ThreadProtection(Me.GetType().Name, instAg816x.eThreadProtection.eAcquire) Then
                        m_oTLS.Attenuation = dStartAtten + iPoint
                        ' SleepInterval is passed back to the caller by reference after the
                        ' attenuation changes.
                        SleepInterval = 500
                        m_oTLS.ThreadProtection(Me.GetType().Name, instAg816x.eThreadProtection.eRelease)
                        NextState = enumPDAState.eNoiseTakePNASweep
                    End If
                ' Each attenuation point takes a noise sweep, then a PDA sweep, and then moves on
                ' to the next attenuation. A gain switch diverts this path into
                ' eWaitForPNAToSettle.
                Case enumPDAState.eNoiseTakePNASweep, enumPDAState.ePDATakePNASweep
                    Dim bNoise As Boolean = NextState = enumPDAState.eNoiseTakePNASweep
                    Dim eChannel As instAg880x.enumPNAChannel = If(bNoise, m_PNA_NoiseChannel, m_PNA_PDAChannel)
                    If Not bSweepStarted Then
                        bSweepStarted = True
                        m_oPNA.DoGroupSweep(eChannel, 1, False)
                    ElseIf m_oPNA.SweepComplete(eChannel) Then
                        bSweepStarted = False
                        ' The next state is chosen before the data is read; a gain switch found
                        ' below overrides it.
                        NextState = If(bNoise, enumPDAState.ePDATakePNASweep, enumPDAState.eSetAttenAndModFreq)
                        For iPort As Integer = 0 To 1
                            If abPortEnabled(iPort) Then
                                ' The noise sweep and the PDA sweep fill different fields of the
                                ' same element at iPoint.
                                oElement = aoPorts(iPort).PDA.PDAArray(0).PDAElements(iPoint)
                                m_oPNA.GetOpticalPowerAndPhase(If(bNoise, aiNoiseRefs(iPort), aiPDARefs(iPort)), adGain, adPhase)
                                ' Smoothing shortens each trace: N points with K taps give N − K +
                                ' 1 values.
                                m_SmoothFIR.Smooth(adGain, m_adKernel, adSmoothedGain)
                                m_SmoothFIR.Smooth(adPhase, m_adKernel, adSmoothedPhase)
                                If bNoise Then
                                    ' The noise figures are the standard deviations left after a
                                    ' linear fit over m_NoiseXAxis has been subtracted from the
                                    ' smoothed traces.
                                    oElement.SigmaGain = glbUtilities.StdDev(glbUtilities.SubtractLinearCurveFit(m_NoiseXAxis, adSmoothedGain))
                                    oElement.SigmaGD = glbUtilities.StdDev(glbUtilities.SubtractLinearCurveFit(m_NoiseXAxis, adSmoothedPhase))
                                Else
                                    oElement.Gain = glbUtilities.Mean(adSmoothedGain)
                                    oElement.Phase = glbUtilities.Mean(adSmoothedPhase)
                                    ' Only PDA gains feed the tracker. When it predicts a switch,
                                    ' it advances to the next stage and keeps the pre-switch phase
                                    ' for the later offset correction.
                                    aoTrackers(iPort).AddGainValue(oElement.Gain)
                                    If aoTrackers(iPort).IsSwitchNeeded() Then
                                        aoTrackers(iPort).MoveNext()
                                        adPhaseBeforeSwitch(iPort) = oElement.Phase
                                        NextState = enumPDAState.eWaitForPNAToSettle
                                    End If
                                End If
                            End If
                        Next
                        ' If any port switched, the stage bits for both ports are written once and
                        ' the time is stamped. The index is not decremented on this path.
                        If NextState = enumPDAState.eWaitForPNAToSettle Then
                            SetGainStageBits()
                            dtSwitchTime = Now
                        ElseIf Not bNoise Then
                            ' Only a finished PDA sweep moves on to the next, lower attenuation.
                            ' Once the last point is done, the laser returns to minimum
                            ' attenuation with automatic attenuation on.
                            iPoint -= 1
                            If iPoint < 0 Then
                                m_oTLS.Attenuation = dStartAtten
                                m_oTLS.AttenuationAuto = True
                                Run = True
                            End If
                        End If
                    End If
                Case enumPDAState.eWaitForPNAToSettle
                    ' The settling time is measured with the wall clock and rechecked on every
                    ' call until GAIN_SWITCH_SETTLE_TIME has passed.
                    If Now.Subtract(dtSwitchTime).TotalSeconds > GAIN_SWITCH_SETTLE_TIME Then
                        If Not bSweepStarted Then
                            bSweepStarted = True
                            m_oPNA.DoGroupSweep(m_PNA_PDAChannel, 1, False)
                        ElseIf m_oPNA.SweepComplete(m_PNA_PDAChannel) Then
                            bSweepStarted = False
                            For iPort As Integer = 0 To 1
                                If abPortEnabled(iPort) Then
                                    ' Each enabled port's new offset is computed from the phase
                                    ' before the switch and the mean phase after it.
                                    m_oPNA.SetPhaseOffset(aiPDARefs(iPort), aoTrackers(iPort).GetNewPhaseOffset(adPhaseBeforeSwitch(iPort), m_oPNA.GetMean(aiPDARefs(iPort), AgilentPNA835x.NADataFormat.naDataFormat_Phase)))
                                End If
                            Next
                            ' The point at which the stage changed is measured again.
                            NextState = enumPDAState.eNoiseTakePNASweep
                        End If
                    End If
            End Select
        Catch exVISA As ODA_VISAException
            ' VISA errors are rethrown with their number and message. An exception thrown inside a
            ' Catch is not caught by the next Catch of the same Try, so the second clause wraps
            ' only other exceptions, under UN_ERROR with their full text.
            Throw New ODA_VISAException(exVISA.Number, exVISA.Message)
        Catch ex As Exception
            Throw New ODA_Exception(UN_ERROR, ex.ToString)
        End Try
    End Function

End Class
