Imports System.Threading

''' <summary>
''' Background engine for the laser units in ar816x. Engine runs one state per pass and sleeps
''' m_SleepInterval milliseconds between passes. Callers on other threads steer it through
''' NextState, m_Enabled and m_ForceLambdaZero.
''' </summary>
Friend Class instTLSEngine

    Implements IDisposable


    ''' <summary>
    ''' NextState holds one of these values, and New_Common always resets it to smInit.
    ''' </summary>
    Public Enum eState
        smInit = 100
        smInit_QueryAddress = 101
        smInit_Preset = 102
        smInit_VerifyModel = 103
        smInit_DeterminePowerAndWL = 104
        smAutoLZ = 105
        smWaitLZ = 106
        smIdle = 107
        smCheckLZP = 108
        smPause = 109
    End Enum

    'This event is raised when an error has occured.
    'This event should be raised such that error logging can be isolated
    '  from all other code.  I.e., Any class that can raise an error should
    '  implement this event so the application can handle appropriate logging
    '  and user notification of the error.
    Friend Event NewError(ByVal StatusType As System.Diagnostics.EventLogEntryType, ByVal Number As Integer, ByVal Message As String)

    Friend Event NewStatus(ByVal StatusMsg As String)

    Friend Event LambdaZeroProbability(ByVal dTimeRemaining As Double, ByVal eProbability As InstrumentObjects.ODACommon.enumTLSSettlingProbability)
    Friend Event LambdaZeroProgress(ByVal eProgress As InstrumentObjects.ODACommon.enumStatus)
    Friend Event InitializationProgress(ByVal eProgress As InstrumentObjects.ODACommon.enumStatus)

    Public ReadOnly Property LZ_Window() As Double
        Get
            ' The window is empty until a check has read unit 0.
            If m_LZ_Window = "" Then Return Double.NaN
            Return m_LZ_Window
        End Get
    End Property

    Public ReadOnly Property LZ_TimeRemaining() As String
        Get
            Return m_LZ_TimeRemaining
        End Get
    End Property


    ''' <summary>
    ''' Declared without a type, so it returns an Object holding the Boolean.
    ''' </summary>
    Public ReadOnly Property TLSEnabled() ' As Boolean
        Get
            Return m_TLSEnabled
        End Get
    End Property

    Public Property Enabled() As Boolean
        Get
            Return m_Enabled
        End Get
        Set(ByVal Value As Boolean)
            m_Enabled = Value
        End Set
    End Property

    Protected m_InstanceCount As Integer

    Public Property SetThread() As System.Threading.Thread
        Get
            Return m_Thread
        End Get
        Set(ByVal Value As System.Threading.Thread)
            m_Thread = Value
        End Set
    End Property

    Public ReadOnly Property SleepInterval() As Double
        Get
            Return m_SleepInterval
        End Get
    End Property

#Region "Variable Declarations"

    Friend ar816x() As instAg816x  '1 per unit in the frame.

    ''' <summary>
    ''' With a 1000 ms sleep per attempt, 651 failed address queries (about 11 minutes) pass before
    ''' "Unable to find TLS!" stops the engine.
    ''' </summary>
    Private Const MAX_ATTEMPTS As Integer = 650
    Private Const TLS_TIMEOUT As Integer = 16
    Private Const TLS_ENGINE_ERROR As Integer = 1451
    Protected LockingObject As String = "TLS_ENGINE"
    Protected NextState As eState
    Private m_Enabled As Boolean
    Private m_TLSEnabled As Boolean '  TLS on/off for debugging and test purposes
    Private m_Thread As System.Threading.Thread
    Private m_SleepInterval As Double
    Private m_LZ_Window As String
    Private m_LZ_TimeRemaining As String
    Private m_Disposed As Boolean
    Private m_Finalizing As Boolean
    Private m_ForceLambdaZero As Boolean

#End Region

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()

    End Sub

#Region " IDisposable Support "
    Private components As System.ComponentModel.IContainer


    ' Disposal must be implemented as detailed in Microsoft Documentation.
#End Region

#Region " NEW Initialization "

#Region "New constructors"

    Public Sub New(ByVal Container As System.ComponentModel.IContainer)
        ' Resolves to the optional-parameter constructor, so an engine created through a container
        ' has one unit, TLS enabled, at GPIB0::20.
        MyClass.New()

        Container.Add(Me)
    End Sub

    Public Sub New(Optional ByVal EnableTLS As Boolean = True, Optional ByVal Addr1 As String = "GPIB0::20")
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        ReDim ar816x(0)
        ar816x(0) = New instAg816x(EnableTLS, Addr1)

        New_Common(EnableTLS)
    End Sub

    Public Sub New(ByVal EnableTLS As Boolean, ByVal Addr1 As String, ByVal Addr2 As String)

        MyBase.New()
        'This call is required by the Component Designer.
        InitializeComponent()

        ReDim ar816x(1)
        ar816x(0) = New instAg816x(EnableTLS, Addr1)
        ar816x(1) = New instAg816x(EnableTLS, Addr2)

        New_Common(EnableTLS)
    End Sub
#End Region

#Region "New_Common"
    Private Sub New_Common(ByVal EnableTLS As Boolean)

        m_TLSEnabled = EnableTLS
        NextState = eState.smInit
        ' m_InstanceCount is an instance field, so it counts calls on this object: 1 after
        ' construction, plus 1 per DisasterRecovery.
        m_InstanceCount = m_InstanceCount + 1

    End Sub
#End Region

#End Region

#Region " Force Lambda Zero "
    'This function checks to see if a Lambda Zero is in process.
    Public Sub ForceLambdaZero()

        Try
            ' Only the state and the pending flag are checked here. Engine carries out the request
            ' later in smCheckLZP or smIdle, and both clear the flag.
            Select Case NextState
                Case eState.smAutoLZ, eState.smWaitLZ
                    '  Do not allow a second Lambda Zero if one is already in progress.
                    Throw New ODA_Exception(TLS_ENGINE_ERROR, "Unable to force Lamda Zero while one is in progress.")

                Case Else
                    If Me.m_ForceLambdaZero = False Then
                        Me.m_ForceLambdaZero = True
                    Else
                        '  Do not allow a second forced Lambda Zero
                        Throw New ODA_Exception(TLS_ENGINE_ERROR, "Unable to force Lamda Zero while one is in progress.")
                    End If

            End Select

        Catch OdaEx As ODA_Exception
            'Errors that are generated by the Error application are passed to the next error handler
            Throw New ODA_Exception(OdaEx.Number, OdaEx.Message)
        Catch ex As Exception
            Throw New ODA_Exception(TLS_ENGINE_ERROR, ex.ToString)
        End Try

    End Sub
#End Region

#Region " Kill Thread "
    'This function is called when the application is terminating to kill the 
    '  TLS Engine thread
    '
    Public Sub KillThread()


        Try
            ' Set before Abort so that any pass still running does nothing further.
            NextState = eState.smPause  'This is to prevent Instrument collections etc from running in Engine()
            Me.Enabled = False
            If Not IsNothing(m_Thread) Then
                m_Thread.Abort()
                ' Join blocks the caller until the engine thread has ended.
                m_Thread.Join()       'This waits until the Thread object has actually terminated.
                m_Thread = Nothing
            End If
        Catch ex As Exception
            Console.WriteLine("Error aborting TLSEngine Thread!" & vbNewLine & ex.ToString)
        End Try

    End Sub
#End Region

#Region " LASER State "
    'This function toggles the LASER On/Off
    Public Sub LaserState(ByVal bOn As Boolean)

        System.Threading.Monitor.Enter(GetType(instTLSEngine))
        Dim sAction As String
        Try
            If bOn Then
                sAction = "turn on"
            Else
                sAction = "turn off"
            End If

            If m_TLSEnabled Then
                Dim dStartTime As Double, i As Integer
                dStartTime = Now.ToOADate() * 86400

                'Turn on all TLS's
                Dim oTLS As instAg816x

                ' Only unit 0 is switched; a second unit in ar816x keeps its output state.
                oTLS = Me.ar816x(0)
                If oTLS.Detected Then

                    ' Retries the acquire every 5 ms for up to 5 s. When turning off, each failed
                    ' try also calls ThreadProtection with ePreset.
                    Do Until oTLS.ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.eAcquire)
                        Threading.Thread.Sleep(5)

                        If bOn = False Then
                            oTLS.ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.ePreset)
                        End If

                        ' OADate counts days, so multiplying by 86400 gives seconds. A difference
                        ' above 5 means 5 seconds since entry.
                        If (Now.ToOADate() * 86400) - dStartTime > 5 Then
                            Throw New ODA_VISAException(1004, "Unable to " & sAction & " TLS output!")
                        End If

                    Loop

                    Try
                        Try
                            ' A failure to clear status is ignored so that the output change is
                            ' still tried.
                            oTLS.CLS(False)
                        Catch
                        End Try
                        ' The sweep is stopped before the output is changed.
                        oTLS.SetSweepState("0")
                        oTLS.OutputState = bOn
                    Catch ex As Exception
                        ' A failure releases the unit and is reported as 1004.
                        oTLS.ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.eRelease)
                        Throw New ODA_VISAException(1004, "Unable to " & sAction & " TLS output!")

                    End Try
                    oTLS.ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.eRelease)
                End If
                oTLS = Nothing
            End If
        Finally
            System.Threading.Monitor.Exit(GetType(instTLSEngine))
        End Try

    End Sub

#End Region

#Region " TLS Engine State Machine "
    'State Machine Engine to control Lambda Zero, etc.

#Region " Init_Preset "
    Private Function Init_Preset() As Boolean

        Dim i As Integer
        Dim t As Integer

        Try
            If m_TLSEnabled Then
                '  if we are not going to continue if TLS does not return *IDN? for any reason.
                For i = 0 To Me.ar816x.GetUpperBound(0)
                    ' Units that are not detected are skipped. If none is detected, the result
                    ' stays False and Engine repeats smInit_Preset.
                    If ar816x(i).Detected Then
                        Try
                            '0 - idle, 1 - preset needed, 2 - TLS has Fatal Err - cycle power and try again
                            t = 0
                            ar816x(i).Init()
                        Catch odaVisaEx As ODA_VISAException
                            Console.WriteLine("TLS Engine - Init Preset Error" & vbNewLine & odaVisaEx.ToString)

                            ' Errors 1000 and 1001 return without counting, so Engine retries them
                            ' without limit. Any other error counts toward the limit below.
                            If odaVisaEx.Number <> 1000 And odaVisaEx.Number <> 1001 Then
                                'Timeout or Parse Error
                                presetErrorCount += 1
                                t = 1
                                Me.ar816x(i).CLS(True)
                                t = 0
                                Try
                                    ' A failure to set the 6000 timeout is ignored so that the
                                    ' retry still happens.
                                    Me.ar816x(i).timeout = 6000
                                Catch ex As Exception
                                End Try
                                ' presetErrorCount is shared by all units and is reset only by a
                                ' successful Init, so the eighth counted failure in a row is
                                ' rethrown.
                                If presetErrorCount > 7 Then
                                    '  Most likely cause is a TLS ERR requiring a power cycle
                                    Throw New ODA_VISAException(odaVisaEx.Number, odaVisaEx.Message)
                                Else
                                    '  Try to fix it first by clearing errors and retrying a reset
                                End If
                            Else
                                '  An Unidentified command error - VISA/GPIB error
                            End If
                            ' Returns False, so Engine stays in smInit_Preset and retries on the
                            ' next pass, even when an earlier unit was preset.
                            Init_Preset = False
                            Exit Function
                        End Try
                        t = 3
                        ' Under IEEE 488.2, ESE bit 0 enables Operation Complete, so only OPC can
                        ' set the ESB summary bit (&H20) that LZ_WaitComplete polls. This has to
                        ' be in place before any lambda zero is started.
                        Me.ar816x(i).Reg_ESE = 1

                        presetErrorCount = 0
                        Init_Preset = True
                    End If

                Next

            Else

                Init_Preset = True

                presetErrorCount = 0
                t = 3
            End If
        Catch odaVisaEx As ODA_VISAException
            ' Both branches rethrow as TLS_ENGINE_ERROR (1451). Because that is not 1000, 1001 or
            ' 1002, Engine logs it and retries after 1 s.
            If odaVisaEx.Number = 1073807343 Then
                Throw New ODA_VISAException(TLS_ENGINE_ERROR, "Unable to locate TLS!")
            Else
                Throw New ODA_VISAException(TLS_ENGINE_ERROR, CStr(odaVisaEx.Number) & " - " & odaVisaEx.Message)
            End If
        Catch ex As Exception
            Throw New System.Exception("Unhandled - " & ex.Message)
        End Try

    End Function

#End Region

#Region " Init_QueryAddress "
    Private Function Init_QueryAddress() As Boolean

        Dim b As Boolean = True
        Dim i As Integer

        Try
            If m_TLSEnabled Then

                'This is an attempt to improve the accuracy of detecting the addresses of the TLS
                For i = Me.ar816x.GetLowerBound(0) To Me.ar816x.GetUpperBound(0)
                    ' Every unit is queried even after one fails, so all addresses get a detection
                    ' attempt on each pass. The result is True only if all of them succeed.
                    If ar816x(i).DetectInstrument = False Then
                        b = False
                    End If
                Next
                Init_QueryAddress = b

            Else
                Init_QueryAddress = True
            End If
        Catch ex As Exception
            Init_QueryAddress = False
            Throw ex
        End Try
    End Function

#End Region
#Region " Init_Verify Model "
    Private Sub Init_VerifyModel()

        Dim sSupportedMainFrames(2) As String
        Dim bMainFrameOK As Boolean
        Dim dMainFrameFirmware As Double = 3.03
        Dim sSupportedModules(7) As String
        Dim bModuleOK As Boolean
        Dim dModuleFirmware As Double = 3
        Dim Buffer As String

        Dim i As Integer

        sSupportedMainFrames(0) = "HP8164A"
        sSupportedMainFrames(1) = "8164B"
        sSupportedMainFrames(2) = "8164" 'This is to handle the case when we have trouble reading the model #

        'add to the above when the latest models come out.
        sSupportedModules(0) = "HP81640A"
        sSupportedModules(1) = "81640"
        sSupportedModules(2) = "81640B"
        sSupportedModules(3) = "81680A"
        sSupportedModules(4) = "81680B"
        sSupportedModules(5) = "81480A"
        sSupportedModules(6) = "81480B"
        sSupportedModules(7) = "81600"

        Try
            If m_TLSEnabled Then
                For i = 0 To Me.ar816x.GetUpperBound(0)
                    If ar816x(i).Detected Then
                        '  The first module assumes the version of the Mainframe for simplification of controlling the instrument (by design)
                        bMainFrameOK = ar816x(i).VerifyMainFrameIDN(sSupportedMainFrames, dMainFrameFirmware, Buffer)
                        If bMainFrameOK Then
                            ' The module check runs only when the mainframe check passed. Buffer
                            ' is passed to both checks and is used as the error text below.
                            bModuleOK = ar816x(i).VerifyModuleIDN(sSupportedModules, dModuleFirmware, Buffer)
                        End If

                        If (bMainFrameOK And bModuleOK) = False Then
                            ' A unit that fails is marked as not detected, so later states skip
                            ' it. The error is raised as an event, not thrown, so initialization
                            ' goes on.
                            ar816x(i).Detected = False

                            If Buffer = "" Then
                                '  This should never happen, but just in case we better let the user know.
                                Buffer = "Unknown error while performing Model and Firmware verification.  Verify that no other instrument on the GPIB bus is set to address 20.  If there are still problems, try restarting TLS or performing a realignment."
                            End If

                            '  Notify the user in the Alarm client
                            RaiseEvent NewError(EventLogEntryType.Error, 1003, Buffer)
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

#End Region

#Region "Init_DeterminePowerAndWL"
    Public Sub Init_DeterminePowerAndWL()
        Dim d_MaxPower As Double, d_MinPower As Double, dLowWL As Double, dHighWL As Double

        Try
            Dim oTLS As instAg816x
            oTLS = Me.ar816x(0)
            If oTLS.Detected Then
                ' Only unit 0 is handled. The lubrication cycle below needs the wavelength range
                ' read here, so this call must come first.
                oTLS.GetSweepMaxPowerAndWavelengths(40, d_MaxPower, d_MinPower, dLowWL, dHighWL)
                oTLS.Display = False
                ' The output is switched off before the lubrication cycle runs.
                oTLS.OutputState = False 'Turn OFF LASER
                oTLS.DoLubricationCycle(dLowWL, dHighWL)

            End If
            oTLS = Nothing
        Catch OdaVisaErr As ODA_VISAException
            Throw OdaVisaErr


        Catch ex As Exception
            Throw ex
        End Try
    End Sub
#End Region

#Region "Disaster Recovery"
    ''' <summary>
    ''' Rebuilds the unit objects at their old addresses and sends the engine back to smInit. sAddr
    ''' has two slots, which matches the one-unit and two-unit constructors.
    ''' </summary>
    Public Sub DisasterRecovery()
        Dim sAddr(1) As String
        Dim i As Integer

        '  The TLS stopped functioning.  We are going to try to delete the instrument objects and re-initialize.
        RaiseEvent NewStatus("Disaster Recovery Initiated!")

        ' The addresses are saved first because CleanUp sets every entry to Nothing.
        For i = 0 To Me.ar816x.GetUpperBound(0) 'set the addresses of the TLS's
            sAddr(i) = Me.ar816x(i).Address
        Next

        'Clean up all TLS
        CleanUp()

        'Re-create all the TLS objects
        For i = 0 To Me.ar816x.GetUpperBound(0)
            '  This should disconnect the VISA object
            ar816x(i) = New instAg816x(Me.m_TLSEnabled, sAddr(i))
        Next

        'Re-run New_Common to setup the State Machine
        New_Common(Me.m_TLSEnabled)

    End Sub
#End Region

#Region " CleanUp "

    Public Sub CleanUp()

        Dim i As Integer
        Try
            For i = 0 To Me.ar816x.GetUpperBound(0)
                ' After this loop every entry is Nothing. The state methods read
                ' ar816x(i).Detected, so the entries must be recreated, as DisasterRecovery does,
                ' before Engine runs again.
                If IsNothing(Me.ar816x(i)) = False Then
                    Me.ar816x(i).CleanUp()
                    Me.ar816x(i) = Nothing
                End If
            Next
            GC.Collect()
        Catch ex As Exception
            Console.WriteLine("TLS Cleanup - " & ex.ToString)
        End Try

    End Sub

#End Region

#Region " LZ_Initiate "
    Private Function LZ_Initiate() As Boolean
        'Lambda zero's all TLS's in the ar816x array

        Dim i As Integer
        Try
            If m_TLSEnabled Then
                For i = 0 To Me.ar816x.GetUpperBound(0)
                    If ar816x(i).Detected Then
                        ' The protection is held through the whole lambda zero. LZ_WaitComplete
                        ' releases it per unit once that unit reports completion.
                        If ar816x(i).ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.eAcquire) Then
                            ar816x(i).SetSweepState("0") '  turn sweep off before doing Auto LZ
                            ar816x(i).LZ_PerformAuto()
                        Else
                            ' Returns False, so Engine stays in smAutoLZ and retries after 33 ms.
                            Exit Function
                        End If
                    End If
                Next i
            End If
            ' Every detected unit has started its lambda zero. With TLS disabled there is nothing
            ' to zero, so the lambda zero completes as well.
            LZ_Initiate = True

        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region

#Region " LZ_Waitcomplete "
    Private Function LZ_WaitComplete() As Boolean
        'checks once to see if the Lambdazero is complete.
        Dim i As Integer
        Dim iRegister As Integer
        Try
            If m_TLSEnabled Then 'Spin while the TLS is lambda zeroing
                For i = 0 To Me.ar816x.GetUpperBound(0)
                    If ar816x(i).Detected Then
                        '  Use Bit 32, Operation Complete
                        iRegister = ar816x(i).Reg_STB
                        ' This tests STB bit 5 (&H20, the ESB summary), which Reg_ESE = 1 in
                        ' Init_Preset ties to Operation Complete. If one unit is still busy, the
                        ' result is False and the whole array is polled again on the next pass.
                        If (iRegister And &H20) <> &H20 Then
                            LZ_WaitComplete = False
                            Exit Function
                        End If
                        ar816x(i).ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.eRelease)
                    End If
                Next
                LZ_WaitComplete = True
            Else
                LZ_WaitComplete = True
            End If
        Catch ex As Exception
            LZ_WaitComplete = False
            Throw ex
        End Try
    End Function
#End Region

#Region " LZ_CheckWindow "
    Private Function LZ_CheckWindow() As Boolean
        Dim d_LZ_Window As Double
        Dim d_LZ_TimeRemaining As Double
        Dim Buffer As String = "", sLZ As String = ""
        Dim i As Integer
        Dim bProtected As Boolean


        Try
            If m_TLSEnabled Then
                ' Both fields stay empty if unit 0 is not detected or its acquire fails. Engine
                ' then re-enters smCheckLZP every 13 ms.
                m_LZ_Window = ""
                m_LZ_TimeRemaining = ""
                'Loop through all available TLS units to see if we have
                '  a window break that requires a Lambda Zero.  Basically,
                '  we are going to Lambda Zero all if one breaks.
                Dim oTLS As instAg816x
                ' Only unit 0 is read, and its window decides for every unit.
                oTLS = Me.ar816x(0)
                If oTLS.Detected Then

                    If oTLS.ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.eAcquire) = True Then
                        bProtected = True
                        oTLS.LZ_GetInfo(d_LZ_TimeRemaining, d_LZ_Window)
                        ' Converts seconds to minutes. 1830 s gives 30.5, which Math.Round (round
                        ' half to even) turns into "30". The value passed on is whole minutes.
                        d_LZ_TimeRemaining = d_LZ_TimeRemaining / 60 'SCPS reports time remaining in seconds
                        Buffer = Buffer & d_LZ_Window.ToString & vbTab

                        sLZ = Math.Round(d_LZ_TimeRemaining).ToString

                        ' A window under 0.1 requests a lambda zero; otherwise the result stays
                        ' False.
                        If d_LZ_Window < 0.1 Then LZ_CheckWindow = True  'The laser has broken the set window and should be re-zero'd.
                        m_LZ_Window = Buffer.TrimEnd(CChar(vbTab))
                        m_LZ_TimeRemaining = sLZ.TrimEnd(CChar(vbTab))
                        oTLS.ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.eRelease)
                        bProtected = False
                    End If
                End If
                oTLS = Nothing
            Else
                ' With TLS disabled, the window check always reports 0.99 and no lambda zero.
                ' Engine then rates the "120" as OK.
                m_LZ_Window = 0.99
                m_LZ_TimeRemaining = 120 '2 minutes equivalent to 120 seconds
                LZ_CheckWindow = False
            End If


        Catch ex1 As Threading.ThreadAbortException
            ' System.Threading.ThreadAbortException: it is bad to catch this
            'exception, unless its never reraised.
        Catch OdaEx As ODA_VISAException
            'Errors that are generated by the Error application are passed to the next error handler
            Throw New ODA_VISAException(OdaEx.Number, OdaEx.Message)
        Catch appEx As ApplicationException
            'Errors that want to be handled by the application, should be trapped
            'Logging is done here before passing to a higher level error handler
            'EVENTLOG 1 been logged
            Throw New ApplicationException(appEx.Message, appEx.InnerException)
        Catch exp As Exception
            'Unexpected error, probably should not continue running,
            'log this error and exit.                     'EVENTLOG 2  logging this error
            Throw New ApplicationException(exp.Message, exp.InnerException)
        Finally
            ' Only a protection that this check acquired and has not yet released is released.
            If bProtected Then ar816x(0).ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.eRelease)

        End Try
    End Function
#End Region

    ''' <summary>
    ''' These fields persist across Engine passes. timeInfo and LzWaitInSeconds time the wait in
    ''' smIdle.
    ''' </summary>
    Private presetErrorCount As Integer
    Private timeInfo As DateTime
    Private LzWaitInSeconds As Double
    ''' <summary>
    ''' count numbers the failed address queries; smInit resets it to zero.
    ''' </summary>
    Dim count As Integer

''' <summary>
''' Runs on its own thread until m_Enabled is False. Do...Loop Until tests at the end, so one pass
''' always runs, and m_Enabled must be True before the start for the loop to go on.
''' </summary>
Friend Sub Engine()

        Dim i As Integer

        Do

        ' A ThreadAbortException caught below is raised again by the runtime when the handler
        ' ends, so Abort still ends this loop. Any other error leaves NextState unchanged, so the
        ' failing state is retried after the sleep set in its handler.
        Try
            'since the impact will be global, do not allow the Engine to run while performing calibration

        Select Case NextState

                Case eState.smInit
                    'Tell the GUI that we are initializing.  After this function, the result
                    '  of LambdaZeroed will let the GUI know whether or not we completed.

                    RaiseEvent InitializationProgress(InstrumentObjects.ODACommon.enumStatus.eInProgress)
                    m_SleepInterval = 1
                    count = 0
                    NextState = eState.smInit_QueryAddress

                Case eState.smInit_QueryAddress
                    m_SleepInterval = 1000
                    If Init_QueryAddress() = True Then
                        NextState = eState.smInit_Preset
                    Else
                        count = count + 1
                        If count > MAX_ATTEMPTS Then
                            '  throw an error.  could not find the TLS
                            Throw (New ODA_VISAException(1002, "Unable to find TLS!"))
                        End If
                    End If

                Case eState.smInit_Preset
                    ' No sleep is set here, so retries use the 1000 ms left from
                    ' smInit_QueryAddress.
                    If Init_Preset() = True Then
                        NextState = eState.smInit_VerifyModel
                    End If

                Case eState.smInit_VerifyModel
                    Init_VerifyModel()
                    NextState = eState.smInit_DeterminePowerAndWL

                Case eState.smInit_DeterminePowerAndWL
                    Init_DeterminePowerAndWL()
                    'this should display TLS as ready, and we should start Idle monitoring
                    RaiseEvent InitializationProgress(InstrumentObjects.ODACommon.enumStatus.eComplete)
                    NextState = eState.smCheckLZP

                Case eState.smAutoLZ
                    If LZ_Initiate() = True Then   '  Lambdazero Initiated successfully
                        RaiseEvent LambdaZeroProgress(InstrumentObjects.ODACommon.enumStatus.eInProgress)
                        ' Waits 2 s before the first completion poll.
                        m_SleepInterval = 2000                      '  let the instrument run for a few seconds---give it a chance.
                        NextState = eState.smWaitLZ
                    Else
                        m_SleepInterval = 33
                    End If

                Case eState.smWaitLZ

                    If LZ_WaitComplete() = True Then
                        RaiseEvent LambdaZeroProgress(InstrumentObjects.ODACommon.enumStatus.eComplete)

                        m_SleepInterval = 100
                        ' The window is checked again about 1 s after a lambda zero. After a
                        ' normal check the wait is 60 s.
                        LzWaitInSeconds = 1
                        timeInfo = Now
                        NextState = eState.smIdle

                    Else
                        'Check to see if a lambdazero is complete
                        NextState = eState.smWaitLZ
                        m_SleepInterval = 500         '  give the instrument time to complete its lambda zero before checking again.
                    End If

                Case eState.smCheckLZP  '  Check the LambdaZeroProbability
                    'If we need to, perform a lamda zero based on the remaining time.
                    If LZ_CheckWindow() = True Or m_ForceLambdaZero = True Then
                        m_SleepInterval = 1 '  makes the next state start automatically.
                        NextState = eState.smAutoLZ
                        '  reset the ForceLambdaZero flag to false.  It is a one-shot deal.
                        m_ForceLambdaZero = False

                        'set the LZ_TimeRemaining to 0 so the GUI can display a message.
                        '  It is all set asynchronically.  Since we are running the same object in a separate thread,
                        '  if we display a window here and the forced LZ finishes, then our window is stuck and never 
                        '  removed.
                        m_LZ_TimeRemaining = "0"
                        ' Val("0") is 0, which is sent with TooClose so the display can show that
                        ' a lambda zero is under way.
                        RaiseEvent LambdaZeroProbability(Val(m_LZ_TimeRemaining), InstrumentObjects.ODACommon.enumTLSSettlingProbability.TooClose)

                    Else
                        If m_LZ_TimeRemaining <> "" Then
                            Console.WriteLine(Now.ToString & " - Checking LZ...")

                            'If we cannot perform a lambda zero, we should check the time remaining
                            '  till we can and send an event.
                            Dim LzSettleProb As Agilent.RALVITRA.Solnono.InstrumentObjects.ODACommon.enumTLSSettlingProbability
                            Dim NewLzWaitInSeconds As Double
                            ' This is the rounded minute count from LZ_CheckWindow. 5 or less
                            ' gives TooClose, up to 30 gives IffyClose, and above 30 gives OK; for
                            ' example "12" gives IffyClose.
                            NewLzWaitInSeconds = Val(m_LZ_TimeRemaining)
                            If NewLzWaitInSeconds <= 5 Then
                                LzSettleProb = Agilent.RALVITRA.Solnono.InstrumentObjects.ODACommon.enumTLSSettlingProbability.TooClose
                            ElseIf NewLzWaitInSeconds <= 30 Then
                                LzSettleProb = Agilent.RALVITRA.Solnono.InstrumentObjects.ODACommon.enumTLSSettlingProbability.IffyClose
                            Else
                                LzSettleProb = Agilent.RALVITRA.Solnono.InstrumentObjects.ODACommon.enumTLSSettlingProbability.OK
                            End If

                            RaiseEvent LambdaZeroProbability(NewLzWaitInSeconds, LzSettleProb)
                            LzWaitInSeconds = 60
                            timeInfo = Now
                            NextState = eState.smIdle
                            m_SleepInterval = 100  '  give the operating system a bit of time before running the Engine()
                        Else
                            ' The fields are empty when unit 0 could not be read, so retry soon.
                            m_SleepInterval = 13
                        End If
                    End If

                Case eState.smIdle
                    m_SleepInterval = 100

                    ' smIdle polls every 100 ms, so a forced lambda zero starts within about that
                    ' time. The window itself is read only after LzWaitInSeconds.
                    If Now.Subtract(timeInfo).TotalSeconds >= LzWaitInSeconds Then
                        NextState = eState.smCheckLZP
                    Else
                        If m_ForceLambdaZero = True Then
                            m_SleepInterval = 1 '  makes the next state start automatically.
                            NextState = eState.smAutoLZ
                            '  reset the ForceLambdaZero flag to false.  It is a one-shot deal.
                            m_ForceLambdaZero = False
                        Else
                            '  We will come back into idle and wait until the wait interval has elapsed.
                            NextState = eState.smIdle
                        End If

                    End If

                Case eState.smPause
                    '  do nothing.

            End Select

        Catch ex As Threading.ThreadAbortException
            ' System.Threading.ThreadAbortException: it is bad to catch this
            'exception, unless its never reraised.
        Catch OdaEx As ODA_VISAException
            'Errors that are generated by the Error application are passed to the next error handler
            If OdaEx.Number = 1000 Or OdaEx.Number = 1001 Then
                System.Console.WriteLine("Time till next Lamda Zero:  Unknown")
                ' 1000 and 1001 retry the same state after 3 s without raising an error.
                m_SleepInterval = 3000
            ElseIf OdaEx.Number = 1002 Then
                RaiseEvent NewError(System.Diagnostics.EventLogEntryType.Error, OdaEx.Number, OdaEx.Message)
                'EVENTLOG 2 been logged
                'Raise Event to inform client programs that "TLS Engine is deactivated"
                RaiseEvent InitializationProgress(InstrumentObjects.ODACommon.enumStatus.eAborted)
                ' 1002 is the only error that stops the engine. With m_Enabled False, the loop
                ' ends after this pass.
                Me.m_Enabled = False
            Else
                m_SleepInterval = 1000
                RaiseEvent NewError(System.Diagnostics.EventLogEntryType.Error, OdaEx.Number, OdaEx.Message) 'EVENTLOG 2    logging this error
            End If


        Catch ex As ApplicationException
            'Errors that want to be handled by the application, should be trapped
            'Logging is done here before passing to a higher level error handler
            'EVENTLOG 1 been logged

            m_SleepInterval = 1000
            RaiseEvent NewError(System.Diagnostics.EventLogEntryType.Error, TLS_ENGINE_ERROR, ex.ToString) 'EVENTLOG 1 

        Catch exc As Exception
            'Unexpected error, probably should not continue running,
            'log this error and exit.                     'EVENTLOG 2  logging this error

            m_SleepInterval = 1000
            RaiseEvent NewError(System.Diagnostics.EventLogEntryType.Error, TLS_ENGINE_ERROR, exc.ToString)    'EVENTLOG 2

        Finally
            ' No sleep once disabled, so the loop ends at once.
            If Me.m_Enabled Then
                System.Threading.Thread.Sleep(CInt(m_SleepInterval))  'Sleep for SleepInterval
            End If
        End Try
        Loop Until Me.m_Enabled = False  'Let the thread die if someone sets Enabled to False

    End Sub

#End Region

#Region " Dispose CleanUp Code "

    Public Sub Dispose() Implements IDisposable.Dispose

        ' take this object off the finalization queue and prevent finalization from happening
        Try
            If m_Disposed = False Then
                If m_Thread IsNot Nothing Then
                    ' Kill the thread (blocking call)
                    m_Thread.Abort()
                End If
            End If
        Catch 'Do nothing
        Finally
            ar816x = Nothing
            m_Thread = Nothing
            m_Disposed = True
            If Not m_Finalizing Then GC.SuppressFinalize(Me)
        End Try
    End Sub

#End Region

End Class
