' Runs a drift-monitor test as a polled state machine over two instrument objects, m_oPNA and
' m_oTLS. Setup derives the sweep and source settings from the measurement and normalization
' objects, Initiate picks the starting state for this run, and the caller then calls Run
' repeatedly, each call advancing at most one step without blocking. The first run configures
' m_oPNA and tunes m_oTLS, while later runs only trigger and read back one sweep. GetGainAndPhase
' turns each sweep into an accumulated delay in picoseconds and a power value for two traces,
' keeping running totals in per-instance static locals.
#Region " Imports "
Imports Agilent.RALVITRA.Solnono.SmoothFIR
Imports Agilent.RALVITRA.Solnono.InstrumentObjects.ODACommon
Imports Agilent.RALVITRA.Solnono.InstrumentObjects
#End Region

Friend Class tstDriftMonitor : Inherits tstObject

    Dim m_oMeas As ODAMeasure
    Dim m_oNorm As ODANormal

    ''' <summary>
    ''' With SimulateData True the instrument references stay Nothing, so only demo-mode runs can
    ''' work and Dispose must tolerate the missing instruments.
    ''' </summary>
    Sub New(ByRef oMeas As ODAMeasure, ByRef oNorm As ODANormal, ByRef oPNA As instAg880x, ByRef oTLS As instAg816x, _
                                Optional ByVal SimulateData As Boolean = False)
        m_oMeas = oMeas
        m_oNorm = oNorm

        If (SimulateData = False) Then
            m_oPNA = oPNA
            m_oTLS = oTLS
        End If
    End Sub

    'Overridden Methods
    Public Overrides Sub Setup(ByVal Normalize As Boolean, ByRef CheckStatusMsg As Boolean)

        m_Normalize = Normalize

        Dim Settings As ODASettings = m_oMeas.Settings

        ' The modulation frequency also fixes m_PhiToTau below, so changing it rescales every
        ' drift value.
        m_PNA_ModFreq = 2000000000
        m_PNA_PowerLevel = Settings.Sensitivity.RFPower
        m_PNA_NumPoints = 3
        m_PNA_IFBandwidth = 30
        m_PNA_AverageFactor = 1
        m_PNA_DataChannelConfig = instAg880x.enumChannelConfiguration.eGainPhase
        m_PNA_Data_P1 = 0 'Will be set during PNA Setup
        m_PNA_Data_P2 = 0 'Will be set during PNA Setup
        m_PNA_Channel = instAg880x.enumPNAChannel.eChannel1
        m_PNA_ModBias = m_oNorm.ModBiasVoltage.RawDataValue
        m_PNA_PhaseMargin = 90
        ' Converts degrees of phase at the modulation frequency into seconds of delay. For
        ' example, at 2 GHz the factor is -1/(7.2e11), so a 3.6 degree phase step becomes -5e-12
        ' s, which later reads as -5 ps.
        m_PhiToTau = -1 / (360 * m_PNA_ModFreq)

        'Get the TLS wavelength offset if the mini wave meter is enabled
        If ((Settings.MWMParams.Enabled = True) And (Settings.MWMParams.Detected = True)) Then _
            m_TLSWavelengthOffset = m_oNorm.WavelengthOffset.RawDataValue

        ' Setup reads the high-power level and selects the high output path together, so these two
        ' settings must be changed as a pair.
        m_TLS_PowerLevel = m_oMeas.Settings.TLSParams.TLSHighPower
        m_TLSPowerSelect = instAg816x.eOutputPath.eHigh

        'For the test set the TLS starting wavelength between the XAxis start and stop (midpoint)
        m_TLS_StartWavelength = (Settings.XAxisParams.XAxisStart + Settings.XAxisParams.XAxisStop) / 2

        'Compensate for a small offset
        m_TLS_StartWavelength = System.Math.Round(m_TLS_StartWavelength + m_TLSWavelengthOffset, 9)


        Settings = Nothing

    End Sub
    ''' <summary>
    ''' Values start at 200 so they are separate from any small integer codes; after eDemoMode each
    ''' member counts up by one.
    ''' </summary>
    Private Enum enumSWEPTPhaseState
        eDemoMode = 200
        eInit
        eInitTLS
        eInitPNA
        eSweepPNA
    End Enum

    Private NextState As enumSWEPTPhaseState

    ''' <summary>
    ''' Must be called before each pass of Run calls, after Setup. Only the first run goes through
    ''' full instrument setup; every later run jumps straight to a sweep, reusing the trace handles
    ''' and settings from the first run.
    ''' </summary>
    Public Overrides Sub Initiate()
        m_RunCount += 1
        If (m_DemoMode = True) Then
            NextState = enumSWEPTPhaseState.eDemoMode
        Else
            If (RunCount = 1) Then
                NextState = enumSWEPTPhaseState.eInit
            Else
                NextState = enumSWEPTPhaseState.eSweepPNA
            End If
        End If
    End Sub
    Public Overrides Function Run(ByRef NewData_P1 As structUpdateData, ByRef NewData_P2 As structUpdateData, _
                                    ByRef CheckStatusMsg As Boolean, _
                                    Optional ByRef SleepInterval As Integer = 10) As Boolean
        ' This per-instance static is a two-phase flag shared by the eInitTLS and eSweepPNA
        ' states. False means the next call starts the action, and True means the next calls poll
        ' for its completion.
        Static m_TLSInit As Boolean

        Try

            'Clear both data buffers
            NewData_P1.PowerMonitor.bValid = False
            NewData_P1.DriftMonitor.bValid = False
            NewData_P2.PowerMonitor.bValid = False
            NewData_P2.DriftMonitor.bValid = False

            Select Case NextState
                Case enumSWEPTPhaseState.eDemoMode
                    Return True

                Case enumSWEPTPhaseState.eInit
                    NextState = enumSWEPTPhaseState.eInitPNA

                Case enumSWEPTPhaseState.eInitPNA
                    PNA_SendSettings()
                    NextState = enumSWEPTPhaseState.eInitTLS

                Case enumSWEPTPhaseState.eInitTLS
                    If (m_TLSInit = False) Then
                        ' If the lock cannot be acquired, the function exits with the state
                        ' unchanged, so the next call simply retries.
                        If Not (m_oTLS.ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.eAcquire) = True) Then
                            Exit Function
                        Else
                            m_TLSInit = True
                            m_oTLS.SetOutputPath(m_TLSPowerSelect)
                            m_oTLS.AttenuationAuto = True 'This is key!
                            m_oTLS.Power = m_TLS_PowerLevel
                            m_oTLS.OutputState = True
                            m_oTLS.SetWavelength(m_TLS_StartWavelength, True)
                        End If
                    Else
                        'Test complete
                        If ((m_oTLS.Reg_STB And 32) = 32) Then
                            m_TLSInit = False

                            m_oTLS.GetWavelength()
                            m_oTLS.ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.eRelease)
                            NextState = enumSWEPTPhaseState.eSweepPNA
                        End If
                    End If

                Case enumSWEPTPhaseState.eSweepPNA
                    ' The lock is requested on every polling call, and nothing happens on a call
                    ' that fails to get it. The sweep is started once and then polled, and the
                    ' lock is released only after completion.
                    If (m_oTLS.ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.eAcquire) = True) Then
                        If (m_TLSInit = False) Then
                            m_TLSInit = True
                            m_oPNA.DoSingleSweep(m_PNA_Channel, False)
                        Else
                            If (m_oPNA.SweepComplete(New instAg880x.enumPNAChannel() {m_PNA_Channel}) = True) Then
                                m_TLSInit = False
                                m_oTLS.ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.eRelease)
                                GetGainAndPhase(NewData_P1, NewData_P2)
                                ' A longer sleep interval tells the caller to wait before the next
                                ' sweep once data has been produced.
                                SleepInterval = 250
                            End If
                        End If
                    End If


            End Select

        Catch ex As ODA_VISAException
            System.Console.WriteLine(ex.ToString)
            ' VISA errors 1000 and 1001 leave the return value False, so the Finally block does no
            ' cleanup and the same state is retried on the next call.
            If (ex.Number = 1000) Or (ex.Number = 1001) Then
                'Allow test to continue - exception handeled by parent
            Else
                Throw ex    'Throws exception back to engine
            End If

        Catch ex As System.Exception
            ' Setting the return value to True before rethrowing is what makes the Finally block
            ' release the lock and reset the two-phase flag.
            Run = True
            System.Console.WriteLine(ex.ToString)
            Throw New ODA_Exception(UN_ERROR, ex.Message)

        Finally
            If (Run = True) Then    'An error has occured - cleanup
                m_oTLS.ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.eRelease) 'Make sure to release the TLS
                m_TLSInit = False 'Reset TLS init
            End If
        End Try

    End Function


    ''' <summary>
    ''' PNA errors during the abort are ignored, but the lock release and the clearing of references
    ''' in Finally still run.
    ''' </summary>
    Public Overrides Sub Dispose()
        Try
            If (m_DemoMode = False) Then
                If Not (m_oPNA Is Nothing) Then m_oPNA.Abort(m_PNA_Channel, False)
            End If
        Catch ex As ODA_VISAException
            'Eat error, not important
        Finally
            If Not (m_oTLS Is Nothing) Then _
                m_oTLS.ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.eRelease)

            m_oMeas = Nothing
            m_oNorm = Nothing
            m_oPNA = Nothing
            m_oTLS = Nothing

            System.GC.SuppressFinalize(Me)
        End Try
    End Sub
    ''' <summary>
    ''' These statics persist across all runs of the instance, so the drift values are cumulative
    ''' from the first sweep. For each trace, the mean phase is the change since the last offset was
    ''' applied.
    ''' </summary>
    Private Sub GetGainAndPhase(ByRef NewData_P1 As structUpdateData, ByRef NewData_P2 As structUpdateData)
        Static rAccumulatedDrift As Double
        Static rCurrentPhase As Double
        Static rAccumulatedDrift_P2 As Double
        Static rCurrentPhase_P2 As Double

        Try
            'Get Frequency Offset on Data_P1
            Dim rPhase As Double = m_oPNA.GetMean(m_PNA_Data_P1, AgilentPNA835x.NADataFormat.naDataFormat_Phase)
            rAccumulatedDrift += (rPhase * m_PhiToTau)  'Accumulate Peak-to-Peak
            NewData_P1.DriftMonitor.dData = rAccumulatedDrift * (10 ^ 12)
            NewData_P1.DriftMonitor.bValid = True

            'Get the current phase and update the accumulated phase offset
            rCurrentPhase += rPhase
            ' VB Mod on Double keeps the sign of the dividend, so the result stays between -360
            ' and 360. For example, 350 plus 20 gives 370, which becomes 10.
            rCurrentPhase = rCurrentPhase Mod 360

            'Use the accumulated phase offset to ensure in-phase sampling
            m_oPNA.SetPhaseOffset(m_PNA_Data_P1, rCurrentPhase)

            'Get Power on Data_P1
            NewData_P1.PowerMonitor.dData = (m_oPNA.GetMean(m_PNA_Data_P1, AgilentPNA835x.NADataFormat.naDataFormat_LogMag) / 2)
            NewData_P1.PowerMonitor.bValid = True


            'Get Frequency Offset on Data_P2
            rPhase = m_oPNA.GetMean(m_PNA_Data_P2, AgilentPNA835x.NADataFormat.naDataFormat_Phase)
            rAccumulatedDrift_P2 += (rPhase * m_PhiToTau)  'Accumulate Peak-to-Peak
            NewData_P2.DriftMonitor.dData = rAccumulatedDrift_P2 * (10 ^ 12)
            NewData_P2.DriftMonitor.bValid = True

            'Get the current phase and update the accumulated phase offset
            rCurrentPhase_P2 += rPhase
            rCurrentPhase_P2 = rCurrentPhase_P2 Mod 360

            'Use the accumulated phase offset to ensure in-phase sampling
            m_oPNA.SetPhaseOffset(m_PNA_Data_P2, rCurrentPhase_P2)

            'Get Power on Data_P2
            NewData_P2.PowerMonitor.dData = (m_oPNA.GetMean(m_PNA_Data_P2, AgilentPNA835x.NADataFormat.naDataFormat_LogMag) / 2)
            NewData_P2.PowerMonitor.bValid = True

        Catch ex As System.Exception
            System.Console.WriteLine(ex.ToString)
            Throw ex
        End Try

    End Sub
    ''' <summary>
    ''' The trigger is held while the traces and the CW timing are set up, and it is released to
    ''' free-run only at the end. The handles returned by SetAR and SetBR are stored in
    ''' m_PNA_Data_P1 and m_PNA_Data_P2, which GetGainAndPhase uses to read and offset each trace.
    ''' </summary>
    Private Sub PNA_SendSettings()

        m_oPNA.ClearAllWindows()

        m_oPNA.TriggerSignal = AgilentPNA835x.NATriggerSignal.NA_TRIGGER_HOLD

        'Configure channel with 1 window and fill with 2 data traces
        m_PNA_Data_P1 = m_oPNA.SetAR(m_PNA_Channel, instAg880x.enumPNAReference.eR, instAg880x.enumPNASrcPort.ePORT1, instAg880x.enumPNAWindow.eWindow1)
        ' Statistics are switched on for each trace because GetGainAndPhase reads trace means
        ' through GetMean.
        m_oPNA.SetStats(m_PNA_Data_P1, True)

        m_PNA_Data_P2 = m_oPNA.SetBR(m_PNA_Channel, instAg880x.enumPNAReference.eR, instAg880x.enumPNASrcPort.ePORT1, instAg880x.enumPNAWindow.eWindow1)
        m_oPNA.SetStats(m_PNA_Data_P2, True)

        'Setup the DAC
        m_oPNA.SetDAC(instAg880x.enumDACChannel.eDAC1, m_PNA_ModBias)

        'Setup CW Sweep Mode
        m_oPNA.SetCWTimeMode(m_PNA_Channel)
        m_oPNA.SetCWFrequency(m_PNA_Channel, m_PNA_ModFreq)  'PNA_ModFreq
        m_oPNA.SetNumPoints(m_PNA_Channel, m_PNA_NumPoints)
        m_oPNA.SetPower(m_PNA_Channel, instAg880x.enumPNASrcPort.ePORT1, m_PNA_PowerLevel) 'Send PNA_PowerLevel
        m_oPNA.SetIfbw(m_PNA_Channel, m_PNA_IFBandwidth)
        m_oPNA.SetAvgFactor(m_PNA_Channel, m_PNA_AverageFactor)
        m_oPNA.Channel_Events(True)

        'Turn measurement to free-run 
        m_oPNA.TriggerType = AgilentPNA835x.NATriggerType.naTriggerTypeGlobal '0
        m_oPNA.TriggerSignal = AgilentPNA835x.NATriggerSignal.naTriggerInternal '0
    End Sub

#Region " Properties "
    Public Overrides ReadOnly Property EstimatedTestTime() As TimeSpan
        Get
            Return TimeSpan.FromSeconds(m_EstimatedTestTime)
        End Get
    End Property
    Public Overrides ReadOnly Property TestName() As String
        Get
            ' The field is rewritten on each read, so any other value assigned to m_TestName is
            ' replaced.
            m_TestName = "Drift Monitor"
            Return m_TestName
        End Get
    End Property
    Public Overrides Property TestType() As ODACommon.enumTestType
        Get
            Return (m_TestType)
        End Get
        Set(ByVal Value As ODACommon.enumTestType)
            m_TestType = Value

        End Set
    End Property
    Public Overrides Property DemoMode() As Boolean
        Get
            Return (m_DemoMode)
        End Get
        Set(ByVal Value As Boolean)
            m_DemoMode = Value
        End Set
    End Property
    Public Overrides Property Repeat() As Boolean
        Get
            Return (m_Repeat)
        End Get
        Set(ByVal Value As Boolean)
            m_Repeat = Value
        End Set
    End Property
    Public Overrides Property RunCount() As Integer
        Get
            Return (m_RunCount)
        End Get
        Set(ByVal Value As Integer)
            m_RunCount = Value
        End Set
    End Property
    Public Overrides Property Port() As tstObject.enumTestPort
        Get
            Return (m_Port)
        End Get
        Set(ByVal Value As tstObject.enumTestPort)
            m_Port = Value
        End Set
    End Property
#End Region

    Dim m_DemoMode As Boolean
    Dim m_Repeat As Boolean
    Dim m_RunCount As Integer
    Dim m_Port As tstObject.enumTestPort
    Dim m_TestName As String
    Dim m_TestType As ODACommon.enumTestType
    Dim m_EstimatedTestTime As Double
    Const UN_ERROR = 1466

    ''' <summary>
    ''' The value is negative, so a positive phase reading reduces the accumulated drift.
    ''' </summary>
    Dim m_PhiToTau As Double 'used to convert from Phi (degrees) to Tau (seconds)

    Dim m_Normalize As Boolean


    Dim m_oPNA As instAg880x
    Dim m_oTLS As instAg816x


    Dim m_PNA_ModBias As Double
    Dim m_PNA_PowerLevel As Double
    Dim m_PNA_NumPoints As Integer
    Dim m_PNA_IFBandwidth As Double
    Dim m_PNA_ModFreq As Double
    Dim m_PNA_AverageFactor As Integer
    Dim m_TLS_PowerLevel As Double
    Dim m_TLS_StartWavelength As Double
    Dim m_PNA_PhaseMargin As Double
    Dim m_PNA_SweepTime As Double
    Dim m_TLSWavelengthOffset As Double
    Dim m_TLSPowerSelect As instAg816x.eOutputPath


    Dim m_PNA_DataChannelConfig As instAg880x.enumChannelConfiguration
    ''' <summary>
    ''' These hold the trace handles assigned in PNA_SendSettings. They are zero until the first run
    ''' completes eInitPNA.
    ''' </summary>
    Dim m_PNA_Data_P1 As Integer
    Dim m_PNA_Data_P2 As Integer
    Dim m_PNA_Channel As instAg880x.enumPNAChannel
    Dim m_PNA_Measurement As Integer
End Class
