' Runs a modulator bias search as a state machine. It sweeps a PNA DAC voltage from -5 V up to 2 V
' and back down in 0.1 V steps while the TLS is driving light. At each step it records the mean
' log-magnitude reading, then takes the midpoint between the forward and backward peak voltages.
' The caller builds the object, calls Setup and then Initiate, and calls Run over and over. Each
' Run call moves the state kept in eNextState by one step, and Run returns True once a result is
' stored in the normalization object. The TLS lock is taken in one state and released only on
' completion, on error cleanup or in Dispose.
Imports System.IO
Imports System.Windows.Forms
Imports Agilent.RALVITRA.Solnono.InstrumentObjects
Imports Agilent.RALVITRA.EldaLor.TestSeqParam
Imports Agilent.RALVITRA.EldaLor.PNASetComParams

''' <summary>
''' The test object's member order is fixed: Setup fills the sweep and instrument settings, Initiate
''' picks the first state, and Run must then be polled until it returns True.
''' </summary>
Friend Class tstQuickModBias
    Inherits tstObject

#Region "     CLASS Members"

    '--------------------------------------------
    Private Const MSGBOX_TITLE As String = "Fabrikam CD Test System"
    Private Const SPEEDLIGHT As Double = 2.997925 * (10 ^ 8)
    ''' <summary>
    ''' Used as the error number of the connection exception that ReturnModBias throws when the peak
    ''' readings show no signal.
    ''' </summary>
    Private Const UN_ERROR As Integer = 1469

    ''' <summary>
    ''' These are the states of the Run engine. The non-demo order is eInitTLS, then eInitPNA, then
    ''' eSetDACForward repeated, then eSetDACBackward repeated, then eMeasurePortDone. Any value
    ''' outside these ends in the invalid-state exception.
    ''' </summary>
    Private Enum enumModBiasState

        eDemoMode = 300
        eInitTLS = 301
        eInitPNA = 302
        eSetDACForward = 303
        eSetDACBackward = 304
        eMeasurePortDone = 305
    End Enum
    Public Enum enumTestStatus
        eAborted = -2
        eFailed = -1
        eNotTested = 0
        ePassed = 1
        eReTested = 2
    End Enum

    ''' <summary>
    ''' Setup fills this with the start voltage and its neighbours one step either side. For a start
    ''' of -5 and a step of 0.1, the values are -5.1, -5 and -4.9.
    ''' </summary>
    Private Structure structBiasData
        Public fVoltPrev As Double
        Public fVoltCurrent As Double
        Public fVoltNext As Double
        Public fPowerPrev As Double
        Public fPowerCurrent As Double
        Public fPowerNext As Double
    End Structure

    'Instance Variables
    Private m_sTestName As String
    Private m_eStatus As enumTestStatus = enumTestStatus.eNotTested
    Private m_sComment As String = ""
    Private m_bAborted As Boolean
    Private m_bTestPassed As Boolean
    Private m_bHasBeenCleanedUp As Boolean
    ''' <summary>
    ''' When this is True, the constructor leaves m_oPNA and m_oTLS as Nothing.
    ''' </summary>
    Private m_bSimulateData As Boolean

    Private m_oMeas As ODAMeasure
    Private m_oNorm As ODANormal
    Private m_structData As structBiasData


    Private m_fVoltage As Double
    Private m_fTolerance As Double
    Private m_bNormalized As Boolean

    ''' <summary>
    ''' This holds the state that the next Run call will execute. It survives between calls, so a
    ''' call that leaves it unchanged repeats the same state.
    ''' </summary>
    Private eNextState As enumModBiasState
    Private eStoreState As enumModBiasState   'temp variable

    Private m_CurrentPort As enumTestPort
    Private m_nChannel As instAg880x.enumPNAChannel
    Private m_MeasNum As Integer
    Private m_fCWFrequency As Double
    Private m_fIFbandwidth As Double
    Private m_fCWPower As Double
    Private m_fSweepTime As Double
    Private m_nAverageGroup As Short
    Private m_nNumPoints As Short
    Private m_fTLSpower As Double
    Private m_fTLSwavelength As Double
    Private m_fTLSStartWavelength As Double
    Private m_fTLSStopWavelength As Double
    Private m_iTLSturnOnAttempts As Short
    Private m_TLSPowerSelect As instAg816x.eOutputPath
    ''' <summary>
    ''' This is added to the midpoint wavelength in Setup. It is only reassigned when the wavelength
    ''' meter settings are enabled and detected, so otherwise it keeps the value it already had.
    ''' </summary>
    Private m_TLSWavelengthOffset As Double

    ''' <summary>
    ''' These define the sweep grid that ReturnModBias assumes when it turns list indexes back into
    ''' volts: index i means -5 + 0.1·i.
    ''' </summary>
    Private m_fDACVoltageStart As Double
    Private m_fDACVoltageStop As Double
    Private m_fDACVoltageStep As Double

    '   Test Data

    '   - Scalar
    Private m_fPowerMinimum As Double
    Private m_fPowerMaximum As Double
    Private m_fPowerRatio As Double

    Private m_sDescription As String
    Private m_PortsEnabled As enumTestPort
    Private m_Repeat As Boolean
    Private m_RunCount As Integer
    Private m_DemoMode As Boolean
    Private m_TestName As String
    Private m_TestType As Agilent.RALVITRA.Solnono.InstrumentObjects.ODACommon.enumTestType
    Private m_EstimatedTestTime As Double
    Private m_LogFile As String

    ''' <summary>
    ''' Shared instrument objects. The TLS object is guarded by ThreadProtection acquire and release
    ''' calls keyed by this class's type name.
    ''' </summary>
    Private m_oPNA As instAg880x
    Private m_oTLS As instAg816x

#End Region ' Member declarations

#Region " Test Object Implementation"
    ''' <summary>
    ''' Assigns the field on every read, so the stored name is always this constant once it has been
    ''' read.
    ''' </summary>
    Public Overrides ReadOnly Property TestName() As String
        Get
            m_TestName = "Modulator Bias"
            Return m_TestName
        End Get
    End Property
    Public Overrides Property TestType() As Agilent.RALVITRA.Solnono.InstrumentObjects.ODACommon.enumTestType
        Get
            Return m_TestType
        End Get
        Set(ByVal Value As Agilent.RALVITRA.Solnono.InstrumentObjects.ODACommon.enumTestType)
            m_TestType = Value
        End Set
    End Property

    ''' <summary>
    ''' Stays zero until the eInitPNA state sets 5 seconds.
    ''' </summary>
    Public Overrides ReadOnly Property EstimatedTestTime() As TimeSpan
        Get
            Return TimeSpan.FromSeconds(m_EstimatedTestTime)
        End Get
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
            Return m_PortsEnabled
        End Get
        Set(ByVal Value As enumTestPort)
            m_PortsEnabled = Value
        End Set
    End Property
    Public Property Comment() As String
        Get
            Return m_sComment
        End Get
        Set(ByVal Value As String)
            ' Blank input is ignored. Other text is trimmed and put in front of the earlier
            ' comments with a line break, so the newest comment comes first.
            If Trim(Value) <> "" Then m_sComment = Trim(Value) & vbCrLf & m_sComment
        End Set
    End Property
    Public Property Aborted() As Boolean
        Get
            Return m_bAborted
        End Get
        Set(ByVal Value As Boolean)
            m_bAborted = Value
        End Set
    End Property

    Public ReadOnly Property Status() As enumTestStatus
        Get
            Return m_eStatus
        End Get
    End Property
#End Region ' Test Object Implementation

#Region " Constructors/Finalizer"
    '----------------------------
    '--- Standard Constructor ---
    Public Sub New(ByRef oMeas As ODAMeasure, ByRef oNorm As ODANormal, ByRef oPNA As instAg880x, ByRef oTLS As instAg816x, Optional ByVal SimulateData As Boolean = False)

        ' The instrument references are kept only when data is not simulated, so later instrument
        ' calls depend on SimulateData being False.
        m_sTestName = Me.GetType.Name

        m_bSimulateData = SimulateData
        m_oMeas = oMeas
        m_oNorm = oNorm
        If Not SimulateData Then
            m_oPNA = oPNA
            m_oTLS = oTLS
        End If

        Try

            ' HH is the 24-hour field, so each second of the day gives its own name. An existing
            ' file of that name is deleted rather than appended to. The read-only attribute is
            ' cleared first because File.Delete fails on read-only files. Errors here are ignored.
            m_LogFile = Application.StartupPath & "\ModBias_" & Format(Now(), "yyyyMMdd_HHmmss") & ".txt"
            If IO.File.Exists(m_LogFile) Then
                IO.File.SetAttributes(m_LogFile, IO.FileAttributes.Normal)
                IO.File.Delete(m_LogFile)
            End If
        Catch ex As Exception

        End Try

    End Sub

#End Region ' Constructors/Finalizer

#Region " Public Methods"
    '----------------------------------
    Public Overrides Sub Setup(ByVal Normalize As Boolean, ByRef CheckStatusMsg As Boolean)
        '-----------------------------------------------------------------------
        'PURPOSE:           Setup the test object

        Try
            ' Only VISA errors reporting no port response or a measurement fault are swallowed
            ' here. They leave the remaining settings unassigned. Any other exception type is not
            ' caught.
            m_bNormalized = Normalize

            With m_oMeas.Settings
                m_fCWPower = .Sensitivity.RFPower
                m_nAverageGroup = 1 'min averaging
                m_iTLSturnOnAttempts = 2

                If .MWMParams.Enabled And .MWMParams.Detected Then
                    ' The offset is taken from the normalization results as a raw value, not from
                    ' the measurement settings.
                    m_TLSWavelengthOffset = m_oNorm.WavelengthOffset.RawDataValue
                End If

                'get the wavelegnth to starts with
                If m_bNormalized Then
                    m_fTLSStartWavelength = CType(m_oNorm.Results, ODABaseResults).XStart
                    m_fTLSStopWavelength = CType(m_oNorm.Results, ODABaseResults).XStop
                    ' With a normalized start of 1520 and stop of 1570, the midpoint is 1545. With
                    ' an offset of 0.0123, the wavelength is then rounded to four decimals, giving
                    ' 1545.0123.
                    m_fTLSwavelength = (m_fTLSStartWavelength + m_fTLSStopWavelength) / 2.0
                Else
                    m_fTLSwavelength = (.XAxisParams.XAxisStart + .XAxisParams.XAxisStop) / 2.0
                    m_fTLSStartWavelength = .XAxisParams.XAxisStart
                    m_fTLSStopWavelength = .XAxisParams.XAxisStop
                End If

                'apply the WL offset
                m_fTLSwavelength = Math.Round(m_fTLSwavelength + m_TLSWavelengthOffset, 4)

                m_fTLSpower = m_oMeas.Settings.TLSParams.TLSHighPower
                m_TLSPowerSelect = instAg816x.eOutputPath.eHigh

            End With

            ' These are fixed CW measurement settings: 1 GHz, 1 kHz IF bandwidth and 3 points per
            ' sweep. Averaging uses a factor of 1.
            m_nChannel = instAg880x.enumPNAChannel.eChannel1
            m_fCWFrequency = 1000000000.0#
            m_fIFbandwidth = 1000.0#
            m_nNumPoints = 3
            m_fPowerMinimum = 100.0#
            m_fPowerMaximum = 0.0#
            m_fPowerRatio = 1.01
            m_fTolerance = 0.01
            ' The forward sweep covers -5.0 to 2.0 V, which is 71 readings. The backward sweep
            ' re-measures 2.0 V and ends at -5.0 V, also 71 readings.
            m_fDACVoltageStart = -5.0#
            m_fDACVoltageStop = 2.0#
            m_fDACVoltageStep = 0.1#

            ' initialize power sweep structure
            m_structData.fVoltCurrent = m_fDACVoltageStart
            ' Prev and next are one step below and one step above the start voltage.
            m_structData.fVoltPrev = m_structData.fVoltCurrent - m_fDACVoltageStep
            m_structData.fVoltNext = m_structData.fVoltCurrent + m_fDACVoltageStep

            ' Only an exact ePort2 selects port 2. Every other Port value, including combinations,
            ' runs on port 1.
            Select Case Port
                Case enumTestPort.ePort2
                    m_CurrentPort = enumTestPort.ePort2
                Case Else
                    m_CurrentPort = enumTestPort.ePort1
            End Select

        Catch oException As ODA_VISAException
            If oException.Number = eRalvitraErrCodes.eErrMeasPortNoResponse Or oException.Number = eRalvitraErrCodes.eErrMeasFault Then
                Exit Sub
            Else
                Throw oException
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Must run before the Run loop. It counts the run and resets the state machine, so a new
    ''' Initiate restarts a finished or interrupted test from the first state.
    ''' </summary>
    Public Overrides Sub Initiate()


        m_RunCount = m_RunCount + 1

        If m_DemoMode Then
            eNextState = enumModBiasState.eDemoMode
        Else
            eNextState = enumModBiasState.eInitTLS
        End If


    End Sub

    ''' <summary>
    ''' Does one step of the state machine per call. It returns True only from the demo and finished
    ''' states. Every other path returns False, so the caller keeps calling, with the per-state
    ''' sleep left to the caller. The ModBias valid flags are cleared on every call, so data is
    ''' reported only on the call that produces it.
    ''' </summary>
    Public Overrides Function Run(ByRef NewData_P1 As structUpdateData, ByRef NewData_P2 As structUpdateData, ByRef CheckStatusMsg As Boolean, Optional ByRef SleepInterval As Integer = 10) As Boolean
        '-----------------------------------------------------------------------
        'PURPOSE:           Initial post test object.

        Static tmrCurrentTime As Date
        ' Static locals keep the sweep position, the phase flag, the failure count and both
        ' reading lists between Run calls on this instance. eInitPNA resets them before each
        ' sweep.
        Static aldFDAC As New ArrayList
        Static aldBDAC As New ArrayList
        Static iNumForwardFailures As Integer
        Static sngDACVoltage As Double
        Static bSweeping As Boolean
        Dim bTempFlag1 As Boolean
        Dim bCleanup As Boolean

        Dim meanReading As Double

        Try

            NewData_P1.ModBias.bValid = False
            NewData_P1.bTimeEstimateReady = False
            NewData_P2.ModBias.bValid = False
            NewData_P2.bTimeEstimateReady = False


            Select Case eNextState
                Case enumModBiasState.eDemoMode

                    ' Demo mode touches no instrument. It reports the fixed -2.02 V on port 1 only
                    ' and finishes on the first call.
                    m_fVoltage = -2.02
                    m_oNorm.ModBiasVoltage.RawDataValue = m_fVoltage
                    NewData_P1.ModBias.bValid = True
                    NewData_P1.ModBias.dData = m_fVoltage

                    Return True

                Case enumModBiasState.eInitTLS

                    bSweeping = False
                    ' If the lock is not acquired, eNextState stays at eInitTLS and Run returns
                    ' False, so the acquire is tried again on the next call.
                    If m_oTLS.ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.eAcquire) Then


                        tmrCurrentTime = Now()

                        m_oTLS.SetOutputPath(m_TLSPowerSelect)
                        m_oTLS.SetWavelength(m_fTLSwavelength, False)
                        m_oTLS.AttenuationAuto = True
                        m_oTLS.SetPowerLevel(m_fTLSpower)
                        m_oTLS.SetOutput("ON", m_iTLSturnOnAttempts)


                        'proceed to next step
                        eNextState = enumModBiasState.eInitPNA

                    End If

                Case enumModBiasState.eInitPNA
                    m_oPNA.ClearAllWindows()
                    ' The DAC is set to the sweep start before the measurement is built, so the
                    ' first forward point begins from the same level.
                    m_oPNA.SetDAC(instAg880x.enumDACChannel.eDAC1, m_fDACVoltageStart)


                    'Setup the PNA to CHAR DAC Mode via set COM

                    m_oPNA.TriggerType = CType(PNASetComParams.PNASetComTriggerType.eTriggerTypeImmediate, AgilentPNA835x.NATriggerType)
                    m_oPNA.TriggerSignal = CType(PNASetComParams.PNASetComTriggerSignal.eTriggerSignalInternal, AgilentPNA835x.NATriggerSignal)
                    ' Setting the estimate here is what makes EstimatedTestTime return 5 seconds.
                    ' The time-estimate flag is raised only for the port under test.
                    m_EstimatedTestTime = 5.0

                    Select Case m_CurrentPort
                        Case enumTestPort.ePort2
                            NewData_P2.bTimeEstimateReady = True
                            m_MeasNum = m_oPNA.SetBR(m_nChannel, instAg880x.enumPNAReference.eR, instAg880x.enumPNASrcPort.ePORT1, instAg880x.enumPNAWindow.eWindow1)
                        Case Else ' Assume Port 1
                            NewData_P1.bTimeEstimateReady = True
                            m_MeasNum = m_oPNA.SetAR(m_nChannel, instAg880x.enumPNAReference.eR, instAg880x.enumPNASrcPort.ePORT1, instAg880x.enumPNAWindow.eWindow1)
                    End Select

                    ' The measurement number returned by SetAR or SetBR identifies the trace that
                    ' later gets its format, statistics and GetMean reads.
                    m_oPNA.SetMode(m_MeasNum, AgilentPNA835x.NADataFormat.naDataFormat_LogMag)
                    m_oPNA.SetCWTimeMode(m_nChannel)
                    m_oPNA.SetCWFrequency(m_nChannel, m_fCWFrequency)
                    m_oPNA.SetPower(m_nChannel, m_CurrentPort, m_fCWPower)
                    m_oPNA.SetIfbw(m_nChannel, m_fIFbandwidth)
                    m_oPNA.SetNumPoints(m_nChannel, m_nNumPoints)
                    m_oPNA.SetSweepAuto(m_nChannel)
                    m_oPNA.SetIntrpolcal(m_MeasNum, True)
                    m_oPNA.SetStats(m_MeasNum, True)
                    m_oPNA.SetAveraging(m_nChannel, True)
                    m_oPNA.SetAvgFactor(m_nChannel, m_nAverageGroup)
                    m_oPNA.GetSweepTime(m_nChannel, m_fSweepTime)
                    m_oPNA.SetDACMode(m_nChannel, AgilentPNA835x.NAOutputVoltageMode.eCharDACOutputRamp)
                    m_oPNA.Channel_Events(True)

                    'proceed to next step
                    bSweeping = False
                    ' Clearing both lists here keeps readings from an earlier run from shifting
                    ' the index-to-voltage mapping used by ReturnModBias.
                    sngDACVoltage = m_fDACVoltageStart
                    iNumForwardFailures = 0
                    aldFDAC.Clear()
                    aldBDAC.Clear()
                    eNextState = enumModBiasState.eSetDACForward

                Case enumModBiasState.eSetDACForward


                    ' Each voltage takes at least two calls. The first sets the DAC and starts a
                    ' single sweep. Later calls poll SweepComplete until the reading can be taken.
                    ' bSweeping records which phase is pending.
                    If Not bSweeping Then
                        bSweeping = True

                        'Set the individual DAC values during the DAC sweep
                        m_oPNA.SetDAC(instAg880x.enumDACChannel.eDAC1, sngDACVoltage)
                        m_oPNA.DoSingleSweep(m_nChannel, True)

                        'go to next state
                        eNextState = enumModBiasState.eSetDACForward

                    ElseIf m_oPNA.SweepComplete(m_nChannel) Then 'If the sweep is not complete loop back up to this state
                        bSweeping = False
                        meanReading = m_oPNA.GetMean(m_MeasNum, AgilentPNA835x.NADataFormat.naDataFormat_LogMag)
                        ' At the start voltage, a reading below -80 is discarded and the same
                        ' voltage is swept again, as long as the failure count stays at 25 or
                        ' below.
                        If sngDACVoltage = m_fDACVoltageStart And meanReading < -80 Then   'Check if meanReading under analog bias
                            iNumForwardFailures = iNumForwardFailures + 1
                            If iNumForwardFailures > 25 Then

                            Else
                                bSweeping = False
                                eNextState = enumModBiasState.eSetDACForward
                                Exit Select
                            End If
                        End If

                        ' The reading is stored before the voltage moves on, so list index i
                        ' matches -5 + 0.1·i.
                        aldFDAC.Add(meanReading)
                        ' Rounding to two decimals stops repeated 0.1 additions from drifting.
                        ' Drift would break the equality test against the start voltage and the
                        ' stop comparison.
                        sngDACVoltage = Math.Round((sngDACVoltage + m_fDACVoltageStep), 2)
                        'Check the DAC value
                        If sngDACVoltage > m_fDACVoltageStop Then
                            ' Clamping to the stop means the backward sweep starts by measuring
                            ' 2.0 V again. For example, 2.0 + 0.1 gives 2.1, which is clamped back
                            ' to 2.0.
                            sngDACVoltage = m_fDACVoltageStop
                            'go to next state
                            eNextState = enumModBiasState.eSetDACBackward
                        Else
                            'go back to this state
                            eNextState = enumModBiasState.eSetDACForward

                        End If
                    Else
                        'go back to this state
                        eNextState = enumModBiasState.eSetDACForward

                    End If

                Case enumModBiasState.eSetDACBackward

                    ' Uses the same two-phase set-and-poll pattern as the forward state, while the
                    ' voltage steps downward.
                    If Not bSweeping Then
                        bSweeping = True

                        'Set the individual DAC values during the DAC sweep
                        m_oPNA.SetDAC(instAg880x.enumDACChannel.eDAC1, sngDACVoltage)
                        m_oPNA.DoSingleSweep(m_nChannel, True)

                        'go to next state
                        eNextState = enumModBiasState.eSetDACBackward

                    ElseIf m_oPNA.SweepComplete(m_nChannel) Then 'If the sweep is not complete loop back up to this state
                        bSweeping = False
                        meanReading = m_oPNA.GetMean(m_MeasNum, AgilentPNA835x.NADataFormat.naDataFormat_LogMag)
                        ' Backward readings are stored from 2.0 V down. ReturnModBias reverses
                        ' them so that both lists run from -5 V upward.
                        aldBDAC.Add(meanReading)
                        sngDACVoltage = Math.Round((sngDACVoltage - m_fDACVoltageStep), 2)

                        'Check the DAC value
                        If sngDACVoltage < m_fDACVoltageStart Then
                            'go to next state
                            eNextState = enumModBiasState.eMeasurePortDone
                        Else
                            'go back to this state
                            eNextState = enumModBiasState.eSetDACBackward
                        End If
                    Else
                        'go back to this state
                        eNextState = enumModBiasState.eSetDACBackward

                    End If

                Case enumModBiasState.eMeasurePortDone
                    ' Find the MOD BIAS from the curve and set it
                    m_fVoltage = ReturnModBias(aldFDAC, aldBDAC)

                    ' The DAC is left at the computed bias, and the value is written to the
                    ' normalization object and reported on the port under test.
                    m_oPNA.SetDAC(instAg880x.enumDACChannel.eDAC1, m_fVoltage)

                    m_oNorm.ModBiasVoltage.RawDataValue = m_fVoltage

                    Select Case m_CurrentPort
                        Case enumTestPort.ePort2
                            NewData_P2.ModBias.bValid = True
                            NewData_P2.ModBias.dData = m_fVoltage
                        Case Else
                            NewData_P1.ModBias.bValid = True
                            NewData_P1.ModBias.dData = m_fVoltage
                    End Select

                    ' Normal completion is the only place where Run itself releases the lock it
                    ' acquired in eInitTLS.
                    m_oTLS.ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.eRelease)

                    Return True

                Case Else
                    ' This exception is caught by the ODA_Exception handler below, which sets
                    ' cleanup so the TLS lock is released.
                    Throw New ODA_Exception(1400, "ModBias Engine entered invalid state (" & eNextState.ToString & ")")
            End Select


            ' bTempFlag1 is never assigned, so this returns False for every state that has not
            ' finished.
            Return bTempFlag1

        Catch this_ex As ODA_VISAException

            ' These two VISA codes end the call with False and no cleanup. eNextState is
            ' unchanged, so the same state runs again on the next call.
            If this_ex.Number = eRalvitraErrCodes.eErrMeasPortNoResponse Or this_ex.Number = eRalvitraErrCodes.eErrMeasFault Then
                Exit Function
            Else
                bCleanup = True
                Throw this_ex
            End If

        Catch this_ex As ODA_ConnectionException
            bCleanup = True
            ' Rethrown as a new exception with the same number, message and type, including the
            ' no-signal exception raised by ReturnModBias.
            Throw New ODA_ConnectionException(this_ex.Number, this_ex.Message, this_ex.CEType)

        Catch this_ex As OverflowException
            bCleanup = True
            ' Overflow and division by zero both become the same error 1401 with a connection
            ' hint.
            Throw New ODA_Exception(1401, "Modulator Bias program was unable to finish.  Check to make sure the Test Set is properly connected and turned on.")

        Catch this_ex As DivideByZeroException
            bCleanup = True
            Throw New ODA_Exception(1401, "Modulator Bias program was unable to finish.  Check to make sure the Test Set is properly connected and turned on.")

        Catch this_ex As ODA_Exception
            bCleanup = True
            Throw New ODA_Exception(this_ex.Number, this_ex.Message)
        Catch ex As Exception
            bCleanup = True
            ' The new exception carries the original's inner exception, not the original exception
            ' itself.
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            ' Releases the TLS lock on every path that set bCleanup, which is every rethrow.
            If bCleanup Then
                m_oTLS.ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.eRelease)
            End If

        End Try

    End Function

    ''' <summary>
    ''' The TLS lock is released whenever a TLS object is held, even if this instance never acquired
    ''' it. The references are then dropped.
    ''' </summary>
    Public Overrides Sub Dispose()
        '-----------------------------------------------------------------------
        'PURPOSE                Handles disposal functions


        Try

            If Not m_DemoMode Then
            End If

        Catch oException As ODA_VISAException

        Finally
            If Not (m_oTLS Is Nothing) Then m_oTLS.ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.eRelease)
            m_oMeas = Nothing
            m_oNorm = Nothing
            m_oPNA = Nothing
            m_oTLS = Nothing
            GC.SuppressFinalize(Me)
        End Try

    End Sub
#End Region

#Region " Private Methods"

    ''' <summary>
    ''' Reads the highest TLS power available over the start-to-stop wavelength range. It stores
    ''' that value in m_fTLSpower and returns it.
    ''' </summary>
    Private Function FindTLSMaxPower() As Double

        m_fTLSpower = m_oTLS.GetMaxPowerForRange(m_fTLSStartWavelength, m_fTLSStopWavelength, 40)

        ' The limit and the setting are updated in both the normalization copy and the measurement
        ' settings, but only for the high or low-SSE path that is selected. Any other selection
        ' leaves both settings unchanged.
        Select Case m_oNorm.MeasSettingsCopy.TLSParams.TLSPowerSelect
            Case InstrumentObjects.ODATLS.eTLSPowerSelect.eHigh
                m_oNorm.MeasSettingsCopy.TLSParams.ValidTLSHighPower.LimitMax = m_fTLSpower
                m_oNorm.MeasSettingsCopy.TLSParams.TLSHighPower = m_fTLSpower

                m_oMeas.Settings.TLSParams.ValidTLSHighPower.LimitMax = m_fTLSpower
                m_oMeas.Settings.TLSParams.TLSHighPower = m_fTLSpower

            Case InstrumentObjects.ODATLS.eTLSPowerSelect.eLow_SSE
                m_oNorm.MeasSettingsCopy.TLSParams.ValidTLSLowSSEPower.LimitMax = m_fTLSpower
                m_oNorm.MeasSettingsCopy.TLSParams.TLSLowSSEPower = m_fTLSpower

                m_oMeas.Settings.TLSParams.ValidTLSLowSSEPower.LimitMax = m_fTLSpower
                m_oMeas.Settings.TLSParams.TLSLowSSEPower = m_fTLSpower

        End Select

        Return m_fTLSpower

    End Function

    ''' <summary>
    ''' Both lists must hold readings on the -5 V, 0.1 V grid, with the backward list in sweep
    ''' order. A missing list or one with one entry or fewer returns -5 and logs bad data. Note that
    ''' the backward list passed in is reversed in place.
    ''' </summary>
    Private Function ReturnModBias(ByRef aldFData As ArrayList, ByRef aldBData As ArrayList, Optional ByVal dLossDownFromPeak As Double = 0.1) As Double
        Dim bStepFound As Boolean
        Dim meanReadingM0P5V_Backward As Double
        Dim meanReadingM0P5V_Forward As Double
        Dim meanReadingMidVoltage As Double
        Dim meanReadingP0P5V_Backward As Double
        Dim meanReadingP0P5V_Forward As Double
        Dim iIndex As Integer
        Dim iaCenter As Integer
        Dim iaLeft As Integer
        Dim iStepLoc As Integer
        Dim iaRight As Integer
        Dim iReturnValue As Double

        If IsNothing(aldFData) Then
            iReturnValue = -5
            LogInformation("Bad Data!")
        Else

            If aldFData.Count <= 1 Then
                iReturnValue = -5
                LogInformation("Bad Data!")
            Else
                If IsNothing(aldBData) Then
                    iReturnValue = -5
                    LogInformation("Bad Data!")
                Else
                    If aldBData.Count <= 1 Then
                        iReturnValue = -5
                        LogInformation("Bad Data!")
                    Else

                        iaLeft = 0
                        iaRight = 0
                        iaCenter = 0
                        iStepLoc = 0
                        bStepFound = False

                        ' After reversal, backward index i also means -5 + 0.1·i, so both lists
                        ' share one voltage axis.
                        aldBData.Reverse()

                        LogInformation("Voltage" & vbTab & "Forward" & vbTab & "Backward")
                        For iIndex = 0 To aldBData.Count - 1

                            ' iStepLoc follows the lowest backward reading so far, moving to later
                            ' indexes on ties. A step counts as found once that low is more than 1
                            ' below the reading at iaCenter.
                            If aldBData(iIndex) <= aldBData(iStepLoc) Then

                                iStepLoc = iIndex
                                If Math.Abs(aldBData(iStepLoc) - aldBData(iaCenter)) > 1 Then
                                    bStepFound = True
                                End If

                            End If

                            ' iaCenter follows the highest backward reading. Before a step is
                            ' found, any reading that is equal or higher moves it. After a step, a
                            ' new peak must exceed the current one by more than 0.5 to move it.
                            If aldBData(iIndex) >= aldBData(iaCenter) Then
                                If bStepFound Then
                                    If Math.Abs(aldBData(iaCenter) - aldBData(iIndex)) > 0.5 Then
                                        iaCenter = iIndex
                                    End If
                                Else
                                    iaCenter = iIndex
                                End If
                            End If

                            ' Each log row is the voltage for this index with the forward and
                            ' backward readings. The forward list is read with the backward index,
                            ' so it needs at least as many entries.
                            LogInformation((Math.Round((-5) + (iIndex * 0.1), 2) & vbTab) & aldFData(iIndex) & vbTab & aldBData(iIndex))
                        Next

                        ' The forward search begins at the backward peak index, so it only looks
                        ' at voltages at or above that point.
                        bStepFound = False
                        iaLeft = iaCenter
                        iaRight = iaCenter

                        For iIndex = iaLeft To aldFData.Count - 1

                            ' iaRight follows the lowest forward reading after the peak. The
                            ' search stops at the first point where that low is more than 1 below
                            ' the reading at iaLeft.
                            If aldFData(iIndex) <= aldFData(iaRight) Then
                                iaRight = iIndex
                                If Math.Abs(aldFData(iaRight) - aldFData(iaLeft)) > 1 Then
                                    bStepFound = True
                                    Exit For
                                End If
                            End If

                            ' iaLeft follows the highest forward reading seen before the drop.
                            If aldFData(iIndex) >= aldFData(iaLeft) Then
                                iaLeft = iIndex
                            End If

                        Next

                        ' Indexes are converted back to volts on the fixed grid. For example,
                        ' iaLeft = 30 gives -2.0 V and iaCenter = 29 gives -2.1 V.
                        meanReadingM0P5V_Forward = -5 + (iaLeft * 0.1)
                        meanReadingP0P5V_Forward = -5 + (iaRight * 0.1)

                        meanReadingM0P5V_Backward = -5 + (iaCenter * 0.1)
                        meanReadingP0P5V_Backward = -5 + (iStepLoc * 0.1)

                        ' The bias is the mean of the forward and backward peak voltages. With the
                        ' example above, (-2.0 + -2.1) / 2 = -2.05 V. The step voltages are only
                        ' logged.
                        meanReadingMidVoltage = (meanReadingM0P5V_Forward + meanReadingM0P5V_Backward) / 2
                        iReturnValue = meanReadingMidVoltage


                        ' Write the log file to a log file
                        LogInformation("")
                        LogInformation("Forward Min/Max Voltages = " & meanReadingP0P5V_Forward.ToString & ", " & meanReadingM0P5V_Forward.ToString())
                        LogInformation("Backward Min/Max Voltages = " & meanReadingP0P5V_Backward.ToString & ", " & meanReadingM0P5V_Backward.ToString())
                        LogInformation("Mod Bias = " & meanReadingMidVoltage.ToString())

                        ' If either peak reading is below -80, it is treated as no light. The
                        ' exception is thrown after logging, so the log still shows the sweep.
                        If aldFData(iaLeft) < -80 Or aldBData(iaCenter) < -80 Then
                            Throw New ODA_ConnectionException(UN_ERROR, "A signal could not be detected on Port " & m_CurrentPort & ".  Make sure that all fiber connections are clean and secure.", ODA_ConnectionException.enumCEType.NoSignalDetected)
                        End If


                    End If
                End If
            End If
        End If
        ' Returns -5 for bad input. Otherwise it returns the midpoint voltage, unless the
        ' no-signal exception was thrown.
        Return iReturnValue

    End Function

    '******************************************************************************************
    '  Subroutine:      LogInformation
    ' 
    '  Parameters:      String - A string of information that we want to log to the log file
    ' 
    '  Returns:         nothing
    ' 
    '  Description:     This routine was added so that for PROFESSIONAL EDITION of IA/MA we can
    '                   debug the programs.  It logs the information to a local log file, so that
    '                   we can now whether or not different methods are working correctly.  So it is
    '                   necessary to log the information.
    '
    '******************************************************************************************
    ' 

    Private Sub LogInformation(ByVal sInfo As String)

        Dim fStream As FileStream
        Dim writer As StreamWriter

        Try
            ' Nothing is written unless bIAMAPROTO is True. Each call opens the file in Append
            ' mode, which creates it if missing, writes one line and closes it again.
            If bIAMAPROTO Then
                If IO.File.Exists(m_LogFile) Then IO.File.SetAttributes(m_LogFile, IO.FileAttributes.Normal)

                ' The read-only attribute is cleared just before this, since opening a read-only
                ' file for writing raises UnauthorizedAccessException.
                fStream = IO.File.Open(m_LogFile, FileMode.Append)
                writer = New StreamWriter(fStream)
                writer.AutoFlush = True

                writer.WriteLine(sInfo)
            End If

        Catch Ex As UnauthorizedAccessException
            ' Logging errors are only written to the console. They never reach the test sequence.
            Console.WriteLine(Ex.ToString())

        Catch this_ex As Exception
            Console.WriteLine("Error Logging information!" & vbCrLf & this_ex.ToString())

        Finally

            ' The same flag test as above decides whether the writer and stream need closing, so
            ' the two tests must stay in step.
            If bIAMAPROTO Then
                If Not writer Is Nothing Then writer.Close()
                If Not fStream Is Nothing Then fStream.Close()
                writer = Nothing
                fStream = Nothing
            End If

        End Try
    End Sub
#End Region ' Private Methods

End Class
