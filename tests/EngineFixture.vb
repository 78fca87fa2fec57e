Imports System.Threading
Imports Xunit
Imports Agilent.RALVITRA.EldaLor
Imports Agilent.RALVITRA.Solnono.InstrumentObjects
Imports Agilent.RALVITRA.Solnono.InstrumentObjects.ODACommon

''' <summary>
''' Only the first engine in a process starts a thread, so the engine tests share one engine,
''' set up as a host sets it up, and run one after another.
''' </summary>
<CollectionDefinition("Engine")>
Public Class EngineCollection
    Implements ICollectionFixture(Of EngineFixture)
End Class

Public Class EngineEvent
    Public Name As String
    Public Args As Object()
End Class

Public Class EngineFixture
    Implements IDisposable

    Public ReadOnly Meas As New ODAMeasure
    Public ReadOnly Norm As New ODANormal
    Public WithEvents Engine As MeasurementEngine
    Private ReadOnly m_Events As New List(Of EngineEvent)

    Public Sub New()
        Engine = New MeasurementEngine(Meas, Norm, True)
        WaitUntil(Function() Not Engine.InitializationInProgress And Engine.EngineState = enumEngineState.eIdle, 60)
    End Sub

    ''' <summary>
    ''' The events raised so far; a test notes the count before it acts and reads from there.
    ''' </summary>
    Public Function Events(Optional ByVal iFrom As Integer = 0, Optional ByVal sName As String = Nothing) As List(Of EngineEvent)
        SyncLock m_Events
            Return m_Events.Skip(iFrom).Where(Function(e) sName Is Nothing OrElse e.Name = sName).ToList()
        End SyncLock
    End Function

    Public ReadOnly Property EventCount As Integer
        Get
            SyncLock m_Events
                Return m_Events.Count
            End SyncLock
        End Get
    End Property

    Public Function Statuses(ByVal iFrom As Integer) As List(Of String)
        Return Events(iFrom, "NewStatus").Select(Function(e) CStr(e.Args(2))).ToList()
    End Function

    ''' <summary>
    ''' Triggers a mode and waits until the run ends; returns the events from the trigger on.
    ''' </summary>
    Public Function Run(ByVal eMode As enumAcquisitionMode, Optional ByVal dTimeout As Double = 120) As List(Of EngineEvent)
        Dim iFrom As Integer = EventCount
        Engine.Trigger(eMode) = True
        Assert.True(Engine.Trigger(eMode), String.Join("; ", Statuses(iFrom)))
        WaitUntil(Function() Events(iFrom, "TriggerProgress").Any(Function(e) CType(e.Args(0), enumStatus) <> enumStatus.eInProgress), dTimeout)
        WaitUntil(Function() Engine.EngineState = enumEngineState.eIdle, 10)
        Return Events(iFrom)
    End Function

    ''' <summary>
    ''' Triggers a mode, aborts it once it has raised iCount events of a name, and waits until
    ''' it has ended; returns the events from the trigger on.
    ''' </summary>
    Public Function RunUntilAborted(ByVal eMode As enumAcquisitionMode, ByVal sName As String, ByVal iCount As Integer) As List(Of EngineEvent)
        Dim iFrom As Integer = EventCount
        Engine.Trigger(eMode) = True
        WaitUntil(Function() Events(iFrom, sName).Count >= iCount, 60)
        Engine.Abort()
        WaitUntil(Function() Events(iFrom, "TriggerProgress").Count = 2, 30)
        WaitUntil(Function() Engine.EngineState = enumEngineState.eIdle, 10)
        Return Events(iFrom)
    End Function

    ''' <summary>
    ''' Clears what a normalization left, so a measurement reads the bench itself, and sets the
    ''' modulator at its peak.
    ''' </summary>
    Public Sub ResetNormalization()
        For Each oPort As ODANormPort In {Norm.Results.Port1, Norm.Results.Port2}
            oPort.Gain.RawData = Nothing
            oPort.GD.RawData = Nothing
            oPort.PDA.Enabled = False
            oPort.FiberLengthResults = 0
        Next
        Norm.ModBiasVoltage.RawDataValue = Stubs.Bench.Setting("ModulatorPeakBias")
    End Sub

    Public Shared Sub WaitUntil(ByVal fCondition As Func(Of Boolean), ByVal dSeconds As Double)
        Dim oClock As Stopwatch = Stopwatch.StartNew()
        Do Until fCondition()
            If oClock.Elapsed.TotalSeconds > dSeconds Then Throw New TimeoutException("Waited " & dSeconds.ToString() & " s")
            Thread.Sleep(20)
        Loop
    End Sub

    Private Sub Record(ByVal sName As String, ByVal ParamArray aArgs As Object())
        SyncLock m_Events
            m_Events.Add(New EngineEvent With {.Name = sName, .Args = aArgs})
        End SyncLock
    End Sub

    Private Sub OnInitializationProgress(ByVal eProgress As enumStatus) Handles Engine.InitializationProgress
        Record("InitializationProgress", eProgress)
    End Sub

    Private Sub OnTriggerProgress(ByVal eProgress As enumStatus, ByVal eMode As enumAcquisitionMode) Handles Engine.TriggerProgress
        Record("TriggerProgress", eProgress, eMode)
    End Sub

    Private Sub OnSweepProgress(ByVal eProgress As enumStatus, ByVal eMode As enumAcquisitionMode, ByVal eTest As enumTestType) Handles Engine.SweepProgress
        Record("SweepProgress", eProgress, eMode, eTest)
    End Sub

    Private Sub OnNewStatus(ByVal eType As EventLogEntryType, ByVal bAttention As Boolean, ByVal sSummary As String, ByVal sDetails As String, ByVal bLog As Boolean) Handles Engine.NewStatus
        Record("NewStatus", eType, bAttention, sSummary, sDetails)
    End Sub

    Private Sub OnNewDataUpdate(ByVal P1 As tstObject.structUpdateData, ByVal P2 As tstObject.structUpdateData, ByVal eLaser As enumLaserMode, ByVal eMode As enumAcquisitionMode) Handles Engine.NewDataUpdate
        Record("NewDataUpdate", P1, P2, eLaser, eMode)
    End Sub

    Private Sub OnNewPowerDriftMonitorData(ByVal P1 As tstObject.structUpdateData, ByVal P2 As tstObject.structUpdateData) Handles Engine.NewPowerDriftMonitorData
        Record("NewPowerDriftMonitorData", P1, P2, Stopwatch.GetTimestamp() / Stopwatch.Frequency)
    End Sub

    Private Sub OnLambdaZeroProbability(ByVal dRemaining As Double, ByVal eProbability As enumTLSSettlingProbability) Handles Engine.LambdaZeroProbability
        Record("LambdaZeroProbability", dRemaining, eProbability)
    End Sub

    Private Sub OnLambdaZeroProgress(ByVal eProgress As enumStatus) Handles Engine.LambdaZeroProgress
        Record("LambdaZeroProgress", eProgress, Engine.EngineState)
    End Sub

    Private Sub OnNewHeaterCode(ByVal eCode As enumHeaterCode, ByVal sMessage As String) Handles Engine.NewHeaterCode
        Record("NewHeaterCode", eCode, sMessage)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Engine.Dispose()
    End Sub

End Class
