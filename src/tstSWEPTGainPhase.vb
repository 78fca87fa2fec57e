Option Strict On
Option Explicit On

Imports System.Threading
Imports System.Math

Imports Agilent.RALVITRA.Solnono.InstrumentObjects
Imports Agilent.RALVITRA.Solnono.InstrumentObjects.ODACommon
Imports Agilent.RALVITRA.Solnono.InstrumentObjects.ODATLS
Imports Agilent.RALVITRA.Solnono.InstrumentObjects.ODAMeasure

''' <summary>
''' One SWEPT gain/phase test run as a state machine. Initiate picks the start state, then Run
''' is called repeatedly until it returns True, passing back a SleepInterval in milliseconds.
''' </summary>
Friend Class tstSWEPTGainPhase
    Inherits tstObject

#Region "Member Variables"

    ''' <summary>
    ''' The first run goes eInit, eInitPNA, eInitTLS, eSweep, eTrigger, eCleanUp; later runs
    ''' start at eSweep. eInitPNA runs before eInitTLS despite the numbering.
    ''' </summary>
    Private Enum enumSWEPTPhaseState
        eDemoMode = 100
        eInit = 101
        eInitTLS = 102
        eInitPNA = 103
        eSweep = 104
        eTrigger = 105
        eCleanUp = 106
    End Enum

    Private NextState As enumSWEPTPhaseState
    Private m_oMeas As ODAMeasure
    Private m_oNorm As ODANormal

    Private m_TLS_PowerLevel As Double                  'TLS Power Setting
    Private m_TLS_Attenuation As Double                  'TLS Attenuation
    Private m_TLS_StartWavelength As Double           'TLS Start Wavelength
    Private m_TLS_StopWavelength As Double            'TLS Stop Wavelength
    Private m_TLS_StepWavelength As Double            'TLS Step Wavelength
    Private m_TLSWavelengthOffset As Double             'TLS Wavelength Offset from User (under Options->Settings)
    Private m_TLS_NumPoints As Integer                  'TLS Num Points
    Private m_TLS_SweepSpeed As Double                  'TLS Sweep speed
    Private m_TLSPowerSelect As instAg816x.eOutputPath 'Output path selection
    Private m_TLS_SWEPTSpan As Double                   'SWEPT tunable laser span (m_TLS_SWEPTStop - m_TLS_SWEPTStart)
    Private m_TLS_SWEPTStart As Double                  'Tunable laser start of SWEPT span
    Private m_TLS_SWEPTStop As Double                   'Tunable laser stop of SWEPT span

    Private m_PNA_PowerLevel As Double                  'PNA power level setting
    Private m_PNA_NumPoints As Integer                  'PNA Number of points
    Private m_PNA_IFBandwidth As Double                 'PNA IF bandwidth
    Private m_PNA_ModFreq As Double                     'PNA modulation frequency
    Private m_PNA_AverageFactor As Integer              'PNA averaging factor
    Private m_PNA_PhaseMargin As Double                 'PNA full range phase confirmation target margin
    Private m_PNA_SweepTime As Double                   'PNA Sweep Time
    Private m_PNA_ModBias As Double                     'Modulation Bias voltage
    Private m_PNA_DataPort1 As Integer                  'PNA A-R data port
    Private m_PNA_DataPort1Enabled As Boolean           'PNA A-R data port enabled
    Private m_PNA_DataPort2 As Integer                  'PNA B-R data port
    Private m_PNA_DataPort2Enabled As Boolean           'PNA B-R data port enabled
    Private m_Normalize As Boolean                      'Normalize is True
    Private m_PNA_DataChannelConfig As instAg880x.enumChannelConfiguration 'Channel Configuration
    Private m_PNA_DataChannel As instAg880x.enumPNAChannel 'Channel used for measurement
    Private m_EnableGain As Boolean                     'Enable To Measure Gain
    Private m_EnablePhase As Boolean                    'Enable To Measure Phase

    ''' <summary>
    ''' Upper limit on virtual triggers per sweep, enforced by getVirtualTriggerStep.
    ''' </summary>
    Private Const TLS_DSP_LIMIT As Integer = 14336
    ''' <summary>
    ''' 500 µs between virtual triggers.
    ''' </summary>
    Private Const SAMPLE_INTERVAL As Double = 500.0 / 1000000
    ''' <summary>
    ''' Padding in nm added beyond each end of the requested range.
    ''' </summary>
    Private Const TLS_WLOFFSET As Double = 0.25         'Offset at start and stop
    Private Const UN_ERROR As Integer = 1461 'Errors

    Private m_oPNA As instAg880x
    Private m_oTLS As instAg816x
    Private m_DemoMode As Boolean
    Private m_Repeat As Boolean
    Private m_RunCount As Integer
    Private m_Port As enumTestPort
    Private m_TestName As String
    Private m_TestType As ODACommon.enumTestType
    Private m_EstimatedTestTime As Double

#End Region

#Region "Public Properties"

    Public Overrides ReadOnly Property EstimatedTestTime() As TimeSpan
        Get
            Return TimeSpan.FromSeconds(m_EstimatedTestTime)
        End Get
    End Property

    Public Overrides ReadOnly Property TestName() As String
        Get
            m_TestName = "SWEPT Gain/Phase Measurement"
            Return m_TestName
        End Get
    End Property

    Public Overrides Property TestType() As ODACommon.enumTestType
        Get
            Return m_TestType
        End Get
        Set(ByVal Value As ODACommon.enumTestType)
            m_TestType = Value
        End Set
    End Property

    Public Overrides Property DemoMode() As Boolean
        Get
            Return m_DemoMode
        End Get
        Set(ByVal Value As Boolean)
            m_DemoMode = Value
        End Set
    End Property

    Public Overrides Property Repeat() As Boolean
        Get
            Return m_Repeat
        End Get
        Set(ByVal Value As Boolean)
            m_Repeat = Value
        End Set
    End Property

    Public Overrides Property RunCount() As Integer
        Get
            Return m_RunCount
        End Get
        Set(ByVal Value As Integer)
            m_RunCount = Value
        End Set
    End Property

    Public Overrides Property Port() As enumTestPort
        Get
            Return m_Port
        End Get
        Set(ByVal Value As enumTestPort)
            m_Port = Value
        End Set
    End Property

#End Region

#Region "Public Methods"

    Public Overrides Sub Setup(ByVal Normalize As Boolean, ByRef CheckStatusMsg As Boolean)

        Dim PNASetup As ODASettings

        With m_oMeas.Settings
            m_Normalize = Normalize

            m_EnableGain = True
            m_EnablePhase = True

            'Get Meas settings for the PNA
            m_PNA_ModFreq = .Resolution.RFModulationFrequency
            m_PNA_PowerLevel = .Sensitivity.RFPower
            m_PNA_NumPoints = CInt(.Resolution.TracePointsSweptMode)
            ' CInt rounds the IF bandwidth to a whole number before it is stored as Double.
            m_PNA_IFBandwidth = CInt(.Sensitivity.IFBandwidth)
            m_PNA_AverageFactor = 1
            m_PNA_DataChannelConfig = instAg880x.enumChannelConfiguration.eGainPhase
            m_PNA_DataChannel = instAg880x.enumPNAChannel.eChannel1
            m_PNA_PhaseMargin = 90

            If (m_Port = enumTestPort.eAllPorts) Or (m_Port = enumTestPort.ePort1) Then
                m_PNA_DataPort1 = 1
                m_PNA_DataPort1Enabled = True
            End If

            If (m_Port = enumTestPort.eAllPorts) Or (m_Port = enumTestPort.ePort2) Then
                m_PNA_DataPort2 = 2
                m_PNA_DataPort2Enabled = True
            End If

            m_PNA_ModBias = m_oNorm.ModBiasVoltage.RawDataValue

            'Get Meas settings fro the TLS
            'TLS power setting
            m_TLS_PowerLevel = m_oMeas.Settings.TLSParams.TLSHighPower
            m_TLS_Attenuation = m_oMeas.Settings.TLSParams.AttenuationOutput2
            m_TLSPowerSelect = instAg816x.eOutputPath.eHigh

            'Get message wavelength parameters to set the TLS wavelength parameters
            'Add a wavelength offset to the TLS swept start and stop to fully normalize for high PMD fiber
            If Not m_Normalize Then
                m_TLS_StartWavelength = .XAxisParams.XAxisStart
                m_TLS_StopWavelength = .XAxisParams.XAxisStop
                ' This step is provisional; GetAndSaveGainPhaseData replaces it with the
                ' spacing of the interpolated grid.
                m_TLS_StepWavelength = (m_TLS_StopWavelength - m_TLS_StartWavelength) / m_PNA_NumPoints
            Else
                ' Normalizing reuses the reference's stored range and step instead of the
                ' display axis. The point count follows the reference only when a custom
                ' normalization range is set.
                m_TLS_StartWavelength = m_oNorm.Results.XStart
                m_TLS_StopWavelength = m_oNorm.Results.XStop
                m_TLS_StepWavelength = m_oNorm.Results.XIncrement

                If m_oNorm.CustomNormalizationRange Then
                    m_PNA_NumPoints = CInt(m_oNorm.TracePointsSweptMode)
                End If
            End If

            'Verify new span is at least 10 pm wide
            If (Round(m_TLS_StopWavelength - m_TLS_StartWavelength, 9) < 0.01) Then
                ' Spans under 0.01 (10 pm), after rounding to 9 decimals, are rejected before
                ' any instrument is touched.
                Throw New ODA_SettingsConflictException(UN_ERROR, "SWEPT mode span must be greater then 10pm.")
            End If

            'Tweak TLS start wavelength and stop wavelength for fully normalized measurement.
            PNASetup = m_oMeas.Settings
            If PNASetup.MWMParams.Enabled = True And PNASetup.MWMParams.Detected = True Then
                m_TLSWavelengthOffset = 0.0
            Else
                m_TLSWavelengthOffset = 0.0
            End If
            ' The range sent to the TLS reaches TLS_WLOFFSET past each end of the requested
            ' range: 1550 to 1560 becomes 1549.75 to 1560.25, a span of 10.5.
            ' DetermineSweepSpeed may change these later.
            m_TLS_SWEPTStart = Round(m_TLS_StartWavelength - TLS_WLOFFSET + m_TLSWavelengthOffset, 5)
            m_TLS_SWEPTStop = Round(m_TLS_StopWavelength + TLS_WLOFFSET + m_TLSWavelengthOffset, 5)
            m_TLS_SWEPTSpan = Round(m_TLS_SWEPTStop - m_TLS_SWEPTStart, 5)

            'Set TLS sweep parameters for a SWEPT mode sweep
            m_TLS_NumPoints = m_PNA_NumPoints
            ' Placeholder; eInitTLS replaces it with DetermineSweepSpeed and then with the TLS
            ' read-back.
            m_TLS_SweepSpeed = 40
        End With

    End Sub

    Public Overrides Sub Initiate()

        'Run count is usually incremented by the test engine in the RunTests function.
        m_RunCount = m_RunCount + 1
        If m_DemoMode Then
            NextState = enumSWEPTPhaseState.eDemoMode
        Else
            ' Only the first run configures the instruments. Later runs go straight to eSweep
            ' and reuse the instrument setup and the Static timing values from the first run.
            If RunCount = 1 Then
                NextState = enumSWEPTPhaseState.eInit
            ElseIf RunCount > 5000 Then
                ' The run count is raised here on every call, so the 5001st call throws
                ' instead of sweeping.
                Throw New ODA_TLSMaxSweepsException((5000).ToString & " sweeps have occured.", 5000)
            Else
                NextState = enumSWEPTPhaseState.eSweep
            End If
        End If

    End Sub

    Public Overrides Function Run( _
                                ByRef NewData_P1 As structUpdateData, _
                                ByRef NewData_P2 As structUpdateData, _
                                ByRef CheckStatusMsg As Boolean, _
                                Optional ByRef SleepInterval As Integer = 10) As Boolean

        Dim bEndtest As Boolean
        ' Static locals keep their values between Run calls on this instance, and the state
        ' machine depends on this. Timing read in eInitTLS and the sweep flag read in eSweep
        ' are used on later calls and later runs.
        Static iSweepNum As Integer
        Dim dPhaseAxisDeltaT As Double
        Dim dWLAxisDeltaT As Double
        Dim iPhasePoints As Integer
        Dim PhiToTau As Double
        Dim dWL() As Double
        Dim bError As Boolean
        Static dSleepInterval As Double
        Static lFreqVirtTrig As Integer
        Static dTimeout As TimeSpan
        Static TriggerSetTime As DateTime
        Static iNumVTrigs As Integer
        Static FullGPData As Boolean
        Static iTimeoutCount As Integer
        Static iError As Integer


        Try
            bEndtest = False

            ' Both outputs are cleared on every call, so data appears only on the call that
            ' finishes a sweep.
            NewData_P1.ClearAllData()
            NewData_P2.ClearAllData()

            Select Case NextState
                ' In demo mode no data is produced and Run never returns True.
                Case enumSWEPTPhaseState.eDemoMode
                    'Do nothing

                Case enumSWEPTPhaseState.eInit
                    'Initialize variables
                    FullGPData = False

                    NextState = enumSWEPTPhaseState.eInitPNA

                Case enumSWEPTPhaseState.eInitPNA

                    'Send TEST settings to the PNA
                    PNA_SendSettings()

                    FullGPData = False
                    NextState = enumSWEPTPhaseState.eInitTLS

                Case enumSWEPTPhaseState.eInitTLS

                    'Allocate TLS 
                    If (m_oTLS.ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.eAcquire)) Then

                        'Set SWEPT trace parameters
                        If (m_RunCount <= 1) Then
                            m_oTLS.SetSweepState("STOP") 'Stop sweeping to send down setup parameters
                        End If

                        'Set TLS output path
                        m_oTLS.SetOutputPath(m_TLSPowerSelect)

                        m_oTLS.AttenuationAuto = True

                        'Enable TLS Continuous output
                        m_oTLS.OutputState = True

                        'Determine if TLS is in SWEEP MODE
                        'TLS sweep mode  is set to continious.
                        m_oTLS.SetSweepCycles(0)
                        m_oTLS.SetSweepMode("cont")

                        'Set Trigger Response and Trigger Out Response
                        m_oTLS.SetTriggerResponse("sws")
                        m_oTLS.SetTriggerOutputResponse("swst")

                        'Enable SWEPT mode enhancements
                        'Setup SWEPT mode timing
                        m_oTLS.MLL_Enable(True)

                        'Enable SWEPT mode timing speeds
                        m_oTLS.MLL_EnableSweepSpeeds(True)

                        'Setup the sample time interval 
                        'This option will return the optimal sweep rate
                        'Find available sweep speeds
                        m_TLS_SweepSpeed = DetermineSweepSpeed()

                        'Set the correct power level per unit at the specified range
                        'Set TLS power to desired power.(Should just be in the range verification routine that verifies the sweep range is valid)
                        m_oTLS.Power = CSng(Me.m_TLS_PowerLevel)

                        'Set TLS Trace Range and Sweep Speed.
                        m_oTLS.SetSweepRangeAndSpeed(m_TLS_SWEPTStart, m_TLS_SWEPTStop, (m_TLS_SWEPTStop - m_TLS_SWEPTStart), m_TLS_SweepSpeed)

                        'Set the virtual trigger step
                        m_oTLS.MLL_VTrigStep = getVirtualTriggerStep(m_TLS_SWEPTStart, m_TLS_SWEPTStop, m_TLS_SweepSpeed)

                        'Setup the sample time interval at which the data will be collected on the PNA
                        m_oTLS.MLL_SampleTime = SAMPLE_INTERVAL

                        'Get the relevant SWEPT timing parameters from the tunable source...
                        dSleepInterval = m_oTLS.MLL_SampleTime
                        ' Timing values are read back from the TLS rather than reused from the
                        ' request, because the instrument's values drive the time axes in
                        ' eTrigger.
                        lFreqVirtTrig = CInt(m_oTLS.MLL_VTrigStep)
                        iNumVTrigs = m_oTLS.MLL_GetVTrigNum
                        m_TLS_SweepSpeed = m_oTLS.MLL_GetSweepSpeed

                        ' With the requested speed rounded down, this is not shorter than the
                        ' PNA sweep time used in DetermineSweepSpeed, unless the TLS reports a
                        ' different speed. Example: 10.5 nm at 5 nm/s gives 2.1 s.
                        m_PNA_SweepTime = m_TLS_SWEPTSpan / m_TLS_SweepSpeed
                        Console.WriteLine(Now.ToString & "PNA Sweep Time = " & m_PNA_SweepTime.ToString)

                        'Cannot put a sweep time in that is greater then 265.
                        If m_PNA_SweepTime > 265 Then
                            'Raise an error indicating that the sweep time is too large for the PNA.
                            Throw New ODA_SettingsConflictException(1101, "Sweep time is too large.  Try increasing IF Bandwidth or decreasing the Number of Points.")
                        End If

                        'Set the PNA sweep time to the desired time above the tunable laser sweep time
                        m_oPNA.SetSweepTime(m_PNA_DataChannel, CSng(m_PNA_SweepTime))

                        'Read back the PNA sweep time
                        m_oPNA.GetSweepTime(m_PNA_DataChannel, m_PNA_SweepTime)

                        'Determine Max Timeout Value
                        dTimeout = TimeSpan.FromSeconds(m_PNA_SweepTime + 15)

                        ' The read-back value, not the requested one, feeds the timeout above
                        ' and the phase time axis.
                        FullGPData = False
                        NextState = enumSWEPTPhaseState.eSweep

                    End If

                Case enumSWEPTPhaseState.eSweep
                    ' FullGPData marks whether this state's first (arming) step has run. It
                    ' must be False on entry to eSweep and eTrigger, which is why every
                    ' transition clears it.
                    If Not FullGPData Then
                        If (m_oTLS.ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.eAcquire)) Then
                            FullGPData = True
                            m_EstimatedTestTime = EstimateSweepTime(iNumVTrigs)
                            ' Only NewData_P1 carries the estimate flag, even when only port 2
                            ' is measured.
                            NewData_P1.bTimeEstimateReady = True

                            m_oPNA.TriggerType = AgilentPNA835x.NATriggerType.naTriggerTypeGlobal
                            m_oPNA.TriggerSignal = AgilentPNA835x.NATriggerSignal.naTriggerExternalHigh
                            ' The PNA is armed to wait for a trigger before the TLS sweep
                            ' starts, so the trigger cannot arrive before the PNA is ready.
                            m_oPNA.DoSweepOnTrigger(m_PNA_DataChannel, True) 'Waits for next trigger
                            m_oTLS.SetSweepState("1")
                            SleepInterval = 25
                        End If
                    Else
                        ' The flag is held in iSweepNum; eTrigger treats any change from this
                        ' value as the sweep having finished.
                        iSweepNum = m_oTLS.MLL_GetSWFlag
                        If (iSweepNum Mod 2 = 1) Then ' True if the sweep is counting up.
                            FullGPData = False
                            'Move on to triggering phase...
                            NextState = enumSWEPTPhaseState.eTrigger
                        Else
                            SleepInterval = 25
                        End If
                    End If

                Case enumSWEPTPhaseState.eTrigger
                    If Not FullGPData Then
                        FullGPData = True
                        m_oTLS.SetTrigger(1)
                        TriggerSetTime = DateTime.Now
                        ' Passed back ByRef so the next call comes after the whole PNA sweep:
                        ' a 2.1 s sweep gives 2110 ms.
                        SleepInterval = CInt(m_PNA_SweepTime * 1000 + 10)
                    Else
                        If iSweepNum <> m_oTLS.MLL_GetSWFlag Then
                            'PNA Has completed the sweep.
                            iError = 0
                            FullGPData = False

                            'Get Frequency, gain, and phases from the TLS
                            m_oTLS.MLL_GetPoints(dWL, iNumVTrigs)

                            ' Seconds between virtual triggers: the step times 0.0001 nm,
                            ' divided by the speed in nm/s. A step of 25 at 5 nm/s gives
                            ' 0.0005 s, which equals SAMPLE_INTERVAL.
                            dWLAxisDeltaT = lFreqVirtTrig * 0.0001 / m_TLS_SweepSpeed
                            ' PNA point spacing in seconds: the nominal sweep time is
                            ' stretched by the fitted error ratio from E_ST. Example: 10 s
                            ' with 1601 points gives E_ST of about -0.020, so 10 × 1.020 /
                            ' 1600 ≈ 0.006375 s. m_PNA_NumPoints must be above 1.
                            dPhaseAxisDeltaT = (m_PNA_SweepTime - E_ST(m_PNA_SweepTime) * m_PNA_SweepTime) / (m_PNA_NumPoints - 1)
                            iPhasePoints = m_PNA_NumPoints
                            ' Phase in degrees over 360 is cycles, and cycles over the
                            ' modulation frequency is time. The 1e12 applied when storing
                            ' turns seconds into picoseconds when ModFreq is in hertz.
                            PhiToTau = -1 / (360 * m_PNA_ModFreq)

                            If m_PNA_DataPort1Enabled Then
                                GetAndSaveGainPhaseData(NewData_P1, dWL, iPhasePoints, dWLAxisDeltaT, dPhaseAxisDeltaT, _
                                                        PhiToTau, m_PNA_DataPort1, enumTestPort.ePort1)
                            End If

                            If m_PNA_DataPort2Enabled Then
                                GetAndSaveGainPhaseData(NewData_P2, dWL, iPhasePoints, dWLAxisDeltaT, dPhaseAxisDeltaT, _
                                                        PhiToTau, m_PNA_DataPort2, enumTestPort.ePort2)
                            End If

                            FullGPData = False 'Reverse this only for debug...

                            NextState = enumSWEPTPhaseState.eCleanUp
                        Else
                            SleepInterval = 20
                            ' The timeout counts from SetTrigger and allows the read-back PNA
                            ' sweep time plus 15 s.
                            If DateTime.Now.Subtract(TriggerSetTime).TotalSeconds > dTimeout.TotalSeconds Then
                                Throw New ODA_ConnectionException(1007, "SWEPT Mode timeout.  Check to see if trigger line is properly connected.", ODA_ConnectionException.enumCEType.TriggerLine)
                            End If
                        End If
                    End If

                ' Returning True ends the test. The TLS lock is released only on this path or
                ' after a rethrown error.
                Case enumSWEPTPhaseState.eCleanUp

                    'Release the TLS
                    bEndtest = True

                    m_oTLS.ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.eRelease)

            End Select

        Catch ex As ODA_VISAException
            ' Codes 1000 and 1001 are swallowed. Run returns False with NextState unchanged,
            ' so the same step is retried on the next call and the TLS lock stays held.
            If ex.Number = 1000 Or ex.Number = 1001 Then
                'Do nothing for now...

            ElseIf ex.Number = -1073807339 Then
                ' This code is tolerated ten times and the eleventh throws. The count persists
                ' across calls and is reset only when the limit is reached or when a sweep is
                ' read.
                iError += 1
                If iError > 10 Then
                    iError = 0
                    bError = True
                    Throw New ODA_VISAException(ex.Number, ex.Message)
                End If
            Else
                bError = True
                Throw New ODA_VISAException(ex.Number, ex.Message)
            End If

        Catch ex As ODA_SettingsConflictException
            bError = True
            Throw New ODA_SettingsConflictException(ex.Number, ex.Message)

        Catch ex As ODA_ConnectionException
            bError = True
            Throw New ODA_ConnectionException(ex.Number, ex.Message, ex.CEType)

        Catch ex As ODA_PNAException
            bError = True
            Throw New ODA_PNAException(ex.Number, ex.Message)

        Catch ex As Exception
            bError = True
            Throw New ODA_Exception(UN_ERROR, ex.Message)

        Finally
            ' Only rethrown errors release the TLS and clear FullGPData, so a later entry to
            ' eSweep or eTrigger arms again instead of polling.
            If bError Then
                m_oTLS.ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.eRelease)
                FullGPData = False
            End If
            dWL = Nothing
        End Try

        Return bEndtest

    End Function
    ''' <summary>
    ''' Tries up to 51 times, 23 ms apart (about 1.2 s), to take the TLS lock, clear the TLS and
    ''' stop its sweep. Failures inside the attempt are swallowed and retried.
    ''' </summary>
    Public Overrides Sub Dispose()

        Dim lThreadSleep As Integer
        Try
            If Not m_DemoMode Then

                For lThreadSleep = 0 To 50

                    If Not m_oTLS Is Nothing Then
                        If (m_oTLS.ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.eAcquire)) Then
                            Try
                                'Abort OT
                                m_oTLS.CLS(True)
                                m_oTLS.SetSweepState("0")
                                Exit For
                            Catch
                            End Try
                        End If
                    End If

                    Thread.Sleep(23)
                Next

                'If the test failed to STOP or ABORT sweep cleanly then force abort the PNA...
                If Not m_oPNA Is Nothing Then

                    ' Both PNA channels are aborted whether or not the TLS stop succeeded.
                    m_oPNA.Abort(instAg880x.enumPNAChannel.eChannel1, True)

                    m_oPNA.Abort(instAg880x.enumPNAChannel.eChannel2, True)
                End If
            End If
        Catch ex As ODA_VISAException

            'Just finish off...
        Finally
            ' The release runs even when the lock was never taken. Only ODA_VISAException is
            ' swallowed; other exceptions propagate after this block.
            If Not m_oTLS Is Nothing Then m_oTLS.ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.eRelease)
            m_oMeas = Nothing
            m_oNorm = Nothing
            m_oPNA = Nothing
            m_oTLS = Nothing
            GC.SuppressFinalize(Me)

        End Try

    End Sub


    ''' <summary>
    ''' With SimulateData the instrument references stay Nothing, and outside demo mode Run uses
    ''' them.
    ''' </summary>
    Public Sub New(ByRef oMeas As ODAMeasure, ByRef oNorm As ODANormal, ByRef oPNA As instAg880x, ByRef oTLS As instAg816x, Optional ByVal SimulateData As Boolean = False)

        MyBase.New()

        m_oMeas = oMeas
        m_oNorm = oNorm

        If Not SimulateData Then
            m_oPNA = oPNA
            m_oTLS = oTLS
        End If

    End Sub

#End Region

#Region "Private Methods"

    Private Sub GetAndSaveGainPhaseData(ByRef NewData As structUpdateData, _
                                        ByVal adWL() As Double, _
                                        ByVal dPhasePoints As Double, _
                                        ByVal dWLAxisDeltaT As Double, _
                                        ByVal dAmpAxisDeltaT As Double, _
                                        ByVal dPhiToTau As Double, _
                                        ByVal iMeasNum As Integer, _
                                        ByVal ePort As tstObject.enumTestPort)

        Dim dGain() As Double
        Dim dPhase() As Double
        Dim dAmpAxis() As Double
        Dim dPhaseAxis() As Double
        Dim dPhaseAzimuth() As Double
        Dim dWL() As Double
        Dim ePNASource As instAg880x.enumPNASource
        Dim i As Integer
        Dim MeasPort As ODAMeasPort
        Dim NormPort As ODANormPort

        Try


            Select Case ePort
                ' ePort1 maps to PNA source A and the Port1 results. Any other value,
                ' including eAllPorts, maps to source B and Port2.
                Case enumTestPort.ePort1
                    MeasPort = m_oMeas.Results.Port1
                    NormPort = m_oNorm.Results.Port1
                    ePNASource = instAg880x.enumPNASource.eA
                Case Else
                    MeasPort = m_oMeas.Results.Port2
                    NormPort = m_oNorm.Results.Port2
                    ePNASource = instAg880x.enumPNASource.eB
            End Select


            'Update Data for Graphing
            'Get Power and Phase from PNA
            m_oPNA.GetOpticalPowerAndPhase(iMeasNum, dGain, dPhase, NewData.bLowPowerWarning, NewData.bGainStageSwitch, NewData.iGainStage, True)

            ' The warning is cleared after the read, so when warnings are disabled they never
            ' reach the display.
            If Not m_oMeas.Configuration.EnableLowPowerWarnings Then
                NewData.bLowPowerWarning = False
            End If

            'Fix phase data...
            Call glbUtilities.PDA_CorrectPhaseArray(True, NormPort, dGain, dPhase, dPhaseAzimuth, False, Double.NaN, Double.NaN)

            ' Resamples the time-ordered PNA data onto a wavelength grid from
            ' m_TLS_StartWavelength to m_TLS_StopWavelength, the unpadded range, with
            ' dPhasePoints points. It uses the TLS wavelength log and both time spacings.
            Call MLL_Interpolation.MiniLLInterpolate(adWL, adWL.Length, dGain, dPhaseAzimuth, dGain.Length, dWLAxisDeltaT, dAmpAxisDeltaT, _
                            m_TLS_StartWavelength, m_TLS_StopWavelength, CInt(dPhasePoints), _
                            dWL, dAmpAxis, dPhaseAxis, 1.0)

            'Round to the nearest .001 of a femto-meter
            m_TLS_StepWavelength = Round(dWL(1) - dWL(0), 9)


            NewData.dGainStageSwitchWL = 0.0

            If Not m_Normalize Then
                With NormPort
                    ' Only the step is written here; XStart and XStop in the results are not
                    ' updated.
                    m_oMeas.Results.XIncrement = m_TLS_StepWavelength
                    For i = 0 To dWL.GetUpperBound(0)
                        ' Reference gain is interpolated at each measurement wavelength on the
                        ' reference's own grid, so the two grids need not match. MeasPort
                        ' arrays must hold at least dWL.Length entries.
                        dAmpAxis(i) = dAmpAxis(i) - glbUtilities.LinearInterpolation(.Gain.RawData, m_oNorm.Results.XStart, m_oNorm.Results.XStop, m_oNorm.Results.XIncrement, Round(m_TLS_StartWavelength + (i * m_TLS_StepWavelength), 9))
                        MeasPort.Gain.RawData(i) = dAmpAxis(i)
                        MeasPort.GD.RawData(i) = dPhaseAxis(i) * (1.0E+12 * dPhiToTau)
                    Next
                End With
            Else
                Select Case ePort
                    Case enumTestPort.ePort1
                        NormPort = m_oNorm.Results.Port1
                    Case Else
                        NormPort = m_oNorm.Results.Port2
                End Select

                With m_oNorm.Results
                    .XIncrement = m_TLS_StepWavelength

                    For i = 0 To dWL.GetUpperBound(0)
                        ' In normalize mode, gain is stored as measured, with no reference
                        ' subtracted, and becomes the new reference.
                        NormPort.Gain.RawData(i) = dAmpAxis(i)
                        NormPort.GD.RawData(i) = dPhaseAxis(i) * (1.0E+12 * dPhiToTau)
                    Next
                End With

            End If

            NewData.Gain.bValid = True
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
            ' ToString carries the stack trace into the message.
            Throw New ODA_Exception(UN_ERROR, ex.ToString)

        Finally
            Erase dGain, dAmpAxis, dPhase, dPhaseAzimuth, dWL, dPhaseAxis
        End Try


    End Sub

    ''' <summary>
    ''' Returns (actual − estimated) / estimated PNA sweep time from fitted curves. Only 1601
    ''' and 801 points have fits; other counts, and any exception, give 0.
    ''' </summary>
    Private Function E_ST(ByVal PNA_SweepTime As Double) As Double

        'Uses a polynomial to estimate the sweep time error based on different PNA-X sweep times.
        'Note that the error is measured as a ratio of the estimated sweep time.
        '(actual_sweep_time - estimated_sweep_time)/estimated_sweep_time = E_ST

        Dim temp_E_ST As Double

        Try


            If m_PNA_NumPoints = 1601 Then

                'Way off the charts....
                If PNA_SweepTime < 1.3 Then
                    temp_E_ST = -0.054 * PNA_SweepTime ^ 2 + 0.1076 * PNA_SweepTime - 0.0558

                    'Valid for 1.3 to 14.75 sec.
                ElseIf PNA_SweepTime < 14.75 Then
                    temp_E_ST = -0.1976 * PNA_SweepTime ^ -0.9958

                    'Valid for 51 to 73.75 sec.
                ElseIf PNA_SweepTime > 51 And PNA_SweepTime < 73.75 Then
                    temp_E_ST = -0.0004 * PNA_SweepTime + 0.023

                    'Valid from 73.75 to 110 sec.
                ElseIf PNA_SweepTime >= 73.75 And PNA_SweepTime <= 110 Then
                    temp_E_ST = 0.0002 * PNA_SweepTime - 0.0274
                Else
                    ' Times from 14.75 s to 51 s inclusive, and times above 110 s, fall
                    ' through to this power law.
                    temp_E_ST = -0.4756 * PNA_SweepTime ^ -1.2824
                End If
            ElseIf m_PNA_NumPoints = 801 Then
                ''NOT USED in nominal operation. Too slow.
                If PNA_SweepTime >= 3.2 Then
                    temp_E_ST = -0.1749 * PNA_SweepTime ^ -1.3602
                ElseIf PNA_SweepTime < 3.2 And PNA_SweepTime >= 0.65 Then
                    temp_E_ST = -0.1 / PNA_SweepTime
                Else
                    ' Under 0.65 s with 801 points, no correction is applied.
                    Return 0
                End If
            Else
                Return 0
            End If
        Catch exp As Exception
            Console.WriteLine(exp.ToString)
            Return 0
        End Try

        Return temp_E_ST
    End Function

    ''' <summary>
    ''' Estimate in seconds: a fixed 0.15, the PNA sweep time, a trigger-count term, a span
    ''' term, and 0.02 per port. Example: 2.1 s, 4001 triggers, a 10.5 nm span and one port give
    ''' 0.15 + 2.1 + 0.26 + 1.8 + 0.02 = 4.33 s.
    ''' </summary>
    Private Function EstimateSweepTime(ByVal iNumVTrigs As Integer) As Double

        'Normal sweep time need to become nomalized to 1601 samples and a window apertures of 200kHz, 4 GHz of span.
        Dim dNormalSweepTime As Double
        Dim dWindowCalib As Double
        Dim dSpanCalib As Double
        Dim dVTrigCalib As Double
        Dim iPorts As Integer


        iPorts = 1
        dWindowCalib = 0.15
        dNormalSweepTime = m_oPNA.GetSweepTime(m_PNA_DataChannel, Nothing)

        If iNumVTrigs <= 500 Then
            dVTrigCalib = 0.04
        ElseIf iNumVTrigs <= 2000 Then
            dVTrigCalib = 0.09
        ElseIf iNumVTrigs <= 6500 Then
            dVTrigCalib = 0.26
        ElseIf iNumVTrigs <= 10000 Then
            dVTrigCalib = 0.43
        Else
            dVTrigCalib = 0.54
        End If

        'Determine Calibration based on span... (Should increse based on length of span)
        If m_TLS_SWEPTSpan <= 1 Then
            dSpanCalib = 1.0
        ElseIf m_TLS_SWEPTSpan <= 5 Then
            dSpanCalib = 1.2
        ElseIf m_TLS_SWEPTSpan <= 20 Then
            dSpanCalib = 1.8
        ElseIf m_TLS_SWEPTSpan <= 130 Then
            dSpanCalib = 2.8
        Else
            dSpanCalib = 3.2
        End If

        ' eAllPorts counts as two ports; every other value counts as one.
        If m_Port = enumTestPort.eAllPorts Then
            iPorts = 2
        End If

        'Return the sum of the PNAs sweep time and the calibration factor determined by experimentation...
        Return dWindowCalib + dNormalSweepTime + dVTrigCalib + dSpanCalib + 0.02 * iPorts

    End Function

    Private Function FindTLSMaxPower() As Double

        'This function corrects the ValidTLSPowerlimit that disallow out of range errors.
        'The Factory.TLS_Power_STrig is for correcting the bug that PNA-TLS sends down a different trigger command then SWEPT.  For SWEPT PNA trigs every
        '1000RDVs which has a  different power rating then single sweep trigs every 1600RDVs.

        m_TLS_PowerLevel = m_oTLS.GetMaxPowerForRange(m_TLS_SWEPTStart, m_TLS_SWEPTStop, 40)
        m_TLS_Attenuation = Double.NaN
        Select Case m_oNorm.MeasSettingsCopy.TLSParams.TLSPowerSelect
            Case eTLSPowerSelect.eHigh
                If m_Normalize Then
                    m_oNorm.MeasSettingsCopy.TLSParams.ValidTLSHighPower.LimitMax = Me.m_TLS_PowerLevel
                    m_oNorm.MeasSettingsCopy.TLSParams.TLSHighPower = Me.m_TLS_PowerLevel
                    m_oNorm.MeasSettingsCopy.TLSParams.AttenuationOutput2 = Me.m_TLS_Attenuation
                    m_oNorm.Results.TLSHighPower = Me.m_TLS_PowerLevel

                End If

                m_oMeas.Settings.TLSParams.ValidTLSHighPower.LimitMax = Me.m_TLS_PowerLevel
                m_oMeas.Settings.TLSParams.TLSHighPower = Me.m_TLS_PowerLevel
                m_oMeas.Settings.TLSParams.AttenuationOutput2 = Me.m_TLS_Attenuation
            Case eTLSPowerSelect.eLow_SSE
                If m_Normalize Then
                    m_oNorm.MeasSettingsCopy.TLSParams.ValidTLSLowSSEPower.LimitMax = Me.m_TLS_PowerLevel
                    m_oNorm.MeasSettingsCopy.TLSParams.TLSLowSSEPower = Me.m_TLS_PowerLevel
                End If

                m_oMeas.Settings.TLSParams.ValidTLSLowSSEPower.LimitMax = Me.m_TLS_PowerLevel
                m_oMeas.Settings.TLSParams.TLSLowSSEPower = Me.m_TLS_PowerLevel
        End Select

        Return m_TLS_PowerLevel

    End Function
    Private Sub PNA_SendSettings()

        m_oPNA.ClearAllWindows()

        'Set trigger source
        m_oPNA.TriggerType = AgilentPNA835x.NATriggerType.naTriggerTypeGlobal
        m_oPNA.TriggerSignal = AgilentPNA835x.NATriggerSignal.naTriggerExternalHigh

        'Setup PNA data ports, number of points, averaging, etc...
        If m_PNA_DataPort1Enabled Then
            ' SetAR returns a measurement number that replaces the 1 set in Setup. Later reads
            ' pass this number, not the port.
            m_PNA_DataPort1 = m_oPNA.SetAR(m_PNA_DataChannel, instAg880x.enumPNAReference.eR, instAg880x.enumPNASrcPort.ePORT1, instAg880x.enumPNAWindow.eWindow1)
            m_oPNA.SetMode(m_PNA_DataPort1, AgilentPNA835x.NADataFormat.naDataFormat_Phase)
            m_oPNA.SetStats(m_PNA_DataPort1, True)
            m_oPNA.SetIntrpolcal(m_PNA_DataPort1, False)

        End If
        If m_PNA_DataPort2Enabled Then
            m_PNA_DataPort2 = m_oPNA.SetBR(m_PNA_DataChannel, instAg880x.enumPNAReference.eR, instAg880x.enumPNASrcPort.ePORT1, instAg880x.enumPNAWindow.eWindow1)
            m_oPNA.SetMode(m_PNA_DataPort2, AgilentPNA835x.NADataFormat.naDataFormat_Phase)
            m_oPNA.SetStats(m_PNA_DataPort2, True)
            m_oPNA.SetIntrpolcal(m_PNA_DataPort2, False)

        End If

        m_oPNA.SetCWTimeMode(m_PNA_DataChannel)
        m_oPNA.SetCWFrequency(m_PNA_DataChannel, m_PNA_ModFreq)

        'Set the DAC value for the Modulation bias.
        m_oPNA.SetDAC(instAg880x.enumDACChannel.eDAC1, m_PNA_ModBias)

        m_oPNA.SetVeloFactor(1.0)
        m_oPNA.SetAveraging(m_PNA_DataChannel, True)
        m_oPNA.SetNumPoints(m_PNA_DataChannel, CShort(m_PNA_NumPoints))
        m_oPNA.SetPower(m_PNA_DataChannel, instAg880x.enumPNASrcPort.ePORT1, CSng(m_PNA_PowerLevel))
        m_oPNA.SetIfbw(m_PNA_DataChannel, CSng(m_PNA_IFBandwidth))
        m_oPNA.SetAvgFactor(m_PNA_DataChannel, CShort(m_PNA_AverageFactor))
        ' The trigger signal is left at 0 for this free-running sweep; eSweep sets it back to
        ' 4 before arming.
        m_oPNA.TriggerSignal = AgilentPNA835x.NATriggerSignal.naTriggerInternal


        'Send PNA single sweep command
        m_oPNA.DoSingleSweep(m_PNA_DataChannel, False)

        'Allow the PNA to sweep
        Thread.Sleep(50)

        'Stop the PNA sweep and release PNA
        m_oPNA.Abort(m_PNA_DataChannel, True)

        Thread.Sleep(100)
        m_oPNA.Channel_Events(True)

    End Sub

    Private Function DetermineSweepSpeed() As Double

        'Find available sweep speeds
        Dim dTempSweepSpeed As Double
        Dim dCalcSweepSpeed As Double
        Dim PNASweepTime As Double

        m_oPNA.GetSweepTime(m_PNA_DataChannel, PNASweepTime)


        'Note: The minimum speed is 2.5 nm.  We can go faster but the frequency synchronous sampling is messed when we do.
        'Note: Band 9 on tsl-10 and tls-11 will not perform at 40 nm/sec.
        'I have not been able to get the output sinusoid as flat as desired.
        'Now, 5 nm out of band 9 seems to knock the laser off so we decided to fix the problem with calculating the span smaller.
        'We'll test this out and gather some data to be sure that all is well with the instrument.

        If m_oNorm.Factory.UseCustomSettings("SUPER_ODA") Then
            'Changes to an expanded opening of the TLS start and stop wavelengths for a change in the designwhich allow more analysis at the beginning and
            'ending of the scan.  The research was being done to evaluate transmission fiber.  Since the TLS scan at < 0.02 nm/sec it seem right by
            'storing the more data from a single low speed sweep we can emulate the higher speed sweeps.
            m_TLS_SWEPTStart = Round(m_TLS_StartWavelength - m_oNorm.Factory.TLS_SWEPT_Margin + m_TLSWavelengthOffset, 5)
            ' As at the start, the factory margin replaces TLS_WLOFFSET at this end.
            m_TLS_SWEPTStop = Round(m_TLS_StopWavelength + m_oNorm.Factory.TLS_SWEPT_Margin + m_TLSWavelengthOffset, 5)
            m_TLS_SWEPTSpan = Round(m_TLS_SWEPTStop - m_TLS_SWEPTStart, 5)
        End If

        ' This is the speed at which the TLS sweep would last exactly as long as the PNA
        ' sweep.
        dTempSweepSpeed = (m_TLS_SWEPTSpan) / PNASweepTime

        ' Below 0.5 nm/s, the padding on each side drops from TLS_WLOFFSET to 0.1 and the
        ' speed is recomputed from the new span.
        If dTempSweepSpeed < 0.5 And m_oNorm.Factory.UseCustomSettings("SUPER_ODA") = False Then
            m_TLS_SWEPTStart = Round(m_TLS_StartWavelength - 0.1 + m_TLSWavelengthOffset, 5)
            m_TLS_SWEPTStop = Round(m_TLS_StopWavelength + 0.1 + m_TLSWavelengthOffset, 5)
            m_TLS_SWEPTSpan = Round(m_TLS_SWEPTStop - m_TLS_SWEPTStart, 5)
            dTempSweepSpeed = (m_TLS_SWEPTSpan) / PNASweepTime
        End If

        'The problem is that we need just the right pre- and post-tune delays to keep from running out of delay so we set
        '10 minutes of pre- and post-tune delay.


        Select Case dTempSweepSpeed
            ' The speed is rounded down to the next supported value, so the TLS sweep is never
            ' shorter than the PNA sweep. Example: 10.5 nm over 2 s is 5.25 nm/s, which
            ' becomes 5. Speeds of 40 or more are capped at 40, and speeds under 0.02 throw.
            Case Is < 0.02
                Throw New ODA_SettingsConflictException(1601, "Sweep Rate is too low.  Try increasing IF bandwitdh, increasing Span, or decreasing Trace points." & vbCrLf & _
                "IFBW  30Hz,  Span 0.753nm,  1601 Trace points" & vbCrLf & _
                "IFBW  70Hz,  Span 0.250nm,  1601 Trace points" & vbCrLf & _
                "IFBW 100Hz,  Span 0.0859nm, 1601 Trace points")
            Case Is < 0.1
                dCalcSweepSpeed = 0.02
            Case Is < 0.2
                dCalcSweepSpeed = 0.1
            Case Is < 0.5
                dCalcSweepSpeed = 0.2
            Case Is < 1
                dCalcSweepSpeed = 0.5
            Case Is < 2
                dCalcSweepSpeed = 1
            Case Is < 5
                dCalcSweepSpeed = 2
            Case Is < 10
                dCalcSweepSpeed = 5
            Case Is < 15
                dCalcSweepSpeed = 10
            Case Is < 20
                dCalcSweepSpeed = 15
            Case Is < 25
                dCalcSweepSpeed = 20
            Case Is < 30
                dCalcSweepSpeed = 25
            Case Is < 35
                dCalcSweepSpeed = 30
            Case Is < 40
                dCalcSweepSpeed = 35
            Case Else
                dCalcSweepSpeed = 40
        End Select


        Return dCalcSweepSpeed

    End Function

    ''' <summary>
    ''' Returns the virtual trigger step in units of 0.0001 nm, set by the 1e-9 and 1e13
    ''' factors. The step is chosen so a sweep from StartWL to StopWL at this speed makes no
    ''' more than TLS_DSP_LIMIT triggers, spaced SAMPLE_INTERVAL apart. Example: 10 nm at 5 nm/s
    ''' takes 2 s, which gives 4001 triggers on the first pass and a step of 25.
    ''' </summary>
    Private Function getVirtualTriggerStep(ByVal StartWL As Double, ByVal StopWL As Double, ByVal speed As Double) As Integer

        'Function to calculate the virtual trigger step to ensure that the
        'minimum number of trigger points are never exceeded even at the slowest speed.
        Dim T_WL As Double
        Dim T_time As Double
        Dim numVirtTrigs As Long
        Dim virtTrigStep As Integer
        Dim VirtTrigMultiplier As Integer


        'Check overall wavelength range
        '...calculate the time the tunable source takes
        'to scan the entire specified range at full
        'tunable laser speed.
        T_WL = (StopWL - StartWL) * 1.0E-09
        T_time = T_WL / (speed * 0.000000001)

        'Iterate Virtual Trigger Step Generation
        'Wavelength virtual trigger step is adjusted until the number
        'of points is less than tls_dsp_limit (limit of TLS)
        VirtTrigMultiplier = 0
        Do
            ' Each pass widens the trigger spacing to SAMPLE_INTERVAL times the multiplier, so
            ' the count falls until it fits the TLS limit. A multiplier of 1 gives one trigger
            ' per sample interval.
            VirtTrigMultiplier = VirtTrigMultiplier + 1
            ' Number of Virtual triggers that needs to be generated for 
            ' the current virtual trigger step.
            ' TIME/Sample Rate; +1 to include the Initial Virtual Trigger.
            numVirtTrigs = CLng(T_time / (SAMPLE_INTERVAL * VirtTrigMultiplier)) + 1

            'Number of samples in Hz
            virtTrigStep = CInt((T_WL / (numVirtTrigs - 1)) * 10 ^ 13)
        Loop While numVirtTrigs > TLS_DSP_LIMIT

        'Ensure that the virtual trigger step never returns a zero value.
        If virtTrigStep < 1 Then
            ' A short span at a large multiplier can round the step below 1; the TLS is never
            ' given 0.
            Return 1
        Else
            Return virtTrigStep
        End If

    End Function
#End Region

End Class
