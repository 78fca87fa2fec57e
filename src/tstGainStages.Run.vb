Imports Agilent.RALVITRA.Solnono.InstrumentObjects.ODACommon

Partial Friend Class tstGainStages

    ''' <summary>
    ''' Parks the laser at the centre wavelength at its maximum power and minimum attenuation,
    ''' measures the electrical power there, and then, for each gain stage, sets the attenuation
    ''' just short of the stage's switch value and searches the switch upward and back down in 0.1
    ''' dB steps. The attenuation midway between the two switches is kept per stage. The laser lock
    ''' is held from eInitTLS until the last stage is found.
    ''' </summary>
    Public Overrides Function Run(ByRef NewData_P1 As structUpdateData, ByRef NewData_P2 As structUpdateData, ByRef CheckStatusMsg As Boolean, Optional ByRef SleepInterval As Integer = 10) As Boolean
        Static iStage As Integer

        Try
            Select Case NextState
                Case enumGainStageState.eDemoMode
                    Run = True
                Case enumGainStageState.eInit
                    iStage = 0
                    NextState = enumGainStageState.eInitTLS
                Case enumGainStageState.eInitTLS
                    If m_oTLS.ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.eAcquire) Then
                        m_oTLS.SetOutputPath(instAg816x.eOutputPath.eHigh)
                        m_oTLS.AttenuationAuto = False
                        m_oTLS.Power = FindTLSMaxPower()
                        m_TLS_AttenMin = m_oTLS.AttenuationLimit(instAg816x.enumMinMax.eMin)
                        m_TLS_AttenMax = m_oTLS.AttenuationLimit(instAg816x.enumMinMax.eMax)
                        m_CurrentAttenuation = m_TLS_AttenMin
                        m_oTLS.Attenuation = m_CurrentAttenuation
                        m_oTLS.SetWavelength(m_TLS_WaveLength)
                        m_oTLS.OutputState = True
                        NextState = enumGainStageState.eInitPNA
                    End If
                Case enumGainStageState.eInitPNA
                    PNA_SendSettings()
                    NextState = enumGainStageState.eCheckMaxPower
                Case enumGainStageState.eCheckMaxPower
                    m_Max_dBe = SweepAndGetElectricalPower()
                    NextState = enumGainStageState.eSetNewAttenuation
                Case enumGainStageState.eSetNewAttenuation
                    ' Electrical dB fall twice as fast as the optical attenuation rises, so the
                    ' search starts 0.5 dB optical before the switch value.
                    m_CurrentAttenuation = Math.Min(Math.Max(m_TLS_AttenMin + (m_Max_dBe - m_GainStages(iStage).dSwitchValue) / 2 - 0.5, m_TLS_AttenMin), m_TLS_AttenMax)
                    m_oTLS.Attenuation = m_CurrentAttenuation
                    NextState = enumGainStageState.eFindGainStage
                Case enumGainStageState.eFindGainStage
                    SearchForSwitch(iStage, 1, m_GainStages(iStage).eGainStageStep, m_CurrentAttenuation)
                    SearchForSwitch(iStage, -1, If(iStage = 0, GainStages.enumGSStep.egsLow, m_GainStages(iStage - 1).eGainStageStep), m_CurrentAttenuation)
                    m_AverageAttenValueAtSwitchPoint(iStage) = (m_GainStages(iStage).dUpAttenValue + m_GainStages(iStage).dDownAttenValue) / 2
                    iStage += 1
                    If iStage > m_GainStages.GetUpperBound(0) Then
                        m_oTLS.Attenuation = m_TLS_AttenMin
                        m_oTLS.AttenuationAuto = True
                        m_oTLS.ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.eRelease)
                        Run = True
                    Else
                        NextState = enumGainStageState.eSetNewAttenuation
                    End If
            End Select
        Catch exVISA As ODA_VISAException
            Throw New ODA_VISAException(exVISA.Number, exVISA.Message)
        Catch ex As Exception
            Throw New ODA_Exception(UN_ERROR, ex.ToString)
        End Try
    End Function

End Class
