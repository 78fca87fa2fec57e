Option Explicit On

Imports System.Math
Imports Agilent.RALVITRA.Solnono.InstrumentObjects
Imports Agilent.RALVITRA.Solnono

Partial Class tstMeasureLength
    Inherits tstObject

#Region " Constructors and Destructors "

    ''' <summary>
    ''' Instruments and the group-delay sub-test are only stored when data is not simulated.
    ''' </summary>
    Public Sub New( _
                        ByRef oMeas As ODAMeasure, _
                        ByRef oNorm As ODANormal, _
                        ByRef oPNA As instAg880x, _
                        ByRef oTLS As instAg816x, _
                   Optional ByVal SimulateData As Boolean = False _
                  )

        ' The runtime type name is also used as the owner key for the laser lock.
        m_sTestName = Me.GetType.Name
        m_bSimulateData = SimulateData

        '
        ' Save the incoming reference to the ODAMeasure and ODANormal data repository object
        '
        m_oMeas = oMeas
        m_oNorm = oNorm

        If SimulateData = False Then
            '
            ' Save the incoming reference to the PNA and TLS instr obj
            m_oPNA = oPNA
            m_oTLS = oTLS
        End If

        '
        ' Instantiate the sub tests
        '
        m_otstAGD = New tstAbsoluteGroupDelay(oMeas, oNorm, oPNA, oTLS, SimulateData)
    End Sub

    ''' <summary>
    ''' Artificially destructs the object as the GC does not call this in a timely manner.
    ''' GC.SuppressFinalize is called to ensure GC does not need to call it and wastes time.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Sub Dispose()
        Try
            If m_DemoMode = False Then
            End If
        Catch ex As ODA_VISAException
        Finally
            ' The laser lock is released in Finally, so it is given up even if cleanup throws.
            If Me.m_oTLS IsNot Nothing Then
                m_oTLS.ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.eRelease)
            End If

            m_oMeas = Nothing
            m_oNorm = Nothing
            m_oPNA = Nothing
            m_oTLS = Nothing
            m_oWMM = Nothing
            m_otstAGD = Nothing

            ' Dispose has already cleared the references, so the finalizer is skipped.
            GC.SuppressFinalize(Me)
        End Try
    End Sub 'Dispose

#End Region
    Public Enum enumTestStatus
        eAborted = -2
        eFailed = -1
        eNotTested = 0
        ePassed = 1
        eReTested = 2
    End Enum

#Region " Enumerations "
    ''' <summary>
    ''' The states start at 500, so the later states follow on as 501 to 505.
    ''' </summary>
    Private Enum enumMeasLengthState As Int32

        eDemoMode = 500
        eSetTLSWL
        eSetTLSPower
        ePreparePNA
        eInitiateAGD
        eCalculateLength

    End Enum : Private NextState As enumMeasLengthState

#End Region

#Region " Constants "
    Private Const MSGBOX_TITLE As String = "Contoso CD Test System"

    ''' <summary>
    ''' The speed of light in vacuum in m/s, rounded to 299 792 500.
    ''' </summary>
    Private Const SPEEDLIGHT As Double = 299792500

    Private Const UN_ERROR As Int32 = 1471

#End Region

#Region " Private Member Variables "

    'General
    Private m_sTestName As String
    Private m_eStatus As enumTestStatus = enumTestStatus.eNotTested
    Private m_sComment As String = ""
    Private m_bAborted As Boolean
    Private m_bTestPassed As Boolean
    Private m_bHasBeenCleanedUp As Boolean
    Private m_bDoCal As Boolean
    Private m_bSimulateData As Boolean

    'Object references
    Private m_oMeas As ODAMeasure
    Private m_oNorm As ODANormal
    Private m_otstAGD As tstAbsoluteGroupDelay

    'Instrument State variables
    Private m_CurrentPort As enumTestPort
    Private fWLActual As Double
    Private fWL As Double

    'General Module variables
    Private fMaxSweepTime As Single
    'Settings variables
    Private m_iNumOfLengthMeasurements As Short
    Private m_iAverageFactor As Short
    Private m_iAverageGroup As Short
    Private m_fIFbandwidth As Double
    Private m_fRFCWpower As Double

    'Calculation constants
    Private m_fMaxModulationFreqLim As Double
    Private m_fMinModulationFreqLim As Double
    Private m_fStartingModulationFrequency As Double
    Private m_iBaseNumber As Short 'Decrimented to extract the LSB while calculating the length
    Private m_iInitialOffsetFreq As Short
    Private m_fPhaseMargin As Double

    Private m_iNumPoints As Short   'Variable.
    Private m_iMaxPeakToPeak As Short   'Defined on the setup menu of the GPIB Tester.
    Private m_fAverageLength As Double
    Private m_iLengthState As Short
    Private m_fSetLength As Double
    Private m_fMaxCalLength As Single
    Private m_bEnhanced As Boolean   'Variable
    Private m_fTuningAccuracy As Double    'Variable, Hz
    Private m_iTuningAttempts As Short    'Variable
    Private m_CWFrequency As Double  'Variable
    Private m_Normalize As Boolean     'Normalization flag

    Private m_sDescription As String 'dummy string used to hold normalize or measured

    Private m_PNA_ModBias As Double 'replacing 8590B eDriveVoltageMmedASU

    'TLS state variables
    Private m_fTLSpower As Double
    Private m_fTLSwavelength As Double
    Private m_TLSPowerSelect As instAg816x.eOutputPath
    Private m_iTLSturnOnAttempts As Short

    Private m_TLSWavelengthOffset As Double

    ' bags for returning data
    Private m_P1_NormalizationCompensation As Double
    Private m_P2_NormalizationCompensation As Double
    Private m_P1_RefractiveIndex As Single
    Private m_P2_RefractiveIndex As Single
    Private m_P1_GroupDelay As Double
    Private m_P2_GroupDelay As Double

    Private m_GroupDelay() As Double

    Private m_P1_LengthOfFiber As Double
    Private m_P2_LengthOfFiber As Double

    Private m_PortsEnabled As tstObject.enumTestPort
    Private m_Repeat As Boolean
    Private m_RunCount As Integer
    Private m_DemoMode As Boolean '0 = RandomData, >0 simulates a test run

    'NOTE: When adding a test, make sure that you add these properties
    Private m_TestName As String
    Private m_TestType As ODACommon.enumTestType 'normalization vs measured DT
    Private m_EstimatedTestTime As Double

    'Instrument handles that are needed
    Private m_oPNA As instAg880x
    Private m_oTLS As instAg816x
    Private m_oWMM As instAg86122x

    Private m_StartTime As Date

#End Region
#Region " Properties "

    Public Overrides ReadOnly Property TestName() As String
        Get
            m_TestName = "Length Measurement"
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
    End Property 'TestType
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
            ' Blank comments are ignored. New text is trimmed and placed above older entries,
            ' so the newest comes first.
            If Trim(Value) <> "" Then _
                m_sComment = Trim(Value) & vbNewLine & m_sComment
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

#End Region 'Properties
#Region " Public Methods "
    Public Overrides Sub Setup(Normalize As Boolean, ByRef CheckStatusMsg As Boolean)

        Dim oSettings As ODASettings = m_oMeas.Settings

        m_iTLSturnOnAttempts = 2
        ' The offset is only refreshed when the multi-wavelength meter is enabled and
        ' detected. Otherwise it keeps the value from the previous Setup, which is 0 on the
        ' first call.
        If oSettings.MWMParams.Enabled And oSettings.MWMParams.Detected Then _
           m_TLSWavelengthOffset = m_oNorm.WavelengthOffset.RawDataValue

        ' get the TLS power and wavelength
        m_fTLSpower = m_oMeas.Settings.TLSParams.TLSHighPower

        'TLS power is in dBm

        m_TLSPowerSelect = instAg816x.eOutputPath.eHigh

        m_Normalize = Normalize

        If m_Normalize Then
            ' Compensation is zero during normalization. The length stored here is the raw
            ' reference-path length, which measured runs later subtract.
            m_P1_NormalizationCompensation = 0.0
            m_P2_NormalizationCompensation = 0.0

            If m_bSimulateData = True Then
                m_oNorm.Results.Port1.FiberLengthResults = 9.02
                m_oNorm.Results.Port2.FiberLengthResults = 9.02
            End If
            m_sDescription = " Normaliztion "
            ' The laser is tuned to the centre of the sweep span plus the wavelength offset,
            ' rounded to 4 decimals. For example, (1520 + 1580) / 2 + 0.05 = 1550.05.
            m_fTLSwavelength = Round(((m_oNorm.MeasSettingsCopy.XAxisParams.XAxisStart + _
                m_oNorm.MeasSettingsCopy.XAxisParams.XAxisStop) / 2 + m_TLSWavelengthOffset), 4)

        Else
            ' Measured runs subtract the fiber lengths stored by the last normalization run.
            m_P1_NormalizationCompensation = m_oNorm.Results.Port1.FiberLengthResults

            m_P2_NormalizationCompensation = m_oNorm.Results.Port2.FiberLengthResults

            If m_bSimulateData = True Then
                m_oMeas.Results.Port1.FiberLengthResults = 4916.0
                m_oMeas.Results.Port2.FiberLengthResults = 4916.0
            End If
            m_sDescription = " Measured "

            'Could use measdata, but it is not static
            m_fTLSwavelength = Round(((oSettings.XAxisParams.XAxisStart + oSettings.XAxisParams.XAxisStop) / 2 + m_TLSWavelengthOffset), 4)

        End If

        ' The IF bandwidth is rounded to a whole number. TimeEstimate reads it as well.
        m_fIFbandwidth = CInt(oSettings.Sensitivity.IFBandwidth)
        m_iAverageFactor = 1
        m_iAverageGroup = 1
        m_iNumPoints = 201
        m_fRFCWpower = oSettings.Sensitivity.RFPower
        m_PNA_ModBias = m_oNorm.ModBiasVoltage.RawDataValue
        m_P1_RefractiveIndex = CSng(oSettings.Length.IndexOfRefraction)
        m_P2_RefractiveIndex = CSng(oSettings.Length.IndexOfRefraction)
        m_bEnhanced = False

        m_CWFrequency = oSettings.Resolution.RFModulationFrequency

        ' The modulation frequency limits are fixed here and are not read from settings.
        m_fMaxModulationFreqLim = 2000000000.0       '(2 * 10 ^ 9)  'Defined at the start of the test. Y
        m_fMinModulationFreqLim = 10000000.0         '(1 * 10 ^ 7)  'Defined at the start of the test. Y
        m_fStartingModulationFrequency = 100000000.0 '(1 * 10 ^ 8)  'Defined at the start of the test. Y
        m_iBaseNumber = 2                    'Defined at the start of the test. Y

        m_iInitialOffsetFreq = 5
        m_fPhaseMargin = 90.0                'Defined at the start of the test.  In degrees. Y

        m_iMaxPeakToPeak = 200

        m_fTuningAccuracy = 0.001        '0.001% = 10ppm, get from the GPIB tester file
        m_iTuningAttempts = 10           'default=10

        ' Any port value other than ePort2, including eAllPorts, starts the measurement on
        ' port 1.
        Select Case Me.Port
            Case enumTestPort.ePort2
                m_CurrentPort = enumTestPort.ePort2
            Case Else
                m_CurrentPort = enumTestPort.ePort1
        End Select

        ' The sub-test must receive its port and sub-test flag before its own Setup runs.
        m_otstAGD.Port = m_CurrentPort
        m_otstAGD.SubTest = True

        m_otstAGD.Setup(Normalize, CheckStatusMsg)

        'check status message for subtest
        If CheckStatusMsg = True Then
            ' CheckStatusMsg is passed by reference, so this reflects the sub-test's result.
            Me.StatusMsg = m_otstAGD.StatusMsg
        End If


    End Sub 'Setup

    ''' <summary>
    ''' Each Initiate counts one more run and chooses between the demo path and the real
    ''' instrument path.
    ''' </summary>
    Public Overrides Sub Initiate()
        m_RunCount = m_RunCount + 1

        ' if we reset the tests before it gets to demo mode - then we do not start the instr classes yet.
        'set the next state.
        If m_DemoMode Then
            NextState = enumMeasLengthState.eDemoMode
        Else
            NextState = enumMeasLengthState.eSetTLSWL
        End If

    End Sub
    Public Overrides Function Run(ByRef NewData_P1 As tstObject.structUpdateData,
                                  ByRef NewData_P2 As tstObject.structUpdateData,
                                  ByRef CheckStatusMsg As Boolean,
                                  Optional ByRef SleepInterval As Integer = 10
                                 ) As Boolean

        Dim NewData As New tstObject.structUpdateData  'ADD for all tests
        Dim LengthOfFiber As Double


        Try
            'Below is an example of an unacceptable value. Note we must set the Valid flag
            NewData_P1.Length.bValid = False
            NewData_P1.bTimeEstimateReady = False

            NewData_P2.Length.bValid = False
            NewData_P2.bTimeEstimateReady = False

            Select Case NextState

                '##########################################################################################
                'The state machine must ALWAYS exit to state 0 and return TRUE to let the application know 
                'that the device is not busy any longer.  This is needed for the multiple run facility.
                Case enumMeasLengthState.eDemoMode

                    ' Demo mode writes fixed lengths and finishes at once, without touching
                    ' any instrument.
                    If m_Normalize Then
                        m_oNorm.Results.Port1.FiberLengthResults = 9.02
                        m_oNorm.Results.Port2.FiberLengthResults = 9.02
                    Else
                        m_oMeas.Results.Port1.FiberLengthResults = 4906.0
                        m_oMeas.Results.Port2.FiberLengthResults = 4906.0
                    End If

                    Run = True
                    Exit Function
                Case enumMeasLengthState.eSetTLSWL
                    ' The lock is keyed by this type's name. If another user holds it, the
                    ' state is left unchanged and the next Run call tries again.
                    If m_oTLS.ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.eAcquire) Then
                        m_StartTime = Now
                        m_EstimatedTestTime = TimeEstimate() 'Add for all tests that represents a state change
                        NewData_P1.bTimeEstimateReady = True

                        'Setup the TLS

                        If m_bEnhanced = True Then
                            ' so now the variables are acurate. - set the value first.

                            fWL = m_fTLSwavelength
                            m_oTLS.SetOutputPath(m_TLSPowerSelect)
                            m_oTLS.SetWavelength(fWL, False)

                            ' Use the old 8156A method to set the power state as the instrument goes into continous state and since their are multiple outputs with a tldte it is not predictible.
                            m_oTLS.SetOutput("ON", m_iTLSturnOnAttempts)

                            Dim NumAttempts As Short = 0

                            fWLActual = m_fTLSwavelength

                            ' This loop stops when the reading is within the tuning accuracy,
                            ' or after m_iTuningAttempts + 1 attempts, which is 11 with the
                            ' default of 10.
                            Do
                                NumAttempts = NumAttempts + 1

                                m_oTLS.SetActualWavelength(fWLActual)

                                m_oWMM.ReadWavelength(fWLActual)

                                ' The meter reading is scaled by 1e9 so it can be compared
                                ' with fWL.
                                fWLActual = 1000000000.0 * fWLActual

                            Loop Until Abs(fWL - fWLActual) <= m_fTuningAccuracy Or NumAttempts > m_iTuningAttempts
                        Else
                            m_oTLS.SetWavelength(m_fTLSwavelength, False)
                        End If
                        ' The lock is released at the end of each state so other tests can use
                        ' the laser between Run calls.
                        m_oTLS.ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.eRelease)
                        NextState = enumMeasLengthState.eSetTLSPower
                    Else
                        'Nothing to do 
                    End If
                Case enumMeasLengthState.eSetTLSPower
                    'Setup the TLS
                    If m_oTLS.ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.eAcquire) Then
                        ' Auto attenuation is enabled before the power level is set, and the
                        ' output is switched on after it.
                        m_oTLS.AttenuationAuto = True
                        m_oTLS.SetPowerLevel(CSng(m_fTLSpower))
                        m_oTLS.SetOutput("ON", m_iTLSturnOnAttempts)
                        m_oTLS.ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.eRelease)
                        NextState = enumMeasLengthState.ePreparePNA
                    Else
                        'Nothing to do 
                    End If
                Case enumMeasLengthState.ePreparePNA

                    m_oPNA.ClearAllWindows()
                    m_oPNA.TriggerType = AgilentPNA835x.NATriggerType.naTriggerTypeGlobal
                    m_oPNA.TriggerSignal = AgilentPNA835x.NATriggerSignal.naTriggerInternal

                    ' first display is window 1
                    ' PNA Ports instead of RF Ports

                    ' CW power is on the channel 1 independent of test set or reflction mode.
                    '

                    If m_CurrentPort = enumTestPort.ePort1 Then
                        ' Port 1 uses A/R and port 2 uses B/R. Both are sourced from PNA port
                        ' 1.
                        m_oPNA.SetAR(instAg880x.enumPNAChannel.eChannel1, instAg880x.enumPNAReference.eR, instAg880x.enumPNASrcPort.ePORT1, instAg880x.enumPNAWindow.eWindow1)
                    Else
                        m_oPNA.SetBR(instAg880x.enumPNAChannel.eChannel1, instAg880x.enumPNAReference.eR, instAg880x.enumPNASrcPort.ePORT1, instAg880x.enumPNAWindow.eWindow1)
                    End If


                    m_oPNA.SetCWTimeMode(instAg880x.enumPNAChannel.eChannel1)

                    ' The velocity factor is 1/n, for example 1 / 1.5 = 0.667. Port 1's index
                    ' is used for both ports, since Setup loads both from the same setting.
                    m_oPNA.SetVeloFactor(1.0F / m_P1_RefractiveIndex)

                    m_oPNA.SetPower(instAg880x.enumPNAChannel.eChannel1, CType(m_CurrentPort, instAg880x.enumPNASrcPort), CSng(m_fRFCWpower))

                    m_oPNA.SetIfbw(instAg880x.enumPNAChannel.eChannel1, CSng(m_fIFbandwidth))

                    m_oPNA.SetNumPoints(instAg880x.enumPNAChannel.eChannel1, m_iNumPoints)

                    m_oPNA.SetIntrpolcal(1, True)

                    m_oPNA.SetMode(1, AgilentPNA835x.NADataFormat.naDataFormat_Phase)     ' was 8590 2

                    m_oPNA.SetAveraging(instAg880x.enumPNAChannel.eChannel1, True)

                    m_oPNA.SetStats(1, True)
                    '
                    ' trigger single sweep before the average loop.
                    '
                    m_oPNA.SetSweepAuto(instAg880x.enumPNAChannel.eChannel1)

                    ' The DAC drives the modulator bias with the voltage saved by
                    ' normalization.
                    m_oPNA.SetDAC(instAg880x.enumDACChannel.eDAC1, m_PNA_ModBias)

                    m_oPNA.Channel_Events(True)


                    NextState = enumMeasLengthState.eInitiateAGD


                Case enumMeasLengthState.eInitiateAGD

                    ' The sub-test is restarted for each port.
                    m_otstAGD.Initiate()

                    NextState = enumMeasLengthState.eCalculateLength

                Case enumMeasLengthState.eCalculateLength
                    ' The sub-test returns False while it is still busy, so this state repeats
                    ' on later Run calls until it finishes.
                    If m_otstAGD.Run(NewData, NewData_P2, CheckStatusMsg) Then
                        Select Case m_CurrentPort
                            Case enumTestPort.ePort2

                                ' Length = delay * c / n - compensation. For example, 1e-6 s *
                                ' 299792500 / 1.5 = 199.86 m; with 9.02 m of normalization
                                ' compensation the result is 190.84 m.
                                LengthOfFiber = (NewData.AbsoluteGroupDelay.dData * SPEEDLIGHT / m_P2_RefractiveIndex) - m_P2_NormalizationCompensation
                                'meters = seconds * SPEEDLIGHT/matrial velocity

                                If m_Normalize Then
                                    m_oNorm.Results.Port2.FiberLengthResults = LengthOfFiber
                                Else
                                    m_oMeas.Results.Port2.FiberLengthResults = LengthOfFiber
                                End If

                                NewData_P2.Length.bValid = True
                                NewData_P2.Length.dData = LengthOfFiber

                            Case Else 'enumTestPort.ePort1

                                LengthOfFiber = (NewData.AbsoluteGroupDelay.dData * SPEEDLIGHT / m_P1_RefractiveIndex) - m_P1_NormalizationCompensation
                                'meters = seconds * SPEEDLIGHT/matrial velocity

                                If m_Normalize Then
                                    m_oNorm.Results.Port1.FiberLengthResults = LengthOfFiber
                                Else
                                    m_oMeas.Results.Port1.FiberLengthResults = LengthOfFiber
                                End If

                                NewData_P1.Length.bValid = True
                                NewData_P1.Length.dData = LengthOfFiber
                        End Select


                        ' When both ports are enabled, port 1 is finished first. The test then
                        ' switches to the B/R measurement and restarts the sub-test for port
                        ' 2. Run only returns True after port 2 is done.
                        If m_PortsEnabled = enumTestPort.eAllPorts And m_CurrentPort = enumTestPort.ePort1 Then
                            '
                            m_CurrentPort = enumTestPort.ePort2
                            ' This must match the B/R setup used for port 2 in the PNA
                            ' preparation state, so the sub-test measures the second path.
                            m_oPNA.ChangeMeasurement(1, instAg880x.enumPNASource.eB, instAg880x.enumPNAReference.eR, instAg880x.enumPNASrcPort.ePORT1)
                            m_otstAGD.Port = m_CurrentPort
                            NextState = enumMeasLengthState.eInitiateAGD

                        Else
                            Run = True
                        End If

                        If CheckStatusMsg Then Me.StatusMsg = m_otstAGD.StatusMsg

                    End If

                Case Else
                    Throw New ODA_Exception(1400,
                                            "MeasureLength Engine entered invalid state " &
                                            "(" & NextState.ToString & ")")
            End Select 'NextState
        Catch ex As ODA_VISAException
            ' Errors 1000 and 1001 are swallowed. Run then returns False and the state is
            ' unchanged, so the calling GUI decides what to do next.
            If ex.Number = 1000 Or ex.Number = 1001 Then
                ' Let the calling gui set the state after a GPIB timeout
            Else
                ' Only the error number and message are carried into the new exception.
                Throw New ODA_VISAException(ex.Number, ex.Message)
            End If
        Catch ex As ODA_Exception
            Throw New ODA_Exception(ex.Number, ex.Message)
        Catch ex As Exception
            ' Any other exception is reported with the generic UN_ERROR number.
            Throw New ODA_Exception(UN_ERROR, ex.Message)
        End Try

    End Function

#End Region 'Public Methods

#Region " Private Methods "
    ''' <summary>
    ''' Returns an estimated test time in seconds, chosen by IF bandwidth band.
    ''' </summary>
    Private Function TimeEstimate() As Double
        Dim TestTime As Double

        'calculate and save number of total test time in seconds

        Dim PortFactor As Double

        ' Running both ports costs 1.8 times a single port rather than double, because setup
        ' is shared.
        If m_PortsEnabled = tstObject.enumTestPort.eAllPorts Then
            PortFactor = 1.8 'an estimated factor relvant to single port run times, takes into account setup time (initialization time is neglible however)
        Else
            PortFactor = 1.0
        End If

        ' For example, an IF bandwidth of 100 with all ports gives 135 * 1.8 = 243 s.
        ' Bandwidths above 40000 match no case and give 0.
        Select Case m_fIFbandwidth

            Case Is <= 30
                TestTime = 405 * PortFactor

            Case Is <= 70
                TestTime = 180 * PortFactor

            Case Is <= 100
                TestTime = 135 * PortFactor

            Case Is <= 200
                TestTime = 75 * PortFactor

            Case Is <= 300
                TestTime = 60 * PortFactor

            Case Is <= 1000
                TestTime = 30 * PortFactor

            Case Is <= 2000
                TestTime = 20 * PortFactor

            Case Is <= 40000
                TestTime = 15 * PortFactor

        End Select
        Return TestTime

    End Function

    ''' <summary>
    ''' Picks a display unit and scale factor from a length in meters. For example, 4916 m is
    ''' shown as km with factor 0.001, giving 4.916.
    ''' </summary>
    Private Function CalculateUnits(ByRef fLength As Double,
                                      ByRef fMultiplicationFactor As Double,
                                      ByRef sUnits As String,
                                      ByRef sFormatUnits As String)

        Select Case fLength
            ' The comparisons are strict, so exactly 1000 m stays in "m", and zero or negative
            ' lengths fall through to "mm".
            Case Is > 1000
                sUnits = "km"
                fMultiplicationFactor = 0.001
                sFormatUnits = "###0.000 000 000"
            Case Is > 1
                sUnits = "m"
                fMultiplicationFactor = 1.0
                sFormatUnits = "###0.000 000"
            Case Is > 0.01
                sUnits = "cm"
                fMultiplicationFactor = 100
                sFormatUnits = "###0.000 "
            Case Else
                sUnits = "mm"
                fMultiplicationFactor = 1000
                sFormatUnits = "###0.000 "
        End Select

    End Function

#End Region 'Private Methods

End Class 'tstMeasureLength
