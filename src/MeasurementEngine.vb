' Drives a set of instrument drivers from one background thread. A state machine initializes them
' in order (PNA, wavemeter, TLS engine, test set), idles until a trigger, then runs an ordered
' collection of tstObject tests through setup, initiate, run and flag-update states before
' cleaning up. Triggering copies the current ODAMeasure or ODANormal settings into their results
' and builds that collection for the chosen acquisition mode. Public methods and each Engine pass
' lock on the MeasurementEngine type, so NextState and the shared flags change only between
' passes. Driver events can park the machine in eLZ_Wait and later restore the saved state, and
' progress, data and errors leave through events.
Option Strict On
Option Explicit On

Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Math
Imports Agilent.RALVITRA.Solnono.InstrumentObjects
Imports Agilent.RALVITRA.Solnono.InstrumentObjects.ODACommon

''' <summary>
''' Disposal runs CleanUpDrivers in shutdown mode and aborts the engine thread; KillThreads goes
''' through the same Dispose path.
''' </summary>
Public Class MeasurementEngine
    Implements IDisposable

    ''' <summary>
    ''' Per-port update buffers reused across passes of one test: eTest_Initiate clears them,
    ''' oTest.Run fills them on every eTest_Run pass, and SendUpdateEvents raises Clone results of
    ''' them to listeners.
    ''' </summary>
    Public NewMeasData1 As New tstObject.structUpdateData
    Public NewMeasData2 As New tstObject.structUpdateData
#Region "   Public Enums"
    ''' <summary>
    ''' Values start at 200 and follow declaration order, but the engine walks the initialization
    ''' states as eInit, eInit_PNA, eInit_Wavemeter, eInit_TLS, eInit_WaitTLS, eInit_TestSet,
    ''' eInit_Complete, so the numeric order is not the run order.
    ''' </summary>
    Public Enum enumMeasurementState
        eInit = 200
        eInit_PNA
        eInit_TestSet
        eInit_Wavemeter
        eInit_TLS
        eInit_WaitTLS
        eInit_Complete
        eIdle
        eLoadParameters
        eTest_Setup
        eTest_Initiate
        eTest_Run
        eTest_UpdateFlags
        eTest_Cleanup
        eLZ_Wait
    End Enum
    Public Enum enumTriggerType
        eSingle = 20
        eContinuous = 21
    End Enum
    Public Enum enumPortNumber
        ePort1 = 1
        ePort2 = 2
    End Enum
    ''' <summary>
    ''' Each member is a distinct power of two, so values can be combined as bit flags; for example
    ''' eGain Or eCD gives 10, and testing a value And eCD recovers the single flag.
    ''' </summary>
    Public Enum enumNewDataType
        eLength = 1
        eGain = 2
        eGD = 4
        eCD = 8
        ePMD = 16
        ePDL = 32
        ePwrMon = 64
        eDrftMon = 128
    End Enum
#End Region
#Region "   Private Variables"
    ''' <summary>
    ''' The test currently being driven by the state machine; DetermineNextTest assigns it in
    ''' eTest_Setup and the later test states call into it.
    ''' </summary>
    Private oTest As tstObject
    ''' <summary>
    ''' Tests are stored under their type name as key, in the order they will run; CleanUpTests
    ''' removes entries by that key, so each test type appears at most once per collection.
    ''' </summary>
    Private colTest As New Collection
    ''' <summary>
    ''' One-based position of oTest in colTest; 0 means no test. Abort and the abort branch of
    ''' eTest_UpdateFlags set it to colTest.Count so the run is treated as being on its last test.
    ''' </summary>
    Private iTestIndex As Integer

    ''' <summary>
    ''' Both references come from the constructor and are replaced by UpdateReferences; settings are
    ''' read from them and results written back into them.
    ''' </summary>
    Private orefNormalization As ODANormal
    Private orefMeasurement As ODAMeasure

    Friend oMWM As instAg86122x
    Private MeasThread As Thread
    ''' <summary>
    ''' Acquisition mode chosen by the last accepted trigger; it selects which settings are copied
    ''' into results and which tests CreateTestCollection builds.
    ''' </summary>
    Private m_TriggerMode As enumAcquisitionMode
    Private m_TriggerType As enumTriggerType
    ''' <summary>
    ''' Set by Abort or by the engine's error recovery, and cleared only in eTest_Cleanup once
    ''' CleanUpTests succeeds; while True a second Abort call does nothing.
    ''' </summary>
    Private m_Aborted As Boolean
    ''' <summary>
    ''' Number prefix shown in the unhandled-error status message raised by the Engine loop.
    ''' </summary>
    Private Const UN_ERROR As Integer = 1464
    ''' <summary>
    ''' The state the Engine loop executes on its next pass; besides the engine, Abort, Preset and
    ''' the lambda-zero handler write it, while PreLZState holds the value saved when eLZ_Wait was
    ''' entered.
    ''' </summary>
    Protected NextState As enumMeasurementState
    Protected PreLZState As enumMeasurementState

    Protected LockingObject As String = "MEASUREMENT_ENGINE"
    Protected TLSThread As System.Threading.Thread

    Public Event InitializationProgress(ByVal eProgress As enumStatus)
    Public Event NewHeaterCode(ByVal eHeaterCode As enumHeaterCode, ByVal sDebugMessage As String)

#End Region
#Region "	Public Events"
    Public Event NewStatus(ByVal StatusType As EventLogEntryType, ByVal Attention As Boolean, ByVal Summary As String, ByVal Details As String, ByVal EventLog As Boolean)
    Public Event NewDataUpdate(ByVal Port1 As tstObject.structUpdateData, ByVal Port2 As tstObject.structUpdateData, ByVal eLaserMode As enumLaserMode, ByVal eAcquisitionMode As enumAcquisitionMode)
    Public Event NewPowerDriftMonitorData(ByVal Port1 As tstObject.structUpdateData, ByVal Port2 As tstObject.structUpdateData)
    Public Event EstimatedTestTime(ByVal sTestName As String, ByVal tsEstimate As TimeSpan)
    Public Event LambdaZeroProbability(ByVal dTimeRemaining As Double, ByVal eProbability As enumTLSSettlingProbability)
    Public Event LambdaZeroProgress(ByVal eProgress As enumStatus)
    Public Event SweepProgress(ByVal eProgress As enumStatus, ByVal eTriggerMode As enumAcquisitionMode, ByVal eTestType As enumTestType)
    Public Event TriggerProgress(ByVal eProgress As enumStatus, ByVal eTriggerMode As enumAcquisitionMode)
#End Region
#Region "   Private Shared Variables"
    ''' <summary>
    ''' Shared across all instances; the constructor reads it to decide whether this instance
    ''' performs setup.
    ''' </summary>
    Private Shared m_InstanceCount As Integer
#End Region
#Region "   Private Variables"
    Private m_WaveMeterFound As Boolean
    Private m_EnableHardware As Boolean
    ''' <summary>
    ''' While True, every Engine pass forces NextState to eLZ_Wait and EngineState reports
    ''' eLZ_InProgress, whatever NextState holds.
    ''' </summary>
    Private m_LZ_InProgress As Boolean
    ''' <summary>
    ''' Set by Init_TLSEngine and cleared by the TLS engine's InitializationProgress event on
    ''' completion or abort; eInit_WaitTLS polls it.
    ''' </summary>
    Private m_TLS_InitializationInProgress As Boolean
    Private m_InitializationInProgress As Boolean
    ''' <summary>
    ''' Loop condition of Engine. Abort during initialization clears it, which ends the loop and
    ''' makes Trigger refuse with 1603 until Preset sets it again.
    ''' </summary>
    Private m_EnableThread As Boolean
    Private m_LaserMode As enumLaserMode
    Private m_Trigger As Boolean
    Private m_TestAborted As Boolean
    ''' <summary>
    ''' True from Preset until initialization completes or aborts; while set, each pass pulls
    ''' NextState back into the initialization sequence.
    ''' </summary>
    Private m_Preset As Boolean
    ''' <summary>
    ''' Computed by CreateTestCollection from both the measurement and normalization port modes;
    ''' they decide which result sets are enabled and which normalization data is cleared.
    ''' </summary>
    Private m_Port1Enabled As Boolean
    Private m_Port2Enabled As Boolean
    ''' <summary>
    ''' When set, SaveNormalizationSettingsIntoResults resizes Gain and GD on both normalization
    ''' ports regardless of port mode, then clears this flag after a successful save.
    ''' </summary>
    Private m_ClearBothNormPorts As Boolean

    ''' <summary>
    ''' Declared WithEvents so the handlers below can forward heater, driver error, lambda-zero and
    ''' initialization events.
    ''' </summary>
    Friend WithEvents oTS As instAgTestSet
    Friend WithEvents oTLSEngine As instTLSEngine
    Friend WithEvents oPNA As instAg880x
#End Region
#Region "   Public Shared Properties"
    ''' <summary>
    ''' Instance property over the shared counter, so any instance reports the total number
    ''' constructed.
    ''' </summary>
    Public ReadOnly Property InstanceCount() As Integer
        Get
            Return m_InstanceCount
        End Get
    End Property
#End Region
#Region "   Public Properties"
    Public Property EnableThread() As Boolean
        Get
            Return m_EnableThread
        End Get
        Set(ByVal Value As Boolean)
            m_EnableThread = Value
        End Set
    End Property
    Public ReadOnly Property InitializationInProgress() As Boolean
        Get
            Return m_InitializationInProgress
        End Get
    End Property
    Public ReadOnly Property AcquisitionMode() As enumAcquisitionMode
        Get
            Return m_TriggerMode
        End Get
    End Property
    ''' <summary>
    ''' Maps the detailed NextState onto the coarser enumEngineState. Every enumMeasurementState
    ''' member is listed, and the lambda-zero flag overrides the mapping entirely.
    ''' </summary>
    Public ReadOnly Property EngineState() As enumEngineState
        Get
            'Code put in to fix the inability to take certain measurements after an Abort
            If m_LZ_InProgress Then
                Return enumEngineState.eLZ_InProgress
            Else
                ' The getter does not take the engine lock, so during this 500 ms pause after an
                ' aborted trigger the engine thread can advance NextState before it is read.
                If m_Trigger And m_Aborted Then Thread.Sleep(500)
                Select Case NextState
                    Case enumMeasurementState.eIdle
                        Return enumEngineState.eIdle
                    Case enumMeasurementState.eLZ_Wait
                        Return enumEngineState.eLZ_InProgress
                    ' eTest_Cleanup counts as running only while a trigger is active and not
                    ' aborted; an aborted run being cleaned up already reports idle.
                    Case enumMeasurementState.eTest_Cleanup
                        'This waiting state.
                        If m_Trigger And Not m_Aborted Then
                            Return enumEngineState.eRunning
                        Else
                            Return enumEngineState.eIdle
                        End If
                    Case enumMeasurementState.eInit, _
                            enumMeasurementState.eInit_PNA, _
                            enumMeasurementState.eInit_TestSet, _
                            enumMeasurementState.eInit_Wavemeter, _
                            enumMeasurementState.eInit_TLS, _
                            enumMeasurementState.eInit_WaitTLS, _
                            enumMeasurementState.eInit_Complete
                        Return enumEngineState.eInitialization
                    Case enumMeasurementState.eLoadParameters, _
                         enumMeasurementState.eTest_Setup, _
                         enumMeasurementState.eTest_Initiate, _
                         enumMeasurementState.eTest_Run, _
                         enumMeasurementState.eTest_UpdateFlags
                        Return enumEngineState.eRunning
                End Select
            End If
        End Get
    End Property
    ''' <summary>
    ''' The getter returns m_Trigger whatever mode is passed; the setter acts only on True and
    ''' ignores False. On True it checks initialization, copies settings into results for the chosen
    ''' mode, builds the test collection, and sets m_Trigger so the engine's eIdle state starts the
    ''' run on its next pass.
    ''' </summary>
    Public Property Trigger(ByVal eTriggerMode As enumAcquisitionMode) As Boolean
        Get
            Return m_Trigger
        End Get
        Set(ByVal Value As Boolean)
            Try
                ' The setter takes the same lock as each Engine pass, so it waits for a running
                ' pass to finish and the engine never sees a half-built test collection.
                SyncLock GetType(MeasurementEngine)
                    If Value Then
                        If m_InitializationInProgress Then
                            RaiseEvent NewStatus(EventLogEntryType.Warning, True, "1600 - Unable to trigger while initialization is in progress.", "", False)
                            Exit Property
                        End If
                        If Not m_EnableThread Then
                            RaiseEvent NewStatus(EventLogEntryType.Warning, True, "1603 - Unable to trigger after incomplete initialization.", "", False)
                            Exit Property
                        End If
                        ' A trigger is accepted only from eIdle; any other state, including
                        ' initialization steps and eLZ_Wait, gets the 1600 warning and leaves
                        ' m_Trigger unchanged.
                        If NextState = enumMeasurementState.eIdle Then
                            m_TriggerMode = eTriggerMode
                            Select Case m_TriggerMode
                                Case enumAcquisitionMode.eAbsoluteReference
                                    ' If the results cannot be sized, for example more than 10,001
                                    ' stepped points, the setter exits here with m_Trigger still
                                    ' False and the old test collection untouched.
                                    If Not SaveMeasurementSettingsIntoResults(orefMeasurement) Then Exit Property
                                Case enumAcquisitionMode.eRelativeReference
                                    'copy over the measurement settings over that were in effect 
                                    orefNormalization.SaveMeasurementCopy(orefMeasurement.Settings)
                                    If Not SaveNormalizationSettingsIntoResults(orefNormalization) Then Exit Property
                                Case enumAcquisitionMode.eDriftMonitor
                                Case enumAcquisitionMode.eQuickModBias
                                Case enumAcquisitionMode.eMeasureLength
                            End Select
                            ' Built while the lock is held and before m_Trigger is set, so the
                            ' eIdle check only ever sees a trigger together with its new
                            ' collection.
                            Call CreateTestCollection()

                            m_Trigger = Value
                        Else
                            RaiseEvent NewStatus(EventLogEntryType.Warning, True, "1600 - Unable to trigger while a test is in progress.", "", False)
                        End If
                    End If
                End SyncLock
            Catch ex As Exception
                ' Any exception, including one rethrown by CreateTestCollection, leaves the engine
                ' untriggered and is reported with its full text to the event log.
                m_Trigger = False
                RaiseEvent NewStatus(EventLogEntryType.Error, True, "1602 - Unhandled trigger error", ex.ToString, True)
            End Try
        End Set
    End Property
    Public Property ClearBothNormPorts() As Boolean
        Get
            Return m_ClearBothNormPorts
        End Get
        Set(ByVal Value As Boolean)
            m_ClearBothNormPorts = Value
        End Set
    End Property
#End Region
#Region "   Private Event Handlers"
    Private Sub oTS_NewHeaterCode(ByVal eHeaterCode As enumHeaterCode, ByVal sDebugMessage As String) Handles oTS.NewHeaterCode
        RaiseEvent NewHeaterCode(eHeaterCode, sDebugMessage)
    End Sub

    ''' <summary>
    ''' Both branches use the 1450 prefix; only the non-information branch passes the details and
    ''' asks for an event-log entry.
    ''' </summary>
    Private Sub oTS_HeaterError(ByVal StatusType As EventLogEntryType, ByVal sErrorMessage As String, ByVal sDetails As String) Handles oTS.HeaterError
        If StatusType = EventLogEntryType.Information Then
            'Heater positions are enabled again!
            RaiseEvent NewStatus(StatusType, True, "1450 - " & sErrorMessage, "", False)
        Else
            'Heater positions are disabled!
            RaiseEvent NewStatus(StatusType, True, "1450 - " & sErrorMessage, sDetails, True)
        End If
    End Sub

    ''' <summary>
    ''' Driver errors are raised without the attention flag, so they are logged but not marked for
    ''' attention.
    ''' </summary>
    Private Sub oPNA_PNA_Error(ByVal eventID As Integer, ByVal sMsg As String) Handles oPNA.PNA_Error
        RaiseEvent NewStatus(EventLogEntryType.Error, False, eventID.ToString & " - Phase Driver Error", sMsg, True)
    End Sub

    Private Sub oTLSEngine_NewError(ByVal StatusType As System.Diagnostics.EventLogEntryType, ByVal Number As Integer, ByVal Message As String) Handles oTLSEngine.NewError
        RaiseEvent NewStatus(StatusType, True, Number.ToString & " - " & Message, "", True)
    End Sub

    ''' <summary>
    ''' Runs without taking the engine lock. eInProgress saves NextState into PreLZState and parks
    ''' the machine in eLZ_Wait; eComplete restores the saved state. Any other status changes no
    ''' state but still raises the completion message below.
    ''' </summary>
    Private Sub oTLSEngine_LambdaZeroProgress(ByVal eProgress As enumStatus) Handles oTLSEngine.LambdaZeroProgress
        Dim NextLZState As enumMeasurementState
        Try
            Console.WriteLine(Now.ToOADate.ToString & " LZ Progress - " & eProgress.ToString)
            Select Case eProgress
                Case enumStatus.eInProgress
                    PreLZState = NextState
                    NextState = enumMeasurementState.eLZ_Wait
                    m_LZ_InProgress = True
                Case enumStatus.eComplete
                    If Not IsNothing(oTest) Then
                        ' Example: a continuous-trigger eGD_CD test interrupted in eTest_Run gets
                        ' RunCount 0 and resumes at eTest_Initiate instead of continuing the
                        ' interrupted run; every other case returns to the saved state.
                        If oTest.TestType = enumTestType.eGD_CD And PreLZState = enumMeasurementState.eTest_Run And orefMeasurement.Settings.TriggerModeParams.TriggerType = eTriggerType.eContinuous Then
                            oTest.RunCount = 0
                            NextLZState = enumMeasurementState.eTest_Initiate
                        Else
                            NextLZState = PreLZState
                        End If
                    Else
                        NextLZState = PreLZState
                    End If
                    m_LZ_InProgress = False
                    NextState = NextLZState
            End Select
            RaiseEvent LambdaZeroProgress(eProgress)
            ' Only eInProgress gives the "in progress" text; eComplete and any other status, such
            ' as eAborted, report settling as complete.
            If eProgress = enumStatus.eInProgress Then
                RaiseEvent NewStatus(EventLogEntryType.Information, False, "Laser Settling In Progress.  Please wait...", "", False)
            Else
                RaiseEvent NewStatus(EventLogEntryType.Information, False, "Laser Settling Complete.", "", False)
            End If
        Catch ex1 As ThreadAbortException
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Translates TLS initialization status into the flag polled by eInit_WaitTLS; eAborted clears
    ''' it just like eComplete, and eInit_WaitTLS then tells the two apart through
    ''' oTLSEngine.Enabled.
    ''' </summary>
    Private Sub oTLSEngine_InitializationProgress(ByVal eProgress As enumStatus) Handles oTLSEngine.InitializationProgress
        Try
            Select Case eProgress
                Case enumStatus.eInProgress
                    m_TLS_InitializationInProgress = True
                Case enumStatus.eComplete
                    m_TLS_InitializationInProgress = False
                Case enumStatus.eAborted
                    m_TLS_InitializationInProgress = False
            End Select
        Catch ex1 As ThreadAbortException
        End Try
    End Sub

    Private Sub oTLSEngine_LambdaZeroProbability(ByVal dTimeRemaining As Double, ByVal eProbability As enumTLSSettlingProbability) Handles oTLSEngine.LambdaZeroProbability
        Try
            RaiseEvent LambdaZeroProbability(dTimeRemaining, eProbability)
        Catch ex As ThreadAbortException
        End Try
    End Sub

#End Region
    ''' <summary>
    ''' Only the first instance does setup: it stores the references, sets eInit and starts the
    ''' engine thread, then reads the marker files. Later instances only increment the shared count
    ''' and leave their own references and thread unset.
    ''' </summary>
    Public Sub New(ByRef oMeas As ODAMeasure, ByRef oNorm As ODANormal, Optional ByVal EnableHardware As Boolean = True)

        If m_InstanceCount = 0 Then
            m_EnableHardware = EnableHardware
            orefMeasurement = oMeas
            orefNormalization = oNorm


            ' NextState is set before the thread starts so the first Engine pass runs the
            ' initialization sequence.
            NextState = enumMeasurementState.eInit
            m_InitializationInProgress = True
            EnableThread = True
            StartEngineThread()

            ' Hardware variant flags come from marker files in the CONFIG folder beside the
            ' executable; the path is built from the upper-cased startup path.
            Dim strConfigPath As String = Application.StartupPath.ToUpper
            strConfigPath &= "\CONFIG\"
            '--Check to see if we're running AODA specific hardware
            Try
                If IO.File.Exists(strConfigPath & "IAMAODA.AG") Then
                    glbVars.bIAMAODA = True
                Else
                    glbVars.bIAMAODA = False
                End If
            Catch
                ' If the file check throws, bIAMAODA falls back to True, whereas the bIAMAPROTO
                ' check below falls back to False.
                glbVars.bIAMAODA = True
            End Try

            Try
                If IO.File.Exists(strConfigPath & "IAMAPROTO.AG") Then
                    glbVars.bIAMAPROTO = True
                Else
                    glbVars.bIAMAPROTO = False
                End If
            Catch
                glbVars.bIAMAPROTO = False
            End Try

            m_Trigger = False
            m_TriggerType = enumTriggerType.eSingle
            m_TriggerMode = enumAcquisitionMode.eAbsoluteReference

            ' The Init_ routines create a driver only when its field is Nothing, so these fields
            ' decide that initialization creates fresh driver objects.
            oTLSEngine = Nothing
            oPNA = Nothing
            oMWM = Nothing

            GC.Collect()
        End If
        m_InstanceCount += 1
    End Sub

    ''' <summary>
    ''' Creates the PNA driver on first use, with flags from the constructor: bIAMAODA False gives
    ''' RunningDCOM True and Visible True; bIAMAODA True with bIAMAPROTO False gives both False. The
    ''' driver is then initialized, its events switched off while DAC1 is put in DC mode and set to
    ''' the normalization's ModBiasVoltage raw value, and its channel and hardware events switched
    ''' back on.
    ''' </summary>
    Private Sub Init_PNA()
        If IsNothing(oPNA) Then
            oPNA = New instAg880x(m_EnableHardware)
            oPNA.RunningDCOM = Not glbVars.bIAMAODA
            oPNA.Visible = glbVars.bIAMAPROTO Or Not glbVars.bIAMAODA
        End If
        If Not IsNothing(oTS) Then
            ' Each of the 1101 passes sleeps 5 ms whatever the acquire call returns, so with a
            ' test set present this step takes at least about 5.5 s; passes after the 1000th also
            ' request ePreset.
            For X As Integer = 0 To 1100
                If X > 1000 Then
                    oTS.ThreadProtection(Me.GetType.Name, instAgTestSet.eThreadProtection.ePreset)
                End If
                If oTS.ThreadProtection(Me.GetType.Name, instAgTestSet.eThreadProtection.eAcquire) Then
                End If
                Thread.Sleep(5)
            Next
        End If
        oPNA.Init()
        'Set all PNA events to false
        oPNA.AllowAllEvents(False)
        oPNA.SetDACMode(instAg880x.enumDACChannel.eDAC1, AgilentPNA835x.NAOutputVoltageMode.naDC)
        oPNA.SetDAC(instAg880x.enumDACChannel.eDAC1, Me.orefNormalization.ModBiasVoltage.RawDataValue)
        oPNA.Channel_Events(True)
        oPNA.Hardware_Events(True)
    End Sub
    ''' <summary>
    ''' First use creates the test set and gives it the PNA driver's IODriver, so Init_PNA must have
    ''' run; later calls rebind the existing test set after acquiring its thread protection. Returns
    ''' False when the test set is absent, all acquire attempts fail, or any exception occurs, since
    ''' the swallowed exception leaves the default False result.
    ''' </summary>
    Private Function Init_TestSet() As Boolean
        Try
            If IsNothing(oTS) Then
                oTS = New instAgTestSet(m_EnableHardware)
                oTS.IODriver = CType(oPNA.IODriver, AgilentPNA835x.Application)
                oTS.InitODAComm()
                oTS.StopScanner()
                oTS.EnableHeater = True
                Return True
            Else
                If oTS.TestSetPresent = True Then
                    ' Up to 1101 acquire attempts 5 ms apart, about 5.5 s; after the 1000th
                    ' attempt each pass first requests ePreset before acquiring again.
                    For X As Integer = 0 To 1100
                        If X > 1000 Then
                            oTS.ThreadProtection(Me.GetType.Name, instAgTestSet.eThreadProtection.ePreset)
                        End If
                        If oTS.ThreadProtection(Me.GetType.Name, instAgTestSet.eThreadProtection.eAcquire) Then
                            oTS.IODriver = CType(oPNA.IODriver, AgilentPNA835x.Application)
                            oTS.InitODAComm()
                            oTS.StopScanner()
                            Return True
                        End If
                        Thread.Sleep(5)
                    Next
                Else
                    Return False
                End If
            End If
        Catch ex As Exception
        Finally
            ' The protection is released on every exit, including the first-creation path where
            ' nothing was acquired here.
            If Not IsNothing(oTS) Then oTS.ThreadProtection(Me.GetType.Name, instAgTestSet.eThreadProtection.eRelease)
        End Try
    End Function
    ''' <summary>
    ''' Only runs when no wavemeter object exists. It marks the wavemeter undetected first, then
    ''' marks it detected and enabled only if Init succeeds. An ODA_VISAException from Init is
    ''' swallowed, leaving it undetected; other errors are rethrown. The object stays assigned after
    ''' a failed Init, so later calls do not retry until CleanUpDrivers clears it.
    ''' </summary>
    Private Sub Init_WaveMeter()
        Try
            If IsNothing(oMWM) Then
                orefMeasurement.Settings.MWMParams.Detected = False
                orefMeasurement.Settings.MWMParams.Enabled = False
                m_WaveMeterFound = False
                oMWM = New instAg86122x(m_EnableHardware, "GPIB0::10")

                Try
                    oMWM.Init()
                    orefMeasurement.Settings.MWMParams.Detected = True
                    orefMeasurement.Settings.MWMParams.Enabled = True
                    m_WaveMeterFound = True
                Catch eX As ODA_VISAException
                Catch ex As Exception
                    ' Rethrown with the message only; the eInit_Wavemeter state reports it as not
                    ' found or not enabled and continues initialization.
                    Throw New Exception(ex.Message)
                End Try
            End If
        Catch ex1 As ODA_VISAException
            ' VISA errors are rebuilt with their number and message so the eInit_Wavemeter handler
            ' can report both.
            Throw New ODA_VISAException(ex1.Number, ex1.Message)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Creates the TLS engine at its default laser address unless it exists and starts its
    ''' thread. The TLS initialization is marked in progress first, so eInit_WaitTLS waits until
    ''' the engine reports it complete or aborted.
    ''' </summary>
    Private Sub Init_TLSEngine()
        If IsNothing(oTLSEngine) Then oTLSEngine = New instTLSEngine(m_EnableHardware)
        m_TLS_InitializationInProgress = True
        oTLSEngine.Enabled = True
        ' A new thread is created on every call; the engine object receives its handle through
        ' SetThread before the thread starts.
        TLSThread = New Thread(AddressOf oTLSEngine.Engine)
        TLSThread.Name = "TLS Engine"
        TLSThread.IsBackground = True
        oTLSEngine.SetThread = TLSThread
        TLSThread.Start()
    End Sub
    ''' <summary>
    ''' Estimates swept test time from span, IF bandwidth and point count: iMult is 1 for 801 points
    ''' and 2 for 1601, the bandwidth picks a per-unit rate, and the span divided by that rate picks
    ''' a divisor bucket. An unlisted bandwidth or point count leaves the rate 0, so a positive span
    ''' divides to infinity and lands in the last bucket.
    ''' </summary>
    Public Function QuickSetup_SWEPT_TimeEstimate(ByVal dWLSpan As Double, ByVal eIFBW As ODASensitivity.eIFBandwidth, ByVal eNumPoints As ODAResolution.eTracePointsSweptMode) As Double
        Dim dSampleCount, dSampleRate As Double
        Dim iMult As Integer

        Select Case eNumPoints
            Case ODAResolution.eTracePointsSweptMode.eSweptPoints801
                iMult = 1
            Case ODAResolution.eTracePointsSweptMode.eSweptPoints1601
                iMult = 2
        End Select

        Select Case eIFBW
            Case ODASensitivity.eIFBandwidth.e30Hz
                dSampleRate = 23.8 * iMult
            Case ODASensitivity.eIFBandwidth.e70Hz
                dSampleRate = 10.1 * iMult
            Case ODASensitivity.eIFBandwidth.e300Hz
                dSampleRate = 2.38 * iMult
            Case ODASensitivity.eIFBandwidth.e1kHz
                dSampleRate = 0.74 * iMult
            Case ODASensitivity.eIFBandwidth.e2kHz
                dSampleRate = 0.382 * iMult
        End Select

        dSampleCount = dWLSpan / dSampleRate
        ' Each bucket divides the span by its own lower edge. Example: span 10 at e300Hz with 801
        ' points gives rate 2.38 and count 10 / 2.38 = 4.20, which falls in the under-5 bucket and
        ' returns 10 / 2.0 = 5.0. A count below 0.02, including any negative span, throws error
        ' 1601.
        Select Case dSampleCount
            Case Is < 0.02
                Throw New ODA_SettingsConflictException(1601, "Sweep Rate is too low.  Try increasing IF Bandwidth or decreasing Phase Samples.")
            Case Is < 0.1
                Return dWLSpan / 0.02
            Case Is < 0.2
                Return dWLSpan / 0.1
            Case Is < 0.5
                Return dWLSpan / 0.2
            Case Is < 1
                Return dWLSpan / 0.5
            Case Is < 2
                Return dWLSpan / 1.0
            Case Is < 5
                Return dWLSpan / 2.0
            Case Is < 10
                Return dWLSpan / 5.0
            Case Is < 15
                Return dWLSpan / 10.0
            Case Is < 20
                Return dWLSpan / 15.0
            Case Is < 25
                Return dWLSpan / 20.0
            Case Is < 30
                Return dWLSpan / 25.0
            Case Is < 35
                Return dWLSpan / 30.0
            Case Is < 40
                Return dWLSpan / 35.0
            Case Else
                Return dWLSpan / 40.0
        End Select


    End Function

#Region "       Public Methods"
    ''' <summary>
    ''' Runs under the engine lock so it cannot overlap an Engine pass; oTS must already exist,
    ''' which is only the case once eInit_TestSet has run.
    ''' </summary>
    Public Sub FindHeaterSetPoint()
        SyncLock GetType(MeasurementEngine)
            oTS.FindNewHeaterSetPoint()
        End SyncLock
    End Sub
    ''' <summary>
    ''' Only ODA_Exception is caught and reported; other exceptions reach the caller. The resulting
    ''' settling is tracked by the lambda-zero event handler.
    ''' </summary>
    Public Sub ForceLambdaZero()
        Try
            SyncLock GetType(MeasurementEngine)
                oTLSEngine.ForceLambdaZero()
            End SyncLock

        Catch ex As ODA_Exception
            RaiseEvent NewStatus(EventLogEntryType.Error, True, ex.Number.ToString & " - " & ex.Message, "", True)
        End Try
    End Sub
    Private Function CalculateResultArraySize(ByVal dStartWL As Double, ByVal dStopWL As Double, ByVal dStepSize As Double) As Integer
        ' Number of points from start to stop inclusive. Example: 1530 to 1570 in steps of 0.1
        ' divides to about 399.99999999 in floating point; rounding to 6 places gives 400, so the
        ' result is 401. Abs makes reversed ranges work, and a zero step makes the quotient
        ' infinite, so CInt throws OverflowException.
        Return CInt(Floor(Round(Abs(dStopWL - dStartWL) / dStepSize, 6)) + 1)
    End Function
    ''' <summary>
    ''' Sizes a measurement port's result arrays by upper bound. Enabled ports give CD one point
    ''' fewer than the others; disabled ports give all five the same size. An enabled port whose
    ''' range is unchanged and whose Gain array already has the right bound keeps its data, except
    ''' that PMD and PDL are reset when the dispersion mode is not ePMD.
    ''' </summary>
    Private Sub RedimMeasPortArrays(ByVal oPort As ODAMeasPort, ByVal bPortEnabled As Boolean, ByVal bSteppedMode As Boolean, ByVal bRangeChanged As Boolean, ByVal iSize As Integer)
        If bPortEnabled Then
            If bRangeChanged Then
                oPort.Gain.RedimRawData(Double.NaN, iSize - 1)
                oPort.GD.RedimRawData(Double.NaN, iSize - 1)
                oPort.CD.RedimRawData(Double.NaN, iSize - 2)
                oPort.PMD.RedimRawData(Double.NaN, iSize - 1)
                oPort.PDL.RedimRawData(Double.NaN, iSize - 1)
            Else
                If IsNothing(oPort.Gain.RawData) Then
                    oPort.Gain.RedimRawData(Double.NaN, iSize - 1)
                    oPort.GD.RedimRawData(Double.NaN, iSize - 1)
                    oPort.CD.RedimRawData(Double.NaN, iSize - 2)
                    oPort.PMD.RedimRawData(Double.NaN, iSize - 1)
                    oPort.PDL.RedimRawData(Double.NaN, iSize - 1)
                Else
                    ' Only the Gain array's bound is compared; the other arrays are assumed to
                    ' have been sized together with it.
                    If oPort.Gain.RawData.GetUpperBound(0) <> (iSize - 1) Then
                        oPort.Gain.RedimRawData(Double.NaN, iSize - 1)
                        oPort.GD.RedimRawData(Double.NaN, iSize - 1)
                        oPort.CD.RedimRawData(Double.NaN, iSize - 2)
                        oPort.PMD.RedimRawData(Double.NaN, iSize - 1)
                        oPort.PDL.RedimRawData(Double.NaN, iSize - 1)
                    ElseIf orefMeasurement.Settings.DispersionMode <> eDispersionMode.ePMD Then
                        oPort.PMD.RedimRawData(Double.NaN, iSize - 1)
                        oPort.PDL.RedimRawData(Double.NaN, iSize - 1)
                    End If

                End If
            End If
        Else
            oPort.Gain.RedimRawData(Double.NaN, iSize - 1)
            oPort.GD.RedimRawData(Double.NaN, iSize - 1)
            oPort.CD.RedimRawData(Double.NaN, iSize - 1)
            oPort.PMD.RedimRawData(Double.NaN, iSize - 1)
            oPort.PDL.RedimRawData(Double.NaN, iSize - 1)
        End If
    End Sub
    ''' <summary>
    ''' Copies the acquisition settings that the results must carry. bSteppedMode is always True
    ''' here, so the test is simply whether AutoRFModulationFrequency is True, in which case the RF
    ''' frequency is stored as -1.
    ''' </summary>
    Private Sub SaveSettingsIntoBaseResults(ByRef oBaseSettings As ODASettings, ByRef oBaseResults As ODABaseResults)
        Dim bSteppedMode As Boolean = True
        With oBaseSettings
            oBaseResults.TracePointsSweptMode = .Resolution.TracePointsSweptMode
            oBaseResults.SamplesPerWavelengthStep = .Sensitivity.SamplesPerWavelengthStep
            If .Resolution.AutoRFModulationFrequency = bSteppedMode Then
                'Indicates that we should be using AutoRF for this measurement.  No need to add new data points as
                'new AutoRF data points will not need to be computed.
                oBaseResults.RFModulationFrequency = -1
            Else
                'Normal RF data point adding should be used.
                oBaseResults.RFModulationFrequency = .Resolution.RFModulationFrequency
            End If
            oBaseResults.IFBandwidth = .Sensitivity.IFBandwidth
            oBaseResults.TLSHighPower = .TLSParams.TLSHighPower
            oBaseResults.DispersionMode = .DispersionMode
        End With
    End Sub
    ''' <summary>
    ''' Brings the measurement results' axis in line with the settings and sizes the port arrays.
    ''' Stepped modes size from start, stop and increment and fail above 10,001 points; swept mode
    ''' takes the point count from the enum and derives the step. Returns False only on that size
    ''' failure, after raising an error status.
    ''' </summary>
    Private Function SaveMeasurementSettingsIntoResults(ByRef oMeasure As ODAMeasure) As Boolean
        Dim bRangeChanged As Boolean
        Dim bSteppedMode As Boolean = True
        Dim dStepSize As Double
        Dim ePortMode As ePortsEnabled
        Dim iSize As Integer

        SaveMeasurementSettingsIntoResults = False

        If oMeasure.Settings.DispersionMode = eDispersionMode.eSWEPT Then bSteppedMode = False
        If bSteppedMode Then
            ' Axis values are compared exactly; any difference marks the range changed, which
            ' forces every enabled port array to be resized.
            If Not oMeasure.Results.XStart = oMeasure.Settings.XAxisParams.XAxisStart _
                Or Not oMeasure.Results.XStop = oMeasure.Settings.XAxisParams.XAxisStop _
                Or Not oMeasure.Results.XIncrement = oMeasure.Settings.Resolution.IncrementSteppedMode Then
                bRangeChanged = True
                oMeasure.Results.XStart = oMeasure.Settings.XAxisParams.XAxisStart
                oMeasure.Results.XStop = oMeasure.Settings.XAxisParams.XAxisStop
                oMeasure.Results.XIncrement = oMeasure.Settings.Resolution.IncrementSteppedMode
            End If
            iSize = CalculateResultArraySize(oMeasure.Results.XStart, oMeasure.Results.XStop, oMeasure.Results.XIncrement)
            ' Example: 1520 to 1620 in steps of 0.01 gives 10,001 points and passes; a step of
            ' 0.005 gives 20,001 and stops the trigger.
            If iSize > 10001 Then
                RaiseEvent NewStatus(EventLogEntryType.Error, True, "Too many Trace Points!  Trace Points cannot be greater than 10,001", "", True)
                Exit Function
            End If
        Else
            iSize = CInt(oMeasure.Settings.Resolution.TracePointsSweptMode)
            ' The step is the span over point count minus one, rounded to 9 decimals so the
            ' comparison below is stable; for example 1530 to 1570 with a count of 801 gives 40 /
            ' 800 = 0.05.
            dStepSize = Round((oMeasure.Settings.XAxisParams.XAxisStop - oMeasure.Settings.XAxisParams.XAxisStart) / (iSize - 1), 9)
            If Not oMeasure.Results.XStart = oMeasure.Settings.XAxisParams.XAxisStart _
                Or Not oMeasure.Results.XStop = oMeasure.Settings.XAxisParams.XAxisStop _
                Or Not oMeasure.Results.XIncrement = dStepSize Then
                bRangeChanged = True
                oMeasure.Results.XStart = oMeasure.Settings.XAxisParams.XAxisStart
                oMeasure.Results.XStop = oMeasure.Settings.XAxisParams.XAxisStop
                oMeasure.Results.XIncrement = dStepSize
            End If
        End If


        With oMeasure.Results
            ePortMode = oMeasure.Settings.PortMode
            ' The disabled port is resized only when the range changed, and then to full-length
            ' arrays so both ports share the same axis.
            Select Case ePortMode
                Case ODACommon.ePortsEnabled.ePort1
                    RedimMeasPortArrays(.Port1, True, bSteppedMode, bRangeChanged, iSize)
                    If bRangeChanged Then RedimMeasPortArrays(.Port2, False, bSteppedMode, bRangeChanged, iSize)
                Case ODACommon.ePortsEnabled.ePort2
                    If bRangeChanged Then RedimMeasPortArrays(.Port1, False, bSteppedMode, bRangeChanged, iSize)
                    RedimMeasPortArrays(.Port2, True, bSteppedMode, bRangeChanged, iSize)
                Case ODACommon.ePortsEnabled.eBoth
                    RedimMeasPortArrays(.Port1, True, bSteppedMode, bRangeChanged, iSize)
                    RedimMeasPortArrays(.Port2, True, bSteppedMode, bRangeChanged, iSize)
            End Select
        End With
        Call SaveSettingsIntoBaseResults(oMeasure.Settings, oMeasure.Results)
        SaveMeasurementSettingsIntoResults = True
    End Function
    ''' <summary>
    ''' Same role as the measurement version, but driven by MeasSettingsCopy, which Trigger fills
    ''' just before calling this. A custom normalization range uses the normalization's own axis
    ''' values; otherwise the copied measurement axis is used. Returns False only when a custom
    ''' stepped range exceeds 10,001 points.
    ''' </summary>
    Private Function SaveNormalizationSettingsIntoResults(ByRef oNormal As ODANormal) As Boolean
        Dim bRangeChanged As Boolean
        Dim bSteppedMode As Boolean = True
        Dim dStepSize As Double
        Dim ePortMode As ePortsEnabled
        Dim iSize As Integer

        SaveNormalizationSettingsIntoResults = False
        If oNormal.MeasSettingsCopy.DispersionMode = eDispersionMode.eSWEPT Then bSteppedMode = False

        ePortMode = oNormal.MeasSettingsCopy.PortMode
        With oNormal.Results

            ' Written before any size check, so even a failing call updates the results'
            ' dispersion mode.
            .DispersionMode = oNormal.MeasSettingsCopy.DispersionMode
            '**************************************************
            'Determine if new settings need to go into the Normalization Results
            'if we are using Custom Normalization Range
            If oNormal.CustomNormalizationRange Then
                If bSteppedMode Then
                    dStepSize = oNormal.IncrementSteppedMode
                    iSize = CalculateResultArraySize(oNormal.XStart, oNormal.XStop, dStepSize)
                    'Size boundary limit check
                    If iSize > 10001 Then
                        RaiseEvent NewStatus(EventLogEntryType.Error, True, "Too many steps!  Number of steps shouldn't be greater then 10,0000", "", True)
                        Exit Function
                    End If
                Else
                    iSize = CInt(oNormal.TracePointsSweptMode)
                    dStepSize = Round((oNormal.XStop - oNormal.XStart) / (iSize - 1), 9)
                End If

                'Determine if things are different
                If Not .XStart = oNormal.XStart _
                    Or Not .XStop = oNormal.XStop _
                    Or Not .XIncrement = dStepSize Then bRangeChanged = True
                '**************************************************
                'Assign settings to the results
                .XStart = oNormal.XStart
                .XStop = oNormal.XStop
                .XIncrement = dStepSize
            Else
                'Using Auto Normalization Range
                If bSteppedMode Then
                    dStepSize = oNormal.MeasSettingsCopy.Resolution.IncrementSteppedMode
                    iSize = CalculateResultArraySize(oNormal.MeasSettingsCopy.XAxisParams.XAxisStart, _
                                                    oNormal.MeasSettingsCopy.XAxisParams.XAxisStop, _
                                                    dStepSize)
                Else
                    iSize = CInt(oNormal.MeasSettingsCopy.Resolution.TracePointsSweptMode)
                    dStepSize = Round((oNormal.MeasSettingsCopy.XAxisParams.XAxisStop - oNormal.MeasSettingsCopy.XAxisParams.XAxisStart) / (iSize - 1), 9)
                End If

                'Determine if things are different
                If Not .XStart = oNormal.MeasSettingsCopy.XAxisParams.XAxisStart _
                    Or Not .XStop = oNormal.MeasSettingsCopy.XAxisParams.XAxisStop _
                    Or Not .XIncrement = dStepSize Then bRangeChanged = True
                '**************************************************
                'Assign settings to the results
                .XStart = oNormal.MeasSettingsCopy.XAxisParams.XAxisStart
                .XStop = oNormal.MeasSettingsCopy.XAxisParams.XAxisStop
                .XIncrement = dStepSize

            End If

            ' A port's Gain and GD are resized when its port is active, when the range changed, or
            ' when ClearBothNormPorts was requested; otherwise its existing normalization data is
            ' kept.
            If ePortMode = ODACommon.ePortsEnabled.eBoth Or _
            ePortMode = ODACommon.ePortsEnabled.ePort1 Or _
            bRangeChanged Or _
            m_ClearBothNormPorts Then
                .Port1.Gain.RedimRawData(Double.NaN, iSize - 1)
                .Port1.GD.RedimRawData(Double.NaN, iSize - 1)
            End If

            If ePortMode = ODACommon.ePortsEnabled.eBoth Or _
            ePortMode = ODACommon.ePortsEnabled.ePort2 Or _
            bRangeChanged Or _
            m_ClearBothNormPorts Then
                .Port2.Gain.RedimRawData(Double.NaN, iSize - 1)
                .Port2.GD.RedimRawData(Double.NaN, iSize - 1)
            End If

        End With
        SaveSettingsIntoBaseResults(oNormal.MeasSettingsCopy, oNormal.Results)
        ' The request to clear both ports is consumed only by a successful save; an early exit
        ' leaves it set for the next trigger.
        m_ClearBothNormPorts = False
        SaveNormalizationSettingsIntoResults = True
    End Function
    ''' <summary>
    ''' Swaps in new settings objects. Before initialization finishes only the references change;
    ''' afterwards the wavemeter flags, TLS-derived limits and the DAC1 voltage are reapplied to the
    ''' new objects.
    ''' </summary>
    Public Sub UpdateReferences(ByRef oMeas As ODAMeasure, ByRef oNorm As ODANormal)
        orefMeasurement = oMeas
        orefNormalization = oNorm

        If m_InitializationInProgress Then Exit Sub

        If m_WaveMeterFound Then
            orefMeasurement.Settings.MWMParams.Detected = True
            orefMeasurement.Settings.MWMParams.Enabled = True
        Else
            orefMeasurement.Settings.MWMParams.Detected = False
            orefMeasurement.Settings.MWMParams.Enabled = False
        End If

        UpdateInstrumentServerWithTLSSettings()

        If Not IsNothing(oPNA) Then
            oPNA.SetDAC(instAg880x.enumDACChannel.eDAC1, Me.orefNormalization.ModBiasVoltage.RawDataValue)
        End If
    End Sub
    ''' <summary>
    ''' Switches the laser output under the engine lock. Turning it off first aborts any running
    ''' trigger; calling Abort from here does not deadlock because the lock is re-entrant for the
    ''' same thread. Errors are rethrown as ApplicationException, the VISA case without the inner
    ''' exception.
    ''' </summary>
    Public Sub LaserState(ByVal eState As enumOnOff)
        Dim sTurning As String = "turning off"
        Try
            SyncLock GetType(MeasurementEngine)
                Select Case eState
                    Case enumOnOff.eOn
                        sTurning = "turning on"
                        If Not oTLSEngine Is Nothing Then oTLSEngine.LaserState(True)
                    Case Else
                        If m_Trigger Then Abort()
                        If Not oTLSEngine Is Nothing Then oTLSEngine.LaserState(False)
                End Select
            End SyncLock
        Catch eVISA As ODA_VISAException
            Throw New ApplicationException("VISA Error " & sTurning & " TLS output.")
        Catch ex As Exception
            Throw New ApplicationException("Unhandled error while " & sTurning & " TLS output.", ex)
        End Try
    End Sub
    Public Sub KillThreads()
        Me.Dispose()
    End Sub
#End Region

#Region "       Private Methods"
    ''' <summary>
    ''' Tears down drivers, each in its own Try so one failure does not skip the rest. The wavemeter
    ''' and TLS engine are always released; the test set and PNA are handled only on shutdown, and
    ''' the PNA is cleaned up but its field is kept. With bShutDown True no status events are
    ''' raised.
    ''' </summary>
    Private Sub CleanUpDrivers(Optional ByVal bShutDown As Boolean = False)
        Try
            Try
                If Not IsNothing(oMWM) Then
                    oMWM.CleanUp()
                    oMWM = Nothing
                End If
            Catch ex As Exception
                If Not bShutDown Then
                    RaiseEvent NewStatus(EventLogEntryType.Error, True, ex.Message, ex.ToString, True)
                End If
            End Try
            Try
                If Not IsNothing(oTLSEngine) Then
                    ' The TLS engine's thread is stopped before its driver is cleaned up and
                    ' disposed.
                    oTLSEngine.KillThread()
                    TLSThread = Nothing
                    oTLSEngine.CleanUp()
                    oTLSEngine.Dispose()
                    oTLSEngine = Nothing
                Else
                    Console.WriteLine("CleanUpDrivers - TLS engine object already nothing")
                End If
            Catch ex1 As ThreadAbortException
            Catch ex As Exception
                Console.WriteLine(ex.ToString)
            End Try
            If bShutDown Then
                Try
                    If Not IsNothing(oTS) Then
                        oTS.Dispose()
                        oTS = Nothing
                    Else
                        Console.WriteLine("cleanupdrivers - test set object already nothing")
                    End If
                Catch ex1 As ThreadAbortException
                Catch ex As Exception
                    Console.WriteLine(ex.ToString)
                End Try
            End If

            Try
                If bShutDown Then
                    If Not IsNothing(oPNA) Then
                        oPNA.CleanUp()
                    End If
                End If
            Catch ex As Exception
                ' This wrapped exception is caught by the outer handler, which reports it only
                ' when not shutting down.
                Throw New ApplicationException(ex.Message, ex.InnerException)
            End Try
            Console.WriteLine("CleanUpDrivers - Force garbage collection")
            GC.Collect()
            GC.WaitForPendingFinalizers()
            GC.GetTotalMemory(True)

        Catch ex As Exception
            Console.WriteLine(ex.ToString)
            If Not bShutDown Then RaiseEvent NewStatus(EventLogEntryType.Error, True, ex.Message, ex.ToString, True)
        End Try
    End Sub
    ''' <summary>
    ''' Creates the engine thread and starts it; the constructor and Preset both start it here.
    ''' </summary>
    Private Sub StartEngineThread()
        'Create the thread.  Pass a the name of the procedure that is to be 
        'run as a background process to the constructor...
        MeasThread = New Thread(AddressOf Engine)

        With MeasThread
            'Assign an optional Thread name...
            .Name = "Measurement Engine"
            'Give the thread a bit of a break without jacking 
            'up everyone elses priority at the same time...
            .Priority = ThreadPriority.BelowNormal
            'When this is False, it becomes a foreground thread and will prevent the app from 
            'terminating when the application's Main() procedure terminates. This will also 
            'prevent the GUI from closing until the thread is finished!
            .IsBackground = True
        End With

        'Start the thread.
        MeasThread.Start()
    End Sub
    ''' <summary>
    ''' The engine is set to idle and its thread suspended while the drivers are torn down, then
    ''' resumed and sent to eInit. A thread that an abort during initialization ended is started
    ''' again instead. m_Preset then keeps the engine in the initialization sequence until it
    ''' completes. On an error the thread is still resumed.
    ''' </summary>
    Public Sub Preset()
        Try
            SyncLock GetType(MeasurementEngine)
                m_Preset = True
                m_InitializationInProgress = True
                ' Because this method holds the engine lock, the engine thread cannot be inside a
                ' pass when it is suspended; it is either sleeping or waiting for the lock.
                NextState = enumMeasurementState.eIdle
                EnableThread = True
                If MeasThread.IsAlive Then
                    MeasThread.Suspend()
                    CleanUpDrivers()
                    MeasThread.Resume()
                Else
                    CleanUpDrivers()
                    StartEngineThread()
                End If
                NextState = enumMeasurementState.eInit
            End SyncLock
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
            RaiseEvent NewStatus(EventLogEntryType.Error, True, ex.Message, ex.ToString, True)
            MeasThread.Resume()
        End Try
    End Sub
    ''' <summary>
    ''' Behaves differently by phase. During a triggered run it stops continuous repetition and
    ''' jumps to eTest_UpdateFlags. During initialization it stops initialization, disables the test
    ''' set and TLS engine and ends the engine loop. Otherwise it parks in idle and reports an
    ''' aborted trigger. Repeated calls while m_Aborted is True do nothing.
    ''' </summary>
    Public Sub Abort()
        SyncLock GetType(MeasurementEngine)
            If m_Trigger Then
                If Not m_Aborted Then
                    ' Drift-monitor aborts give no cancel message. Before the first test is set
                    ' up there is no test yet, and the message is given.
                    If oTest Is Nothing OrElse oTest.TestType <> enumTestType.eDriftMonitor Then
                        RaiseEvent NewStatus(EventLogEntryType.Information, True, "Attempting to cancel the measurement.  Please be patient...", "", False)
                    End If
                    'Stop constant triggering
                    m_TriggerType = enumTriggerType.eSingle
                    ' If the run is already in eTest_UpdateFlags or eTest_Cleanup its state is
                    ' left alone; m_Aborted still makes eTest_UpdateFlags take its abort branch.
                    If Not NextState = enumMeasurementState.eTest_UpdateFlags And _
                    Not NextState = enumMeasurementState.eTest_Cleanup Then
                        iTestIndex = colTest.Count
                        NextState = enumMeasurementState.eTest_UpdateFlags
                    End If
                    m_Aborted = True
                End If
            ElseIf m_InitializationInProgress Then
                m_InitializationInProgress = False
                m_Preset = False
                NextState = enumMeasurementState.eIdle
                If Not oTS Is Nothing Then
                    oTS.EnableHeater = False
                    oTS.EnableThread = False
                End If
                If Not oTLSEngine Is Nothing Then
                    oTLSEngine.Enabled = False
                End If
                ' Clearing this ends the Engine loop after its current pass, so Trigger refuses
                ' further runs until Preset restarts the thread.
                m_EnableThread = False
                RaiseEvent InitializationProgress(enumStatus.eAborted)
            Else
                If Not m_Aborted Then
                    NextState = enumMeasurementState.eIdle
                    RaiseEvent TriggerProgress(enumStatus.eAborted, m_TriggerMode)
                End If
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Disposes every test, then clears the status of the first laser in the TLS engine's ar816x.
    ''' Returns True on success. The static counter allows up to 19 consecutive VISA read or
    ''' read-timeout failures, and up to 19 other non-VISA failures, to return False so
    ''' eTest_Cleanup retries; the 20th rethrows, and any other VISA error rethrows at once.
    ''' </summary>
    Private Function CleanUpTests() As Boolean
        Static icleanupcount As Integer
        Dim oTestItem As tstObject
        Try
            If colTest.Count > 0 Then
                For i As Integer = 1 To colTest.Count
                    ' Always takes the first item because each removal shifts the collection down;
                    ' the loop bound is fixed at the starting count, so every test is visited
                    ' once.
                    oTestItem = CType(colTest.Item(1), tstObject)
                    oTestItem.Abort = m_Aborted
                    oTestItem.Dispose()
                    colTest.Remove(oTestItem.GetType.Name)
                    oTestItem = Nothing
                Next i
                GC.Collect()
                GC.WaitForPendingFinalizers()
                GC.GetTotalMemory(True)
            End If

            If Not IsNothing(oTLSEngine.ar816x(0)) Then
                ' Up to 51 attempts 20 ms apart, about one second, to acquire the laser's
                ' protection; the protection is released after the clear and also when an attempt
                ' throws.
                For X As Integer = 0 To 50
                    Try
                        If oTLSEngine.ar816x(0).ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.eAcquire) Then
                            oTLSEngine.ar816x(0).CLS(False)
                            oTLSEngine.ar816x(0).ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.eRelease)
                            Exit For
                        End If
                    Catch ex As Exception
                        oTLSEngine.ar816x(0).ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.eRelease)
                    End Try
                    Thread.Sleep(20)
                Next
            End If

            icleanupcount = 0
            Return True
        Catch eVisa As ODA_VISAException
            icleanupcount += 1
            Console.WriteLine(eVisa.ToString)
            If icleanupcount < 20 And (eVisa.Number = ePNAError.eIOReadError Or eVisa.Number = ePNAError.eReadTimeoutError) Then
                Console.WriteLine("CleanUp" & icleanupcount.ToString)
            Else
                icleanupcount = 0
                Throw eVisa
            End If
        Catch ex As Exception
            icleanupcount += 1
            Console.WriteLine(ex.ToString)
            If icleanupcount >= 20 Then
                icleanupcount = 0
                Throw ex
            End If
        End Try
    End Function
    ''' <summary>
    ''' Rebuilds colTest for m_TriggerMode; insertion order is run order. Drift-monitor,
    ''' quick-mod-bias and measure-length modes add a single test and return early. The reference
    ''' modes add preparatory tests (quick mod bias, wavelength correction, PDA, length) and then
    ''' always end with a stepped or swept GD/CD test. Result Enabled flags are reset first and
    ''' re-enabled only for the sets this run will fill.
    ''' </summary>
    Private Sub CreateTestCollection()
        Dim bAutoRFEnabled As Boolean = True

        Try

            'Destroy the old collection
            If colTest.Count > 0 Then
                For Each TestObject As tstObject In colTest
                    colTest.Remove(1)
                Next
            End If

            ' Only non-relative modes with continuous settings repeat; relative reference is
            ' always single-shot.
            If Not m_TriggerMode = enumAcquisitionMode.eRelativeReference And orefMeasurement.Settings.TriggerModeParams.TriggerType = eTriggerType.eContinuous Then
                m_TriggerType = enumTriggerType.eContinuous
            Else
                m_TriggerType = enumTriggerType.eSingle
            End If

            iTestIndex = 0

            'Clear Test Results 
            With orefMeasurement
                With .Results
                    With .Port1
                        With .Gain
                            .Enabled = False
                        End With
                        With .GD
                            .Enabled = False
                        End With
                        With .CD
                            .Enabled = False
                        End With
                        With .PMD
                            .Enabled = False
                        End With
                        With .PDL
                            .Enabled = False
                        End With
                    End With

                    With .Port2
                        With .Gain
                            .Enabled = False
                        End With
                        With .GD
                            .Enabled = False
                        End With
                        With .CD
                            .Enabled = False
                        End With
                        With .PMD
                            .Enabled = False
                        End With
                        With .PDL
                            .Enabled = False
                        End With
                    End With
                End With
            End With

            orefNormalization.Results.Port1.Gain.Enabled = False
            orefNormalization.Results.Port1.GD.Enabled = False
            orefNormalization.Results.Port2.Gain.Enabled = False
            orefNormalization.Results.Port2.GD.Enabled = False

            'Enable test data collection
            If orefNormalization.MeasSettingsCopy.PortMode = ODACommon.ePortsEnabled.eBoth Or _
                orefNormalization.MeasSettingsCopy.PortMode = ODACommon.ePortsEnabled.ePort1 Or _
                    orefMeasurement.Settings.PortMode = ODACommon.ePortsEnabled.eBoth Or _
                        orefMeasurement.Settings.PortMode = ODACommon.ePortsEnabled.ePort1 Then

                m_Port1Enabled = True
            Else
                m_Port1Enabled = False
            End If

            If orefNormalization.MeasSettingsCopy.PortMode = ODACommon.ePortsEnabled.eBoth Or _
                orefNormalization.MeasSettingsCopy.PortMode = ODACommon.ePortsEnabled.ePort2 Or _
                    orefMeasurement.Settings.PortMode = ODACommon.ePortsEnabled.eBoth Or _
                        orefMeasurement.Settings.PortMode = ODACommon.ePortsEnabled.ePort2 Then

                m_Port2Enabled = True
            Else
                m_Port2Enabled = False
            End If

            Select Case m_TriggerMode
                Case enumAcquisitionMode.eDriftMonitor
                    Dim oDriftMonitor As New tstDriftMonitor(orefMeasurement, orefNormalization, oPNA, oTLSEngine.ar816x(0), False)
                    With oDriftMonitor
                        .Port = CType(orefMeasurement.Settings.PortMode, tstObject.enumTestPort)
                        .Repeat = True
                        .TestType = enumTestType.eDriftMonitor
                        colTest.Add(oDriftMonitor, "tstDriftMonitor", Nothing, Nothing)
                    End With
                    ' The early exit skips the GD/CD test and leaves m_LaserMode as it was from
                    ' the previous trigger.
                    Exit Sub
                Case enumAcquisitionMode.eQuickModBias
                    Dim oQuickMod As New tstQuickModBias(orefMeasurement, orefNormalization, oPNA, oTLSEngine.ar816x(0), False)
                    With oQuickMod
                        .Port = CType(orefMeasurement.Settings.PortMode, tstObject.enumTestPort)
                        .Repeat = False
                        .TestType = enumTestType.eQuickModBias
                        colTest.Add(oQuickMod, "tstQuickModBias", Nothing, Nothing)
                    End With
                    orefNormalization.ModBiasVoltage.Enabled = True
                    Exit Sub
                Case enumAcquisitionMode.eMeasureLength
                    Dim oMeasureLength As New tstMeasureLength(orefMeasurement, orefNormalization, oPNA, oTLSEngine.ar816x(0), False)
                    With oMeasureLength
                        .Port = CType(orefMeasurement.Settings.PortMode, tstObject.enumTestPort)
                        .Repeat = False
                        .TestType = enumTestType.eMeasureLength
                        colTest.Add(oMeasureLength, "tstMeasureLength", Nothing, Nothing)
                    End With
                    Exit Sub
                Case enumAcquisitionMode.eRelativeReference
                    'Create a switch for each new desired test
                    'Only enabled ports should be capable of having thier data cleared

                    If m_Port1Enabled Then orefNormalization.Results.Port1.Time = Nothing
                    If m_Port2Enabled Then orefNormalization.Results.Port2.Time = Nothing


                    ' With PDA enabled the order is quick mod bias (if ModBiasVoltage is enabled),
                    ' wavelength correction (if a wavemeter was found), then PDA; without PDA only
                    ' the wavelength correction can be added here.
                    If orefNormalization.PDAEnabled Then

                        If orefNormalization.ModBiasVoltage.Enabled Then
                            Dim oQuickMod As New tstQuickModBias(orefMeasurement, orefNormalization, oPNA, oTLSEngine.ar816x(0), False)
                            With oQuickMod
                                .Port = CType(orefMeasurement.Settings.PortMode, tstObject.enumTestPort)
                                .Repeat = False
                                .TestType = enumTestType.eQuickModBias
                                colTest.Add(oQuickMod, "tstQuickModBias", Nothing, Nothing)
                            End With
                        End If

                        If m_WaveMeterFound Then
                            Dim otstWavelengthCorrection As New tstWavelengthCorrection(orefMeasurement, orefNormalization, oTLSEngine.ar816x(0), oMWM, False)
                            otstWavelengthCorrection.TestType = enumTestType.eWavelengthCorrection
                            colTest.Add(otstWavelengthCorrection, "tstWavelengthCorrection", Nothing, Nothing)

                            orefNormalization.WavelengthOffset.Enabled = True
                        End If

                        Dim oPDA As New tstPDA(orefMeasurement, orefNormalization, oPNA, oTLSEngine.ar816x(0), False)
                        With oPDA
                            .Port = CType(orefMeasurement.Settings.PortMode, tstObject.enumTestPort)
                            .Repeat = False
                            .TestType = enumTestType.ePDACalibration
                            colTest.Add(oPDA, "tstPDA", Nothing, Nothing)
                        End With
                    Else
                        If m_WaveMeterFound Then
                            Dim otstWavelengthCorrection As New tstWavelengthCorrection(orefMeasurement, orefNormalization, oTLSEngine.ar816x(0), oMWM, False)
                            otstWavelengthCorrection.TestType = enumTestType.eWavelengthCorrection
                            colTest.Add(otstWavelengthCorrection, "tstWavelengthCorrection", Nothing, Nothing)
                            orefNormalization.WavelengthOffset.Enabled = True
                        End If
                    End If

                    If orefNormalization.MeasSettingsCopy.Length.LengthMode = ODALength.eLengthMode.eAutomatic Then
                        Dim oMeasureLength As New tstMeasureLength(orefMeasurement, orefNormalization, oPNA, oTLSEngine.ar816x(0), False)
                        With oMeasureLength
                            .Port = CType(orefMeasurement.Settings.PortMode, tstObject.enumTestPort)
                            .Repeat = False
                            .TestType = enumTestType.eMeasureLength
                            colTest.Add(oMeasureLength, "tstMeasureLength", Nothing, Nothing)
                        End With
                    End If

                    If m_Port1Enabled Then
                        orefNormalization.Results.Port1.Gain.Enabled = True
                        orefNormalization.Results.Port1.GD.Enabled = True
                    End If
                    If m_Port2Enabled Then
                        orefNormalization.Results.Port2.Gain.Enabled = True
                        orefNormalization.Results.Port2.GD.Enabled = True
                    End If
                Case Else
                    ' bAutoRFEnabled is always True here, so a length test runs first only when
                    ' length mode is automatic and LengthBeforeEveryGDMeas is True.
                    If orefMeasurement.Settings.Length.LengthMode = ODALength.eLengthMode.eAutomatic And orefMeasurement.Settings.Length.LengthBeforeEveryGDMeas = bAutoRFEnabled Then
                        Dim oMeasureLength As New tstMeasureLength(orefMeasurement, orefNormalization, oPNA, oTLSEngine.ar816x(0), False)
                        With oMeasureLength
                            .Port = CType(orefMeasurement.Settings.PortMode, tstObject.enumTestPort)
                            .Repeat = False
                            .TestType = enumTestType.eMeasureLength
                            colTest.Add(oMeasureLength, "tstMeasureLength", Nothing, Nothing)
                        End With
                    End If

                    '**************************************************

                    If m_Port1Enabled Then
                        orefMeasurement.Results.Port1.Gain.Enabled = True
                        orefMeasurement.Results.Port1.GD.Enabled = True
                        orefMeasurement.Results.Port1.CD.Enabled = True
                        If orefMeasurement.Settings.DispersionMode = eDispersionMode.ePMD Then
                            orefMeasurement.Results.Port1.PMD.Enabled = True
                            orefMeasurement.Results.Port1.PDL.Enabled = True
                        End If
                    End If

                    If m_Port2Enabled Then
                        orefMeasurement.Results.Port2.Gain.Enabled = True
                        orefMeasurement.Results.Port2.GD.Enabled = True
                        orefMeasurement.Results.Port2.CD.Enabled = True
                        If orefMeasurement.Settings.DispersionMode = eDispersionMode.ePMD Then
                            orefMeasurement.Results.Port2.PMD.Enabled = True
                            orefMeasurement.Results.Port2.PDL.Enabled = True
                        End If
                    End If

            End Select
            ' Every non-swept mode, ePMD included, uses the stepped test, whose type is eCD_PMD in
            ' ePMD mode and eGD otherwise; m_LaserMode is set to match and is reported with each
            ' data update.
            If orefMeasurement.Settings.DispersionMode <> eDispersionMode.eSWEPT Then
                'Included to resolve a swept GD disable issue
                m_LaserMode = enumLaserMode.eSTEPPED

                Dim otstGD_CD_Stepped As New tstGD_CD_Stepped(orefMeasurement, orefNormalization, oPNA, oTLSEngine.ar816x(0), oTS, oMWM, False)
                With otstGD_CD_Stepped
                    .Port = CType(orefMeasurement.Settings.PortMode, tstObject.enumTestPort)
                    .Repeat = False
                    If orefMeasurement.Settings.DispersionMode = eDispersionMode.ePMD Then
                        .TestType = enumTestType.eCD_PMD
                    Else
                        .TestType = enumTestType.eGD
                    End If

                    'Add the object to the collection of objects
                    colTest.Add(otstGD_CD_Stepped, "tstGD_CD_Stepped", Nothing, Nothing)
                End With
            Else
                m_LaserMode = enumLaserMode.eSWEPT

                Dim oEnh As New tstGD_CD_SWEPT(orefMeasurement, orefNormalization, oPNA, oTLSEngine.ar816x(0), False)

                With oEnh
                    .Port = CType(orefMeasurement.Settings.PortMode, tstObject.enumTestPort)
                    .Repeat = False
                    .TestType = enumTestType.eGD_CD
                    colTest.Add(oEnh, "tstGD_CD_SWEPT", Nothing, Nothing)
                End With
            End If

        Catch ex As Exception
            ' Rethrown with the message only; the Trigger setter catches it, clears m_Trigger and
            ' reports error 1602.
            Throw New Exception(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Advances iTestIndex and returns that test, wrapping from the last position back to 1.
    ''' Example: with 3 tests, index 3 gives 1 next. An empty collection returns Nothing with index
    ''' 0, which eTest_Setup checks before using the test.
    ''' </summary>
    Private Function DetermineNextTest() As tstObject
        If colTest.Count >= 1 Then
            'If another test exists then
            'increment the index
            If iTestIndex < colTest.Count Then
                iTestIndex = iTestIndex + 1
            Else
                'otherwise, start the collection over
                iTestIndex = 1
            End If
            'Retrieve the next test.  Remember that collections offset whereas event sinks don't!
            DetermineNextTest = CType(colTest.Item(iTestIndex), tstObject)
        Else
            'If no test exists, reset the index
            iTestIndex = 0
        End If
    End Function
    ''' <summary>
    ''' Called when a relative-reference run is aborted, so enabled ports do not keep partial
    ''' normalization data.
    ''' </summary>
    Private Sub ClearNormalizationTestData()
        With orefNormalization.Results
            'Cleared Normalization Data
            If m_Port1Enabled Then .Port1.ClearResults(False)
            If m_Port2Enabled Then .Port2.ClearResults(False)
        End With
    End Sub
    ''' <summary>
    ''' Raises low Gain/Loss warnings per port, then at most one data event in priority order: new
    ''' measurement data, then power or drift monitor data, then a time estimate for the current
    ''' test. Exceptions are logged and rethrown into the Engine loop's error handling.
    ''' </summary>
    Private Sub SendUpdateEvents(ByVal NewData1 As tstObject.structUpdateData, ByVal NewData2 As tstObject.structUpdateData)
        Dim strConnectCheck As String = "Make sure all connections are clean and secure.  Also verify that the BNC trigger line is properly connected from the TLS to the Testset" & vbNewLine & vbNewLine & _
            "Use the configuration panel to enable or disable future low Gain/Loss messages."

        Dim strGainStage As String = "Gain Stage switching may cause errors in Group Delay and Chromatic Dispersion." & vbNewLine & vbNewLine & _
"Adjusting TLS Power Level may enable use of a single Gain Stage.  Further information relating to Gain Stage issues can be found in the Trouble Shooting guide."
        Try
            NewData1.bGainStageSwitch = False
            NewData2.bGainStageSwitch = False
            If NewData1.bGainStageSwitch Then
                'Always False since the stage switching is now done in the DLL
            ElseIf NewData1.bLowPowerWarning Then
                RaiseEvent NewStatus(EventLogEntryType.Warning, False, "Low Gain/Loss on Port 1.  See Status Log...", "Low Gain/Loss detected on Port 1.  " & strConnectCheck, False)
            End If

            If NewData2.bGainStageSwitch Then
                'Always False since the stage switching is now done in the DLL
            ElseIf NewData2.bLowPowerWarning Then
                RaiseEvent NewStatus(EventLogEntryType.Warning, False, "Low Gain/Loss on Port 2.  See Status Log...", "Low Gain/Loss detected on Port 2.  " & strConnectCheck, False)
            End If

            If NewData1.CheckForNewData() Or NewData2.CheckForNewData() Then
                RaiseEvent NewDataUpdate(CType(NewData1.Clone, tstObject.structUpdateData), CType(NewData2.Clone, tstObject.structUpdateData), m_LaserMode, Me.m_TriggerMode)
            ElseIf NewData1.CheckForPowerAndDriftMonitorData() Or NewData2.CheckForPowerAndDriftMonitorData() Then
                RaiseEvent NewPowerDriftMonitorData(CType(NewData1.Clone, tstObject.structUpdateData), CType(NewData2.Clone, tstObject.structUpdateData))
            ElseIf NewData1.bTimeEstimateReady Or NewData2.bTimeEstimateReady Then
                RaiseEvent EstimatedTestTime(oTest.TestName.ToString, oTest.EstimatedTestTime)
            End If
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Does nothing until the TLS engine exists. Wavelength limits come from the first laser in
    ''' ar816x and the power limits are fixed at -60 to 5. An out-of-range stop is moved to the
    ''' maximum and an out-of-range start to the minimum. The normalization is then reset to an
    ''' automatic range spanning the full laser range, with the default increment and 1601 swept
    ''' points.
    ''' </summary>
    Private Sub UpdateInstrumentServerWithTLSSettings()
        Try
            If IsNothing(oTLSEngine) Then
                Exit Sub
            End If

            orefMeasurement.Settings.XAxisParams.ValidXAxisStartStop.LimitMax = oTLSEngine.ar816x(0).Max_Wavelength
            orefMeasurement.Settings.XAxisParams.ValidXAxisStartStop.LimitMin = oTLSEngine.ar816x(0).Min_Wavelength

            orefMeasurement.Settings.TLSParams.ValidTLSHighPower.LimitMin = -60
            orefMeasurement.Settings.TLSParams.ValidTLSHighPower.LimitMax = 5
            orefMeasurement.Settings.TLSParams.ValidTLSHighPower.StepRPG = 10
            orefMeasurement.Settings.TLSParams.ValidTLSHighPower.StepButton = 0.1

            '--Attempt to reset the stop wavelength if it's now out of range.  Because it is tied to center
            '  wavelength, oftentimes this can be out of range after switching TLS's.  I've added a Try/Catch
            'in the Set block of ODAStart_WL, so it will just blank out the value and move along.
            Try
                If orefMeasurement.Settings.XAxisParams.XAxisStop > oTLSEngine.ar816x(0).Max_Wavelength Or orefMeasurement.Settings.XAxisParams.XAxisStop < oTLSEngine.ar816x(0).Min_Wavelength Then
                    ' Example: with a laser range of 1520 to 1630 and a stop of 1640, the stop
                    ' becomes 1630; a validation error from the dependent settings is only logged.
                    orefMeasurement.Settings.XAxisParams.XAxisStop = oTLSEngine.ar816x(0).Max_Wavelength
                End If
            Catch ex As ODAValidationException
                Console.WriteLine("Changing Stop Wavelength affected other parameters")
            End Try

            Try
                If orefMeasurement.Settings.XAxisParams.XAxisStart > oTLSEngine.ar816x(0).Max_Wavelength Or orefMeasurement.Settings.XAxisParams.XAxisStart < oTLSEngine.ar816x(0).Min_Wavelength Then
                    orefMeasurement.Settings.XAxisParams.XAxisStart = oTLSEngine.ar816x(0).Min_Wavelength
                End If
            Catch ex As ODAValidationException
                Console.WriteLine("Changing Start Wavelength affected other parameters")
            End Try

            If Not IsNothing(Me.orefNormalization.MeasSettingsCopy.XAxisParams.XAxisStop) Then
                Me.orefNormalization.MeasSettingsCopy.XAxisParams.ValidXAxisStartStop.LimitMax = oTLSEngine.ar816x(0).Max_Wavelength
                Me.orefNormalization.MeasSettingsCopy.XAxisParams.ValidXAxisStartStop.LimitMin = oTLSEngine.ar816x(0).Min_Wavelength

                ' Each normalization assignment has its own empty Catch, so a rejected value
                ' leaves that field as it was and the remaining ones are still set.
                Me.orefNormalization.CustomNormalizationRange = False
                Try
                    Me.orefNormalization.XStop = oTLSEngine.ar816x(0).Max_Wavelength
                Catch
                End Try
                Try
                    Me.orefNormalization.XStart = oTLSEngine.ar816x(0).Min_Wavelength
                Catch
                End Try
                Try
                    Me.orefNormalization.IncrementSteppedMode = Me.orefMeasurement.Settings.Resolution.ValidIncrementSteppedMode.DefaultValue
                Catch
                End Try
                Try
                    Me.orefNormalization.TracePointsSweptMode = ODAResolution.eTracePointsSweptMode.eSweptPoints1601
                Catch
                End Try
            End If

        Catch ex As Exception
            Throw New ApplicationException("Encountered an error during UpdateInstrumentServerWithTLSSettings.", ex)
        End Try
    End Sub
#End Region
#Region "       State Machine Logic"

    ''' <summary>
    ''' Runs one state per pass and then sleeps dHoldOffMS (50 ms unless a state or Run changes
    ''' it). The loop ends when m_EnableThread is False, after which the TLS engine is disabled.
    ''' Each pass holds the lock that the public methods take, and the sleep is outside it.
    ''' </summary>
    Public Sub Engine()
        Dim bErrorResult As Boolean
        Dim bAborted As Boolean
        Dim bTestError As Boolean
        Static dHoldOffMS As Integer

            Do
                SyncLock GetType(MeasurementEngine)
                dHoldOffMS = 50 'default time to wait before processing next state
                bTestError = False
                ' A lambda-zero settling that began outside the lock takes effect here, at the
                ' start of the next pass.
                If m_LZ_InProgress Then NextState = enumMeasurementState.eLZ_Wait
                Try
                    Select Case NextState  'Toggles between Idle (waiting for trigger to run test) and Run Test
                        Case enumMeasurementState.eInit
                            RaiseEvent InitializationProgress(enumStatus.eInProgress)
                            RaiseEvent NewStatus(EventLogEntryType.Information, False, "Initialization In Progress...", "", False)
                            m_InitializationInProgress = True
                            NextState = enumMeasurementState.eInit_PNA

                        ' The PNA is initialized first because Init_TestSet hands the PNA driver's
                        ' IODriver to the test set.
                        Case enumMeasurementState.eInit_PNA
                            'Initializes the interface
                            Init_PNA()

                            RaiseEvent NewStatus(EventLogEntryType.Information, False, "Phase driver initialized...", "", False)
                            NextState = enumMeasurementState.eInit_Wavemeter
                        ' Wavemeter failures are reported as information and initialization
                        ' continues without it.
                        Case enumMeasurementState.eInit_Wavemeter
                            Try
                                'Determine if the wavemeter is connected
                                Init_WaveMeter()
                                If orefMeasurement.Settings.MWMParams.Detected And orefMeasurement.Settings.MWMParams.Enabled Then
                                    RaiseEvent NewStatus(EventLogEntryType.Information, False, "Multi-Wavelength Meter driver initialized...", "", False)
                                End If
                            Catch eVISA As ODA_VISAException
                                RaiseEvent NewStatus(EventLogEntryType.Information, False, "Unable to initialize Multi-Wavelength Meter", eVISA.Number.ToString & " - " & eVISA.Message, True)
                            Catch ex As Exception
                                Console.Write(ex.ToString)
                                RaiseEvent NewStatus(EventLogEntryType.Information, False, "Multi-Wavelength Meter is not found or is not enabled...", "", True)
                            End Try
                            NextState = enumMeasurementState.eInit_TLS
                        Case enumMeasurementState.eInit_TLS
                            dHoldOffMS = 100
                            Init_TLSEngine()
                            RaiseEvent NewStatus(EventLogEntryType.Information, False, "Looking for TLS on address " & oTLSEngine.ar816x(0).Address.ToString & "...", "", False)
                            NextState = enumMeasurementState.eInit_WaitTLS
                        ' Polled every 100 ms with no timeout. A finished TLS initialization with
                        ' the engine still enabled continues to the test set; a disabled engine,
                        ' as after Abort, ends initialization as aborted.
                        Case enumMeasurementState.eInit_WaitTLS
                            dHoldOffMS = 100
                            If Not m_TLS_InitializationInProgress Then
                                If oTLSEngine.Enabled Then
                                    RaiseEvent NewStatus(EventLogEntryType.Information, False, "Tunable Laser Source driver initialized...", "", False)

                                    UpdateInstrumentServerWithTLSSettings()
                                    NextState = enumMeasurementState.eInit_TestSet
                                Else
                                    RaiseEvent InitializationProgress(enumStatus.eAborted)
                                    m_InitializationInProgress = False
                                    m_Preset = False
                                    NextState = enumMeasurementState.eIdle
                                End If
                            End If
                        ' A test-set failure is reported but initialization still completes, after
                        ' a 2 s holdoff.
                        Case enumMeasurementState.eInit_TestSet
                            'Initialize the Optical TestSet...
                            If Init_TestSet() Then
                                RaiseEvent NewStatus(EventLogEntryType.Information, False, "Optical Test Set driver initialized...", "", False)
                            Else
                                RaiseEvent NewStatus(EventLogEntryType.Error, False, "Unable to initialize Optical Test Set driver...", "Check to make sure all connection to the Optical Test Set are plugged in and secure.", False)
                                dHoldOffMS = 2000
                            End If
                            NextState = enumMeasurementState.eInit_Complete

                        Case enumMeasurementState.eInit_Complete
                            RaiseEvent InitializationProgress(enumStatus.eComplete)
                            m_InitializationInProgress = False
                            m_Preset = False
                            NextState = enumMeasurementState.eIdle

                        Case enumMeasurementState.eIdle
                            If m_Trigger Then
                                'while waiting for trigger, do nothing or thread will consume system resources!
                                NextState = enumMeasurementState.eLoadParameters
                            End If

                        Case enumMeasurementState.eLoadParameters
                            NextState = enumMeasurementState.eTest_Setup

                            RaiseEvent TriggerProgress(enumStatus.eInProgress, m_TriggerMode)
                        Case enumMeasurementState.eTest_Setup
                            dHoldOffMS = 50

                            ' In continuous mode DetermineNextTest wraps around, so the same
                            ' collection is run again on each cycle.
                            oTest = DetermineNextTest()

                            '--First make sure there is actually a test to run
                            If iTestIndex > 0 Then
                                If Not m_TriggerMode = enumAcquisitionMode.eRelativeReference And orefMeasurement.Settings.TriggerModeParams.TriggerType = eTriggerType.eContinuous Then
                                    m_TriggerType = enumTriggerType.eContinuous
                                Else
                                    m_TriggerType = enumTriggerType.eSingle
                                End If

                                ' In continuous mode Setup runs only while the test's RunCount is
                                ' 0. Setup errors are reported, but the state still moves on to
                                ' eTest_Initiate.
                                If m_TriggerType = enumTriggerType.eContinuous Then
                                    If oTest.RunCount = 0 Then
                                        oTest.Setup(m_TriggerMode = enumAcquisitionMode.eRelativeReference, bTestError)
                                    End If
                                Else
                                    oTest.Setup(m_TriggerMode = enumAcquisitionMode.eRelativeReference, bTestError)
                                End If

                                If bTestError Then
                                    RaiseEvent NewStatus(oTest.StatusMsg.MessageType, False, oTest.StatusMsg.Summary, oTest.StatusMsg.Detail, False)
                                End If
                                NextState = enumMeasurementState.eTest_Initiate
                            Else
                                NextState = enumMeasurementState.eTest_UpdateFlags
                            End If

                        Case enumMeasurementState.eTest_Initiate
                            dHoldOffMS = 150
                            RaiseEvent SweepProgress(enumStatus.eInProgress, m_TriggerMode, oTest.TestType)

                            NewMeasData1.ClearAllData()
                            NewMeasData2.ClearAllData()

                            'Any set up code that would be
                            'best put into a final initialization step
                            'will be addressed with this state...
                            oTest.Initiate()

                            NextState = enumMeasurementState.eTest_Run
                        ' Repeats every dHoldOffMS, 15 ms unless Run changes it through its ByRef
                        ' argument, until Run returns True; update events are sent on every pass,
                        ' including the final one.
                        Case enumMeasurementState.eTest_Run
                            dHoldOffMS = 15

                            If oTest.Run(NewMeasData1, NewMeasData2, bTestError, dHoldOffMS) Then
                                NextState = enumMeasurementState.eTest_UpdateFlags
                            End If

                            SendUpdateEvents(NewMeasData1, NewMeasData2)
                            If bTestError Then
                                RaiseEvent NewStatus(oTest.StatusMsg.MessageType, False, oTest.StatusMsg.Summary, oTest.StatusMsg.Detail, False)
                            End If
                        ' After an abort the run goes straight to cleanup. Otherwise a continuous
                        ' absolute-reference run loops back to eTest_Setup with a holdoff of 1000
                        ' ms for 40 kHz, 800 ms for 1 or 2 kHz and 600 ms for other bandwidths.
                        ' Any other run advances to the next test, or to cleanup after the last.
                        Case enumMeasurementState.eTest_UpdateFlags
                            If m_Aborted Then
                                iTestIndex = colTest.Count
                                NextState = enumMeasurementState.eTest_Cleanup
                                RaiseEvent SweepProgress(enumStatus.eAborted, m_TriggerMode, Me.oTest.TestType)
                                If m_TriggerMode = enumAcquisitionMode.eRelativeReference Then
                                    'Code put in to resolve issue where
                                    'only the Trigger Mode param was changed
                                    'when a cancel was issued during a NI.
                                    ClearNormalizationTestData()
                                End If
                            Else
                                RaiseEvent SweepProgress(enumStatus.eComplete, m_TriggerMode, Me.oTest.TestType)
                                If Not m_TriggerMode = enumAcquisitionMode.eRelativeReference And orefMeasurement.Settings.TriggerModeParams.TriggerType = eTriggerType.eContinuous Then
                                    m_TriggerType = enumTriggerType.eContinuous
                                Else
                                    m_TriggerType = enumTriggerType.eSingle
                                End If

                                If m_TriggerType = enumTriggerType.eContinuous And (m_TriggerMode = enumAcquisitionMode.eAbsoluteReference) Then
                                    If orefMeasurement.Settings.TriggerModeParams.TriggerType = eTriggerType.eContinuous Then
                                        'The factor of 4 is purely a hack!
                                        Select Case orefMeasurement.Settings.Sensitivity.IFBandwidth
                                            Case ODASensitivity.eIFBandwidth.e40kHz
                                                dHoldOffMS = (4 * 250)
                                            Case ODASensitivity.eIFBandwidth.e1kHz, ODASensitivity.eIFBandwidth.e2kHz
                                                dHoldOffMS = (4 * 200)
                                            Case Else 'assumes slower waiting on all others.
                                                dHoldOffMS = (4 * 150)
                                        End Select
                                        NextState = enumMeasurementState.eTest_Setup

                                        System.GC.Collect()
                                        System.GC.WaitForPendingFinalizers()
                                        System.GC.GetTotalMemory(True)
                                    Else
                                        If iTestIndex = colTest.Count Then
                                            NextState = enumMeasurementState.eTest_Cleanup
                                        Else
                                            NextState = enumMeasurementState.eTest_Setup
                                        End If
                                    End If
                                Else
                                    If iTestIndex = colTest.Count Then
                                        NextState = enumMeasurementState.eTest_Cleanup
                                    Else
                                        NextState = enumMeasurementState.eTest_Setup
                                    End If
                                End If
                            End If

                        ' A successful cleanup clears the trigger and abort flags and returns to
                        ' idle. If lambda zero had interrupted this cleanup, PreLZState is
                        ' eTest_Cleanup and no TriggerProgress is raised; PreLZState is reset to
                        ' eIdle instead.
                        Case enumMeasurementState.eTest_Cleanup
                            If CleanUpTests() Then
                                bAborted = m_Aborted
                                m_Trigger = False
                                'Reset the indexes and aborted flag...

                                m_Aborted = False
                                NextState = enumMeasurementState.eIdle
                                If PreLZState <> enumMeasurementState.eTest_Cleanup Or m_Trigger Then
                                    If bAborted Then
                                        RaiseEvent TriggerProgress(enumStatus.eAborted, m_TriggerMode)
                                    Else
                                        RaiseEvent TriggerProgress(enumStatus.eComplete, m_TriggerMode)
                                    End If
                                Else
                                    PreLZState = enumMeasurementState.eIdle
                                End If
                                bAborted = False
                                dHoldOffMS = 600 'Longer wait to allow any GD threads to clear
                            Else
                                'the CleanUp Tests subroutine can use VISA, so
                                'provide a wait time to allow things like
                                'thrown errors get sorted out.
                                dHoldOffMS = 15
                            End If
                        Case enumMeasurementState.eLZ_Wait
                            'Do nothing here
                        Case Else
                            RaiseEvent NewStatus(EventLogEntryType.Error, True, "1400 - Measurement Engine entered invalid state (" & NextState.ToString & ")", "", True)
                            NextState = enumMeasurementState.eTest_Cleanup
                    End Select
                    ' While a preset is pending, any state outside the initialization sequence,
                    ' such as eIdle or eLZ_Wait, is replaced by eInit, so the sequence restarts
                    ' until eInit_Complete clears m_Preset.
                    If m_Preset Then
                        Select Case NextState
                            Case Is = enumMeasurementState.eInit
                            Case enumMeasurementState.eInit_PNA, _
                                                        enumMeasurementState.eInit_TestSet, _
                                                        enumMeasurementState.eInit_Wavemeter, _
                                                        enumMeasurementState.eInit_TLS, _
                                                        enumMeasurementState.eInit_WaitTLS, _
                                                        enumMeasurementState.eInit_Complete

                            Case Else
                                NextState = enumMeasurementState.eInit
                        End Select
                    End If

                Catch ex As ThreadAbortException
                    Console.WriteLine(ex.ToString)
                Catch ex As ODA_InvalidSettingException
                    Console.WriteLine("MeasEngine  " & ex.ToString)
                    RaiseEvent NewStatus(EventLogEntryType.Error, True, ex.Message, "", True)
                    bErrorResult = True
                Catch ex As ODA_SettingsConflictException
                    Console.WriteLine("MeasEngine  " & ex.ToString)
                    RaiseEvent NewStatus(EventLogEntryType.Warning, True, ex.Number.ToString & " - Settings Conflict.  See Status Log...", ex.Message, False)
                    bErrorResult = True
                Catch ex As ODA_ConnectionException
                    Console.WriteLine("MeasEngine  " & ex.ToString)
                    If ex.CEType = ODA_ConnectionException.enumCEType.NoSignalDetected Then
                        RaiseEvent NewStatus(EventLogEntryType.Error, True, ex.Number.ToString & " - No Signal Detected.  See Status Log...", ex.Message, False)
                    Else
                        RaiseEvent NewStatus(EventLogEntryType.Error, True, ex.Number.ToString & " - Connection Error.  See Status Log...", ex.Message, False)
                    End If
                    bErrorResult = True
                Catch eVISA As ODA_VISAException
                    Console.WriteLine("MeasEngine  " & eVISA.ToString)
                    RaiseEvent NewStatus(EventLogEntryType.Error, True, "VISA communication error.", eVISA.Number & " - " & eVISA.Message, True)

                    ' Recovery by state: a failed cleanup goes to idle; failed initialization
                    ' steps jump to eInit_Complete so initialization still ends; run states and
                    ' eInit_Complete go to eTest_UpdateFlags with the abort flag set. A 3 s
                    ' holdoff follows.
                    Select Case NextState
                        Case enumMeasurementState.eTest_Cleanup
                            NextState = enumMeasurementState.eIdle
                        Case enumMeasurementState.eInit, _
                                enumMeasurementState.eInit_PNA, _
                                enumMeasurementState.eInit_TestSet, _
                                enumMeasurementState.eInit_Wavemeter, _
                                enumMeasurementState.eInit_TLS, _
                                enumMeasurementState.eInit_WaitTLS
                            NextState = enumMeasurementState.eInit_Complete
                        Case enumMeasurementState.eInit_Complete, _
                                            enumMeasurementState.eLoadParameters, _
                                            enumMeasurementState.eTest_Setup, _
                                            enumMeasurementState.eTest_Initiate, _
                                            enumMeasurementState.eTest_Run, _
                                            enumMeasurementState.eTest_UpdateFlags

                            NextState = enumMeasurementState.eTest_UpdateFlags
                            m_Aborted = True
                        Case Else
                            NextState = enumMeasurementState.eTest_UpdateFlags
                            m_Aborted = True
                    End Select
                    dHoldOffMS = 3000

                Catch ex As ODA_PNAException
                    Console.WriteLine(ex.ToString)
                    RaiseEvent NewStatus(EventLogEntryType.Error, True, "Phase driver error", ex.Number.ToString & " - " & ex.Message, True)
                    dHoldOffMS = 3000
                    ' A failure still in eInit_PNA reports initialization complete with a restart
                    ' message and parks in idle; elsewhere it takes the shared recovery in
                    ' Finally.
                    If NextState = enumMeasurementState.eInit_PNA Then
                        RaiseEvent InitializationProgress(enumStatus.eComplete)
                        RaiseEvent NewStatus(EventLogEntryType.Error, True, "Unable to initialize.  Please restart application.", "", True)
                        NextState = enumMeasurementState.eIdle
                    Else
                        bErrorResult = True
                    End If
                Catch ex As ODA_TLSMaxSweepsException
                    Console.WriteLine(ex.ToString)
                    RaiseEvent NewStatus(EventLogEntryType.Warning, True, ex.Message & " See Status Log...", "In order to prevent excessive wear to the TLS, in repeat sweep mode, the TLS will be stopped after " & ex.MaxSweepCount.ToString & " consecutive swept measurements.", True)
                    bErrorResult = True  'Has to be run to clear the test electronics flags.
                    ' NextState is set before Finally runs, so the shared recovery maps
                    ' eTest_UpdateFlags to itself with the abort flag set.
                    NextState = enumMeasurementState.eTest_UpdateFlags
                Catch ex As ODA_Exception
                    Console.WriteLine("MeasEngine  " & ex.ToString)
                    RaiseEvent NewStatus(EventLogEntryType.Error, True, "ODA application error.", ex.Number.ToString & " - " & ex.Message, True)
                    bErrorResult = True
                Catch ex As Exception
                    Console.WriteLine("MeasEngine  " & ex.ToString)
                    RaiseEvent NewStatus(EventLogEntryType.Error, True, UN_ERROR.ToString & " - Unhandled error condition.", NextState.ToString & " - " & ex.ToString, True)
                    dHoldOffMS = 3000
                    Select Case NextState 'Toggles between Idle (waiting for trigger to run test) and Run Test
                        ' An unhandled error during initialization or cleanup reports
                        ' initialization complete, ends it as eInit_Complete does and parks
                        ' the engine in idle.
                        Case enumMeasurementState.eInit, _
                                enumMeasurementState.eInit_PNA, _
                                enumMeasurementState.eInit_TestSet, _
                                enumMeasurementState.eInit_Wavemeter, _
                                enumMeasurementState.eInit_TLS, _
                                enumMeasurementState.eInit_WaitTLS, _
                                enumMeasurementState.eInit_Complete, _
                                enumMeasurementState.eTest_Cleanup

                            RaiseEvent InitializationProgress(enumStatus.eComplete)
                            m_InitializationInProgress = False
                            m_Preset = False
                            NextState = enumMeasurementState.eIdle
                        Case enumMeasurementState.eIdle, _
                            enumMeasurementState.eTest_Setup, _
                            enumMeasurementState.eTest_Initiate, _
                            enumMeasurementState.eTest_Run, _
                            enumMeasurementState.eTest_UpdateFlags
                            ' Example: a failure in eTest_Run moves to eTest_UpdateFlags with the
                            ' abort flag set; a failure inside eTest_UpdateFlags itself clears the
                            ' trigger and goes straight to eTest_Cleanup.
                            If NextState <> enumMeasurementState.eTest_UpdateFlags Then
                                NextState = enumMeasurementState.eTest_UpdateFlags
                            Else
                                m_Trigger = False
                                NextState = enumMeasurementState.eTest_Cleanup
                            End If

                            m_Aborted = True
                        Case Else
                            If NextState <> enumMeasurementState.eTest_UpdateFlags Then
                                NextState = enumMeasurementState.eTest_UpdateFlags
                            Else
                                m_Trigger = False
                                NextState = enumMeasurementState.eTest_Cleanup
                            End If

                            m_Aborted = True

                    End Select
                Finally
                    ' Shared recovery for the handlers that set bErrorResult; it uses the same
                    ' state mapping as the VISA handler and waits 3 s before the next pass.
                    If bErrorResult Then
                        bErrorResult = False
                        dHoldOffMS = 3000
                        Select Case NextState 'Toggles between Idle (waiting for trigger to run test) and Run Test
                            Case enumMeasurementState.eTest_Cleanup
                                NextState = enumMeasurementState.eIdle
                            Case enumMeasurementState.eInit, _
                                    enumMeasurementState.eInit_PNA, _
                                    enumMeasurementState.eInit_TestSet, _
                                    enumMeasurementState.eInit_Wavemeter, _
                                    enumMeasurementState.eInit_TLS, _
                                    enumMeasurementState.eInit_WaitTLS
                                NextState = enumMeasurementState.eInit_Complete
                            Case enumMeasurementState.eInit_Complete, _
                                            enumMeasurementState.eLoadParameters, _
                                            enumMeasurementState.eTest_Setup, _
                                            enumMeasurementState.eTest_Initiate, _
                                            enumMeasurementState.eTest_Run, _
                                            enumMeasurementState.eTest_UpdateFlags

                                NextState = enumMeasurementState.eTest_UpdateFlags
                                m_Aborted = True
                            Case Else
                                NextState = enumMeasurementState.eTest_UpdateFlags
                                m_Aborted = True

                        End Select
                    End If
                End Try
                End SyncLock
                ' The sleep is skipped once the loop flag drops, so the loop exits without waiting
                ' out the holdoff.
                If m_EnableThread Then Thread.Sleep(dHoldOffMS)
            Loop While m_EnableThread

            If Not IsNothing(oTLSEngine) Then
                oTLSEngine.Enabled = False
            End If
    End Sub

#End Region
#Region "   IDisposable Methods"
    Private m_Disposed As Boolean
    Private m_Finalizing As Boolean
    Private m_oTest As tstObject

    ''' <summary>
    ''' Runs once: drivers are cleaned up in shutdown mode, the loop flag is cleared, the engine
    ''' thread is aborted and references are released, each step shielded so a failure does not stop
    ''' the next. m_Disposed is set in Finally even if something throws, so a second call does
    ''' nothing.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            If Not m_Disposed Then

                Try
                    Call CleanUpDrivers(True)
                Catch
                End Try

                Try
                    ' Clearing the flag before the abort makes the loop condition false, so the
                    ' loop cannot continue even if the abort is absorbed.
                    EnableThread = False
                    MeasThread.Abort()
                Catch
                End Try

                NewMeasData1 = Nothing
                NewMeasData1 = Nothing

                oTest = Nothing
                colTest = Nothing
                orefNormalization = Nothing
                orefMeasurement = Nothing

                oTLSEngine = Nothing
                oPNA = Nothing
                oTS = Nothing
                oMWM = Nothing
                MeasThread = Nothing
                TLSThread = Nothing
                m_oTest = Nothing
            End If
            Return
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
        Finally
            m_Disposed = True
            If m_Finalizing = False Then GC.SuppressFinalize(Me)
        End Try
    End Sub
#End Region
End Class
