Option Strict On
Option Explicit On

Imports System.Threading
Imports Agilent.RALVITRA.EldaLor
Imports Agilent.RALVITRA.Solnono.InstrumentObjects
Imports Agilent.RALVITRA.Solnono.InstrumentObjects.ODACommon

''' <summary>
''' The host's part: builds the measurement and normalization documents, starts the engine, waits
''' for its initialization, runs the job its arguments name, prints every event and the results,
''' and shuts the engine down.
''' </summary>
Module Program

    ''' <summary>
    ''' The lines are joined with vbLf. Main prints this text when no job is given, and RunJob
    ''' prints it for an unknown job.
    ''' </summary>
    Private Const USAGE As String =
        "Usage: Example <job> [options]" & vbLf &
        "jobs:    start | measure | normalize | drift <updates> | modbias | length | abort <init|run|idle>" & vbLf &
        "         preset | laser <on|off> | lambdazero | heater <seconds> | update | estimate <span> <ifbw Hz> <points>" & vbLf &
        "options: --mode stepped|pmd|swept  --start nm  --stop nm  --step nm  --points 801|1601" & vbLf &
        "         --ports 1|2|both  --ifbw Hz  --rfpower dBm  --continuous <updates>  --autolength" & vbLf &
        "         --pda  --modbias  --wait <seconds>"

    ''' <summary>
    ''' Because the field is declared WithEvents, the Handles clauses below attach to an engine as
    ''' soon as RunJob assigns one.
    ''' </summary>
    Private WithEvents m_Engine As MeasurementEngine
    ''' <summary>
    ''' These same two documents are handed to the engine's constructor and to UpdateReferences, and
    ''' the print routines read them after each job.
    ''' </summary>
    Private ReadOnly m_Meas As New ODAMeasure
    Private ReadOnly m_Norm As New ODANormal
    ''' <summary>
    ''' The clock starts when the module is initialized; Print stamps every line with the seconds
    ''' elapsed on it.
    ''' </summary>
    Private ReadOnly m_Clock As Stopwatch = Stopwatch.StartNew()
    ''' <summary>
    ''' Set when initialization, a trigger or a laser settling ends.
    ''' </summary>
    Private ReadOnly m_Done As New AutoResetEvent(False)
    ''' <summary>
    ''' m_Updates counts data events since the last Run. With m_AbortAfter at -1 the count of 1, 2,
    ''' 3 and so on never matches, so no abort happens. With --continuous 5 the fifth data event
    ''' calls Abort.
    ''' </summary>
    Private m_Updates As Integer
    Private m_AbortAfter As Integer = -1

    ''' <summary>
    ''' Only ApplicationException and its subclasses are caught here, among them
    ''' ODAValidationException from the wavelength setters. The exit codes are 0 for a finished job,
    ''' 1 for a refused one, and 2 when no arguments are given.
    ''' </summary>
    Function Main(ByVal asArgs As String()) As Integer
        Try
            Return RunJob(asArgs)
        Catch ex As ApplicationException
            Print("refused: " & ex.Message)
            ' The engine is still Nothing when the refusal came from ApplyOptions. For example,
            ' --start 1700 throws before the engine is constructed.
            If m_Engine IsNot Nothing Then
                m_Engine.Dispose()
                Print("shut down")
            End If
            Return 1
        End Try
    End Function

    Private Function RunJob(ByVal asArgs As String()) As Integer
        Dim oArgs As New List(Of String)(asArgs)
        If oArgs.Count = 0 Then
            Console.WriteLine(USAGE)
            Return 2
        End If
        ' Options are applied before the engine is constructed, so the settings documents are
        ' already filled when the engine receives them.
        Dim sJob As String = oArgs(0).ToLowerInvariant()
        ApplyOptions(oArgs)

        m_Engine = New MeasurementEngine(m_Meas, m_Norm, True)
        ' For "abort init", the host waits half a second after construction and then aborts, so
        ' that Abort arrives while initialization is running.
        If sJob = "abort" AndAlso Argument(oArgs, 1) = "init" Then
            Thread.Sleep(500)
            m_Engine.Abort()
        End If
        ' The first wait ends when OnInitializationProgress reports eComplete or eAborted. The
        ' loop then polls every 50 ms until the engine's own flag clears as well.
        m_Done.WaitOne()
        Do While m_Engine.InitializationInProgress
            Thread.Sleep(50)
        Loop
        Print("initialization ended; engine state " & m_Engine.EngineState.ToString() & ", instances " & m_Engine.InstanceCount.ToString())

        Select Case sJob
            Case "start", "abort"
                ' With m_AbortAfter set to 1, the first NewDataUpdate or NewPowerDriftMonitorData
                ' event aborts the acquisition. "abort idle" instead calls Abort with nothing
                ' triggered.
                If sJob = "abort" AndAlso Argument(oArgs, 1) = "run" Then
                    m_AbortAfter = 1
                    Run(enumAcquisitionMode.eAbsoluteReference)
                ElseIf sJob = "abort" AndAlso Argument(oArgs, 1) = "idle" Then
                    m_Engine.Abort()
                End If
            Case "measure"
                Run(enumAcquisitionMode.eAbsoluteReference)
                PrintMeasurement()
            Case "normalize"
                Run(enumAcquisitionMode.eRelativeReference)
                PrintNormalization()
            Case "drift"
                ' "drift 3" aborts the drift monitor on its third data event.
                m_AbortAfter = CInt(Argument(oArgs, 1))
                Run(enumAcquisitionMode.eDriftMonitor)
            Case "modbias"
                Run(enumAcquisitionMode.eQuickModBias)
                Print("mod bias " & m_Norm.ModBiasVoltage.RawDataValue.ToString("0.000") & " V")
            Case "length"
                Run(enumAcquisitionMode.eMeasureLength)
                Print("fibre length port 1 " & m_Meas.Results.Port1.FiberLengthResults.ToString("0.000") & " m, port 2 " &
                      m_Meas.Results.Port2.FiberLengthResults.ToString("0.000") & " m")
            Case "preset"
                ' The host waits for m_Done, which only the initialization, trigger-end and
                ' lambda-zero handlers set.
                m_Engine.Preset()
                m_Done.WaitOne()
            Case "laser"
                ' Any argument other than "on", including none, selects eOff.
                m_Engine.LaserState(If(Argument(oArgs, 1) = "on", enumOnOff.eOn, enumOnOff.eOff))
            Case "lambdazero"
                ' OnLambdaZeroProgress sets m_Done only on eComplete.
                m_Engine.ForceLambdaZero()
                m_Done.WaitOne()
            Case "heater"
                ' The seconds may be fractional: "heater 2.5" sleeps 2500 ms before
                ' FindHeaterSetPoint is called.
                Thread.Sleep(CInt(1000 * CDbl(Argument(oArgs, 1))))
                m_Engine.FindHeaterSetPoint()
            Case "update"
                m_Engine.UpdateReferences(m_Meas, m_Norm)
                Print("wavemeter detected " & m_Meas.Settings.MWMParams.Detected.ToString() & ", wavelength limits " &
                      m_Meas.Settings.XAxisParams.ValidXAxisStartStop.LimitMin.ToString() & " to " &
                      m_Meas.Settings.XAxisParams.ValidXAxisStartStop.LimitMax.ToString() & " nm")
            Case "estimate"
                ' For example, "estimate 10 1000 801" passes a span of 10, the e1kHz bandwidth and
                ' eSweptPoints801.
                Print("swept time estimate " & m_Engine.QuickSetup_SWEPT_TimeEstimate(CDbl(Argument(oArgs, 1)),
                      CType(CInt(Argument(oArgs, 2)), ODASensitivity.eIFBandwidth),
                      CType(CInt(Argument(oArgs, 3)), ODAResolution.eTracePointsSweptMode)).ToString() & " s")
            Case Else
                Console.WriteLine(USAGE)
        End Select

        ' A --wait value keeps the engine alive for that many seconds, so events raised during
        ' that time still print. Without the option, "0" gives no sleep.
        Thread.Sleep(CInt(1000 * CDbl(If(OptionValue(oArgs, "--wait"), "0"))))
        m_Engine.Dispose()
        Print("shut down")
        Return 0
    End Function

    ''' <summary>
    ''' For --mode or --ports, any value not listed leaves the defaults (stepped, port 1) in place.
    ''' </summary>
    Private Sub ApplyOptions(ByVal oArgs As List(Of String))
        With m_Meas.Settings
            Select Case OptionValue(oArgs, "--mode")
                Case "pmd" : .DispersionMode = eDispersionMode.ePMD
                Case "swept" : .DispersionMode = eDispersionMode.eSWEPT
            End Select
            If OptionValue(oArgs, "--start") IsNot Nothing Then .XAxisParams.XAxisStart = CDbl(OptionValue(oArgs, "--start"))
            If OptionValue(oArgs, "--stop") IsNot Nothing Then .XAxisParams.XAxisStop = CDbl(OptionValue(oArgs, "--stop"))
            If OptionValue(oArgs, "--step") IsNot Nothing Then .Resolution.IncrementSteppedMode = CDbl(OptionValue(oArgs, "--step"))
            If OptionValue(oArgs, "--points") IsNot Nothing Then .Resolution.TracePointsSweptMode = CType(CInt(OptionValue(oArgs, "--points")), ODAResolution.eTracePointsSweptMode)
            If OptionValue(oArgs, "--ifbw") IsNot Nothing Then .Sensitivity.IFBandwidth = CType(CInt(OptionValue(oArgs, "--ifbw")), ODASensitivity.eIFBandwidth)
            If OptionValue(oArgs, "--rfpower") IsNot Nothing Then .Sensitivity.RFPower = CDbl(OptionValue(oArgs, "--rfpower"))
            Select Case OptionValue(oArgs, "--ports")
                Case "2" : .PortMode = ePortsEnabled.ePort2
                Case "both" : .PortMode = ePortsEnabled.eBoth
            End Select
            If OptionValue(oArgs, "--continuous") IsNot Nothing Then
                .TriggerModeParams.TriggerType = eTriggerType.eContinuous
                m_AbortAfter = CInt(OptionValue(oArgs, "--continuous"))
            End If
            If oArgs.Contains("--autolength") Then
                .Length.LengthMode = ODALength.eLengthMode.eAutomatic
                .Length.LengthBeforeEveryGDMeas = True
            End If
        End With
        ' Both flags are always assigned, so their absence turns the PDA table and mod-bias
        ' measurement off.
        m_Norm.PDAEnabled = oArgs.Contains("--pda")
        m_Norm.ModBiasVoltage.Enabled = oArgs.Contains("--modbias")
    End Sub

    ''' <summary>
    ''' The trigger is set, then read back. Only when it reads True does Run block, until
    ''' OnTriggerProgress reports eComplete or eAborted; otherwise it returns at once.
    ''' </summary>
    Private Sub Run(ByVal eMode As enumAcquisitionMode)
        m_Updates = 0
        m_Engine.Trigger(eMode) = True
        If m_Engine.Trigger(eMode) Then m_Done.WaitOne()
    End Sub

    ''' <summary>
    ''' Ports whose GD trace is disabled are skipped. The step is count \ 20, but at least 1. For
    ''' 801 points the step is 40, which prints rows 0, 40, ... 800 (21 rows); for 15 points every
    ''' row prints.
    ''' </summary>
    Private Sub PrintMeasurement()
        Dim oResults As ODAMeasResults = m_Meas.Results
        For Each oPort As ODAMeasPort In {oResults.Port1, oResults.Port2}
            If Not oPort.GD.Enabled Then Continue For
            Print(If(oPort Is oResults.Port1, "port 1", "port 2") & ": wavelength nm, gain dB, GD ps, CD ps/nm" &
                  If(oPort.PMD.Enabled, ", PMD ps, PDL dB", ""))
            Dim iCount As Integer = oPort.GD.RawData.Length
            For i As Integer = 0 To iCount - 1 Step Math.Max(1, iCount \ 20)
                ' Each row's wavelength is derived from the axis: XStart + i × XIncrement. CD can
                ' hold fewer points than GD, so rows past its end print NaN.
                Dim sLine As String = String.Format("  {0,10:0.0000} {1,9:0.000} {2,11:0.000} {3,10:0.000}",
                    oResults.XStart + i * oResults.XIncrement, oPort.Gain.RawData(i), oPort.GD.RawData(i),
                    If(i < oPort.CD.RawData.Length, oPort.CD.RawData(i), Double.NaN))
                If oPort.PMD.Enabled Then sLine &= String.Format(" {0,8:0.000} {1,8:0.000}", oPort.PMD.RawData(i), oPort.PDL.RawData(i))
                Console.WriteLine(sLine)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Only the first modulation frequency of each PDA table is printed, one row per tenth element.
    ''' A 40-element table prints rows 0, 10, 20 and 30.
    ''' </summary>
    Private Sub PrintNormalization()
        Print("mod bias " & m_Norm.ModBiasVoltage.RawDataValue.ToString("0.000") & " V, wavelength offset " &
              m_Norm.WavelengthOffset.RawDataValue.ToString("0.000000") & " nm")
        For Each oPort As ODANormPort In {m_Norm.Results.Port1, m_Norm.Results.Port2}
            If Not oPort.GD.Enabled Then Continue For
            Print(If(oPort Is m_Norm.Results.Port1, "port 1", "port 2") & ": fibre length " & oPort.FiberLengthResults.ToString("0.000") &
                  " m, reference GD at the last point " & oPort.GD.RawData(oPort.GD.RawData.Length - 1).ToString("0.000") & " ps")
            If oPort.PDA.Enabled And oPort.PDA.PDAArray IsNot Nothing Then
                Console.WriteLine("  PDA at " & oPort.PDA.PDAArray(0).ModulationFrequency.ToString() & " Hz: attenuation above the minimum dB, gain dB, phase deg, sigma gain dB, sigma phase deg")
                Dim aoElements As ODAPdaDataElement() = oPort.PDA.PDAArray(0).PDAElements
                For i As Integer = 0 To aoElements.Length - 1 Step 10
                    Console.WriteLine(String.Format("  {0,4} {1,9:0.000} {2,9:0.0000} {3,9:0.00000} {4,9:0.0000}", i,
                        aoElements(i).Gain, aoElements(i).Phase, aoElements(i).SigmaGain, aoElements(i).SigmaGD))
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' This returns the argument lowercased, or "" when there are too few arguments.
    ''' </summary>
    Private Function Argument(ByVal oArgs As List(Of String), ByVal iIndex As Integer) As String
        Return If(iIndex < oArgs.Count, oArgs(iIndex).ToLowerInvariant(), "")
    End Function

    ''' <summary>
    ''' The option name must match exactly and case-sensitively. The next argument is returned
    ''' lowercased, or Nothing when the name is absent or is the last argument.
    ''' </summary>
    Private Function OptionValue(ByVal oArgs As List(Of String), ByVal sName As String) As String
        Dim iIndex As Integer = oArgs.IndexOf(sName)
        Return If(iIndex >= 0 And iIndex + 1 < oArgs.Count, oArgs(iIndex + 1).ToLowerInvariant(), Nothing)
    End Function

    Private Sub Print(ByVal sText As String)
        ' The padded stamp gives lines such as "   12.3 s  text".
        Console.WriteLine((m_Clock.Elapsed.TotalSeconds.ToString("0.0") & " s").PadLeft(9) & "  " & sText)
    End Sub

    ''' <summary>
    ''' Abort fires only on the event whose count equals m_AbortAfter. Later events count past it,
    ''' so Abort is not repeated until Run resets the counter.
    ''' </summary>
    Private Sub AbortWhenCounted()
        m_Updates += 1
        If m_Updates = m_AbortAfter Then m_Engine.Abort()
    End Sub

    ''' <summary>
    ''' Both eComplete and eAborted release the main thread, while eInProgress only prints.
    ''' </summary>
    Private Sub OnInitializationProgress(ByVal eProgress As enumStatus) Handles m_Engine.InitializationProgress
        Print("InitializationProgress " & eProgress.ToString())
        If eProgress <> enumStatus.eInProgress Then m_Done.Set()
    End Sub

    Private Sub OnTriggerProgress(ByVal eProgress As enumStatus, ByVal eMode As enumAcquisitionMode) Handles m_Engine.TriggerProgress
        Print("TriggerProgress " & eProgress.ToString() & " " & eMode.ToString())
        If eProgress <> enumStatus.eInProgress Then m_Done.Set()
    End Sub

    Private Sub OnSweepProgress(ByVal eProgress As enumStatus, ByVal eMode As enumAcquisitionMode, ByVal eTest As enumTestType) Handles m_Engine.SweepProgress
        Print("SweepProgress " & eProgress.ToString() & " " & eTest.ToString())
    End Sub

    Private Sub OnNewStatus(ByVal eType As EventLogEntryType, ByVal bAttention As Boolean, ByVal sSummary As String, ByVal sDetails As String, ByVal bLog As Boolean) Handles m_Engine.NewStatus
        ' Only the first line of the details, trimmed, is printed.
        Print("NewStatus " & eType.ToString() & ": " & sSummary & If(sDetails = "", "", " (" & sDetails.Split(ControlChars.Lf)(0).Trim() & ")"))
    End Sub

    Private Sub OnNewDataUpdate(ByVal P1 As tstObject.structUpdateData, ByVal P2 As tstObject.structUpdateData, ByVal eLaser As enumLaserMode, ByVal eMode As enumAcquisitionMode) Handles m_Engine.NewDataUpdate
        For Each oData As tstObject.structUpdateData In {P1, P2}
            If oData.CheckForNewData() Then
                Print(String.Format("NewDataUpdate {0} port {1} point {2}: gain {3:0.000} GD {4:0.000} CD {5:0.000} PMD {6:0.000} PDL {7:0.000} length {8:0.000}",
                    eLaser, If(oData Is P1, 1, 2), oData.iIndex, oData.Gain.dData, oData.GD.dData, oData.CD.dData, oData.PMD.dData, oData.PDL.dData, oData.Length.dData))
            End If
        Next
        ' The counter advances once per event, whether or not either port reported new data.
        AbortWhenCounted()
    End Sub

    Private Sub OnNewPowerDriftMonitorData(ByVal P1 As tstObject.structUpdateData, ByVal P2 As tstObject.structUpdateData) Handles m_Engine.NewPowerDriftMonitorData
        Print(String.Format("NewPowerDriftMonitorData port 1: drift {0:0.000} ps power {1:0.000} dB; port 2: drift {2:0.000} ps power {3:0.000} dB",
            P1.DriftMonitor.dData, P1.PowerMonitor.dData, P2.DriftMonitor.dData, P2.PowerMonitor.dData))
        AbortWhenCounted()
    End Sub

    Private Sub OnEstimatedTestTime(ByVal sTest As String, ByVal tsEstimate As TimeSpan) Handles m_Engine.EstimatedTestTime
        Print("EstimatedTestTime " & sTest & ": " & tsEstimate.TotalSeconds.ToString("0.0") & " s")
    End Sub

    Private Sub OnLambdaZeroProbability(ByVal dRemaining As Double, ByVal eProbability As enumTLSSettlingProbability) Handles m_Engine.LambdaZeroProbability
        Print("LambdaZeroProbability " & dRemaining.ToString() & " min " & eProbability.ToString())
    End Sub

    Private Sub OnLambdaZeroProgress(ByVal eProgress As enumStatus) Handles m_Engine.LambdaZeroProgress
        Print("LambdaZeroProgress " & eProgress.ToString() & "; engine state " & m_Engine.EngineState.ToString())
        If eProgress = enumStatus.eComplete Then m_Done.Set()
    End Sub

    Private Sub OnNewHeaterCode(ByVal eCode As enumHeaterCode, ByVal sMessage As String) Handles m_Engine.NewHeaterCode
        Print("NewHeaterCode " & eCode.ToString() & ": " & sMessage)
    End Sub

End Module
