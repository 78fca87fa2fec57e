Imports System.Threading
Imports Xunit
Imports Agilent.RALVITRA.EldaLor
Imports Agilent.RALVITRA.Solnono.InstrumentObjects
Imports Agilent.RALVITRA.Solnono.InstrumentObjects.ODACommon

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Jobs that end an engine for good, each with an engine of its own: a process counts its
''' engines across the application domain, so each runs in a domain of its own.
''' </summary>
Public Class SeparateEngineTests

    ''' <summary>
    ''' Drives an engine inside its own application domain and returns what it reported.
    ''' </summary>
    Public Class IsolatedEngine
        Inherits MarshalByRefObject

        ''' <summary>
        ''' WithEvents is needed for the Handles clauses below to subscribe to this engine.
        ''' </summary>
        Private WithEvents m_Engine As MeasurementEngine
        ''' <summary>
        ''' Engine events write to this list and the test thread reads it, so every access takes a
        ''' lock on it.
        ''' </summary>
        Private ReadOnly m_Log As New List(Of String)

        ''' <summary>
        ''' First waits until initialization has reached the TLS search, then triggers while
        ''' initialization is still running. After that it aborts, waits for the aborted report and
        ''' triggers again. Finally it presets and waits for a complete initialization before
        ''' disposing.
        ''' </summary>
        Public Function AbortDuringInitialization() As String()
            m_Engine = New MeasurementEngine(New ODAMeasure, New ODANormal, True)
            EngineFixture.WaitUntil(Function() Logged("Looking for TLS on address GPIB0::20..."), 30)
            ' The test expects this trigger to be refused with message 1600.
            m_Engine.Trigger(enumAcquisitionMode.eAbsoluteReference) = True
            m_Engine.Abort()
            EngineFixture.WaitUntil(Function() Logged("InitializationProgress eAborted"), 30)
            ' After the abort this trigger should be refused with message 1603, and the test
            ' checks that this refusal comes before any completed initialization.
            m_Engine.Trigger(enumAcquisitionMode.eAbsoluteReference) = True
            ' Preset starts initialization again, and the test requires the eComplete entry to
            ' appear only after the refusal.
            m_Engine.Preset()
            WaitForInitialization()
            m_Engine.Dispose()
            Return Snapshot()
        End Function

        ''' <summary>
        ''' Once KillThreads has run, the trigger must be refused with 1603 as the very last logged
        ''' entry.
        ''' </summary>
        Public Function ShutDown() As String()
            m_Engine = New MeasurementEngine(New ODAMeasure, New ODANormal, True)
            WaitForInitialization()
            m_Engine.KillThreads()
            m_Engine.Trigger(enumAcquisitionMode.eAbsoluteReference) = True
            Return Snapshot()
        End Function

        ''' <summary>
        ''' Passing False for the third argument means the forced lambda-zero has to finish without
        ''' instruments.
        ''' </summary>
        Public Function LambdaZeroWithoutHardware() As String()
            m_Engine = New MeasurementEngine(New ODAMeasure, New ODANormal, False)
            WaitForInitialization()
            m_Engine.ForceLambdaZero()
            EngineFixture.WaitUntil(Function() Logged("Laser Settling Complete."), 30)
            m_Engine.Dispose()
            Return Snapshot()
        End Function

        Private Sub WaitForInitialization()
            ' Requires both the completion event and a cleared progress flag, so the engine has
            ' really left initialization, not just reported it.
            EngineFixture.WaitUntil(Function() Logged("InitializationProgress eComplete") And Not m_Engine.InitializationInProgress, 60)
        End Sub

        ''' <summary>
        ''' Matches whole entries exactly, so the strings passed in must equal the logged summaries.
        ''' </summary>
        Private Function Logged(ByVal sEntry As String) As Boolean
            SyncLock m_Log
                Return m_Log.Contains(sEntry)
            End SyncLock
        End Function

        ''' <summary>
        ''' Returns a copy of the log, which is what gets handed back across the domain boundary.
        ''' </summary>
        Private Function Snapshot() As String()
            SyncLock m_Log
                Return m_Log.ToArray()
            End SyncLock
        End Function

        ''' <summary>
        ''' Logs the enum name after the "InitializationProgress " prefix, which produces the exact
        ''' strings the jobs and tests look for.
        ''' </summary>
        Private Sub OnInitializationProgress(ByVal eProgress As enumStatus) Handles m_Engine.InitializationProgress
            SyncLock m_Log
                m_Log.Add("InitializationProgress " & eProgress.ToString())
            End SyncLock
        End Sub

        Private Sub OnNewStatus(ByVal eType As EventLogEntryType, ByVal bAttention As Boolean, ByVal sSummary As String, ByVal sDetails As String, ByVal bLog As Boolean) Handles m_Engine.NewStatus
            SyncLock m_Log
                m_Log.Add(sSummary)
            End SyncLock
        End Sub
    End Class

    ''' <summary>
    ''' The new domain reuses the current setup so it can load this assembly. Because IsolatedEngine
    ''' is a MarshalByRefObject, the unwrapped object is a proxy and the job runs inside the new
    ''' domain. The Finally block unloads that domain even if the job throws.
    ''' </summary>
    Private Shared Function RunIsolated(ByVal fJob As Func(Of IsolatedEngine, String())) As String()
        Dim oDomain As AppDomain = AppDomain.CreateDomain("Engine", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            Return fJob(CType(oDomain.CreateInstanceAndUnwrap(GetType(IsolatedEngine).Assembly.FullName, GetType(IsolatedEngine).FullName), IsolatedEngine))
        Finally
            AppDomain.Unload(oDomain)
        End Try
    End Function

    <Fact>
    Public Sub AbortDuringInitializationStopsTheEngineUntilAPreset()
        Dim asLog As String() = RunIsolated(Function(o) o.AbortDuringInitialization())
        Dim iRefused As Integer = Array.IndexOf(asLog, "1603 - Unable to trigger after incomplete initialization.")

        Assert.Contains("1600 - Unable to trigger while initialization is in progress.", asLog)
        ' An index greater than zero means the refusal was found and was not the first entry.
        Assert.True(iRefused > 0)
        ' Splitting the log at the refusal index checks the order of events: completion comes only
        ' after the refusal.
        Assert.DoesNotContain("InitializationProgress eComplete", asLog.Take(iRefused))
        Assert.Contains("InitializationProgress eComplete", asLog.Skip(iRefused))
    End Sub

    <Fact>
    Public Sub ForcedLambdaZeroCompletesWithoutHardware()
        Dim asLog As String() = RunIsolated(Function(o) o.LambdaZeroWithoutHardware())

        Assert.Contains("Laser Settling In Progress.  Please wait...", asLog)
    End Sub

    <Fact>
    Public Sub ShutDownStopsTheEngine()
        Dim asLog As String() = RunIsolated(Function(o) o.ShutDown())

        Assert.Equal("1603 - Unable to trigger after incomplete initialization.", asLog.Last())
    End Sub

End Class
