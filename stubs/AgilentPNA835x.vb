Option Strict On
Option Explicit On

Imports System.Runtime.CompilerServices
Imports Stubs

''' <summary>
''' Stand-in: the network analyzer's automation library and the analyzer behind it, a device. A
''' measurement on a channel reads the bench's device under test at the channel's CW modulation
''' frequency: at each trace point, phase = -360 f tau(lambda) less the measurement's phase offset,
''' wrapped to +/-180 degrees, and log magnitude = twice the optical power reaching the receiver
''' (electrical dB) plus the modulator's response at DAC1, where lambda is the wavelength the
''' bench's laser emits at that point's time; the points spread evenly over the sweep's duration,
''' which for 801 and 1601 points is longer than the set sweep time. While the test set's
''' polarization scanner runs, delay and loss swing along a trace with the device's DGD and PDL.
''' A sweep holds its trace and reports completion through OnChannelEvent while channel events
''' are allowed; a channel armed with Continuous on the external trigger reads the laser's last
''' triggered sweep. The aux I/O port drives the modulator's DAC and carries the optical test set.
''' </summary>
Namespace AgilentPNA835x

    Public Enum NADataFormat
        naDataFormat_LogMag = 1
        naDataFormat_Phase = 2
    End Enum

    Public Enum NATriggerType
        naTriggerTypeGlobal = 0
        naTriggerTypeChannel = 1
    End Enum

    Public Enum NATriggerSignal
        naTriggerInternal = 0
        naTriggerManual = 3
        naTriggerExternalHigh = 4
        NA_TRIGGER_CONTROL = 5
        NA_TRIGGER_HOLD = 6
    End Enum

    Public Enum NAOutputVoltageMode
        naDC = 0
        eCharDACOutputRamp = 1
    End Enum

    Public Enum NAStates
        naOff = 0
        naOn = 1
    End Enum

    Public Enum NAGPIBMode
        NA_TALKER_LISTENER = 0
        NA_CONTROLLER = 1
    End Enum

    Public Enum NAEventID
        NA_EVENT_MEAS_TRIGGER_ACTIVE = 1
        NA_EVENT_MEAS_TRIGGER_ABORTED = 2
        NA_EVENT_MEAS_SWEEP_DONE = 3
        NA_EVENT_SOURCE_UNLEVELED = 101
    End Enum

    Public Enum NAEventCategory
        NA_EVENT_HARDWARE = 1
    End Enum

    Public Enum NASweepTypes
        NA_SWEEP_LINEAR_FREQ = 0
        NA_SWEEP_CW = 1
    End Enum

    Public Enum NATriggerMode
        NA_TRIGGER_ONCE_PER_POINT = 1
    End Enum

    Public Enum NADataStore
        NA_MEAS_DATA_FORMATTED = 0
    End Enum

    Public Enum NARearPanelIOLogic
        naRearPanelNormalPosLogic = 0
    End Enum

    Public Enum NAPortMode
        naPortModeWriteOnly = 0
    End Enum

    Public Interface IArrayTransfer
        ''' <summary>
        ''' Writes numValues formatted values into consecutive Singles starting at firstValue.
        ''' </summary>
        Sub getScalar(ByVal location As NADataStore, ByVal format As NADataFormat, ByRef numValues As Integer, ByRef firstValue As Single)
    End Interface

    Public Interface IHWAuxIO2
        ReadOnly Property FootSwitch As Boolean
        WriteOnly Property PortCData As Integer
        WriteOnly Property PortCLogic As NARearPanelIOLogic
        WriteOnly Property PortCMode As NAPortMode
    End Interface

    Public Class Application
        Public Event OnChannelEvent(ByVal eventID As Object, ByVal channelNumber As Object)
        Public Event OnHardwareEvent(ByVal eventID As Object)

        Private ReadOnly m_AuxIO As New HWAuxIO
        Private ReadOnly m_AllowedEvents As New HashSet(Of NAEventID)
        Private m_AllowAll As Boolean
        Private m_HardwareEvents As Boolean

        Public ReadOnly Property Channels As New IChannels(Me)
        Public ReadOnly Property Measurements As New IMeasurements
        Public ReadOnly Property ScpiStringParser As New IScpiStringParser
        Public Property TriggerType As NATriggerType
        Public Property TriggerSignal As NATriggerSignal
        Public Property Visible As Boolean
        Public Property GPIBMode As NAGPIBMode
        Public Property VelocityFactor As Double = 1

        Public ReadOnly Property IDString As String
            Get
                ' This stub always returns the same identification string. A real analyzer instead
                ' reports its own manufacturer, model, serial number and firmware revision.
                Return "Agilent Technologies,N5230A,MY00000004,A.07.50.67"
            End Get
        End Property

        Public ReadOnly Property Channel(ByVal index As Integer) As IChannel
            Get
                Return Channels.Item(index)
            End Get
        End Property

        Public Function GetAuxIO() As HWAuxIO
            Return m_AuxIO
        End Function

        Public ReadOnly Property MessageText(ByVal eventID As Integer) As String
            Get
                Return CType(eventID, NAEventID).ToString()
            End Get
        End Property

        ''' <summary>
        ''' Through Reset, this preset deletes every channel and measurement and leaves none behind.
        ''' A real analyzer's preset ends with a default channel and measurement in place.
        ''' </summary>
        Public Sub Preset()
            Reset()
            TriggerType = NATriggerType.naTriggerTypeGlobal
            TriggerSignal = NATriggerSignal.naTriggerInternal
        End Sub

        ''' <summary>
        ''' Deletes every measurement and channel, so measurement numbers start again at 1.
        ''' </summary>
        Public Sub Reset()
            Measurements.Clear()
            Channels.Clear()
        End Sub

        ''' <summary>
        ''' This stub only turns off event reporting and keeps the object usable. In the real
        ''' library, Quit closes the network analyzer application.
        ''' </summary>
        Public Sub Quit()
            DisallowAllEvents()
        End Sub

        Public Sub AllowAllEvents()
            m_AllowAll = True
        End Sub

        Public Sub DisallowAllEvents()
            m_AllowAll = False
            m_HardwareEvents = False
            m_AllowedEvents.Clear()
        End Sub

        Public Sub AllowEventMessage(ByVal eventID As NAEventID, ByVal bAllow As Boolean)
            If bAllow Then m_AllowedEvents.Add(eventID) Else m_AllowedEvents.Remove(eventID)
        End Sub

        Public Sub AllowEventCategory(ByVal category As NAEventCategory, ByVal bAllow As Boolean)
            m_HardwareEvents = bAllow
        End Sub

        ''' <summary>
        ''' This stub never uses sourcePort or window, and it only stores the parameter without
        ''' reading it. A real analyzer uses these arguments to set up the measured parameter and to
        ''' place the trace in the given window.
        ''' </summary>
        Public Sub CreateMeasurement(ByVal channelNumber As Integer, ByVal parameter As String, ByVal sourcePort As Integer, ByVal window As Integer)
            Dim oChannel As IChannel = Channels.Item(channelNumber)
            Measurements.Add(New IMeasurement(Me, channelNumber, parameter))
        End Sub

        Public Sub ManualTrigger(ByVal bWait As Boolean, ByVal dTimeout As Double)
            For Each oChannel As IChannel In Channels.All
                oChannel.Single(bWait)
            Next
        End Sub

        Friend Sub SweepDone(ByVal iChannel As Integer)
            ' In this stub, any single allowed event ID lets the sweep-done event through,
            ' whichever ID it was. A real analyzer raises a channel event only when that
            ' particular event has been allowed.
            If m_AllowAll Or m_AllowedEvents.Count > 0 Then RaiseEvent OnChannelEvent(NAEventID.NA_EVENT_MEAS_SWEEP_DONE, iChannel)
        End Sub

        Friend Sub HardwareError(ByVal eventID As NAEventID)
            If m_AllowAll Or m_HardwareEvents Then RaiseEvent OnHardwareEvent(eventID)
        End Sub
    End Class

    Public Class ApplicationClass
        Inherits Application
    End Class

    Public Class IScpiStringParser
        ''' <summary>
        ''' Answers the self-test query, which always passes.
        ''' </summary>
        Public Function Parse(ByVal command As String) As String
            ' Only the self-test query gets an answer here; every other command returns an empty
            ' string and changes nothing. The real parser sends any SCPI command to the analyzer
            ' and returns the analyzer's reply.
            If command.Trim().ToUpperInvariant() = "*TST?" Then Return "+0" & ControlChars.Lf
            Return ""
        End Function
    End Class

    Public Class IChannels
        Private ReadOnly m_Application As Application
        Private ReadOnly m_Channels As New SortedDictionary(Of Integer, IChannel)

        Friend Sub New(ByVal oApplication As Application)
            m_Application = oApplication
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                SyncLock m_Channels
                    Return m_Channels.Count
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' A channel exists from its first use.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal index As Integer) As IChannel
            Get
                SyncLock m_Channels
                    If Not m_Channels.ContainsKey(index) Then m_Channels(index) = New IChannel(m_Application, index)
                    Return m_Channels(index)
                End SyncLock
            End Get
        End Property

        Friend ReadOnly Property All As List(Of IChannel)
            Get
                SyncLock m_Channels
                    Return New List(Of IChannel)(m_Channels.Values)
                End SyncLock
            End Get
        End Property

        Friend Sub Clear()
            SyncLock m_Channels
                m_Channels.Clear()
            End SyncLock
        End Sub
    End Class

    Public Class IChannel
        Private ReadOnly m_Application As Application
        Private ReadOnly m_Number As Integer
        Private ReadOnly m_TestPortPower(2) As Double
        Private m_SweepTime As Double

        Public Property SweepType As NASweepTypes = NASweepTypes.NA_SWEEP_CW
        Public Property CWFrequency As Double = 1000000000.0
        Public Property NumberOfPoints As Integer = 201
        Public Property IFBandwidth As Double = 35000
        Public Property AveragingFactor As Integer = 1
        Public Property Averaging As Boolean
        Public Property CouplePorts As NAStates
        Public Property TriggerMode As NATriggerMode
        Public Property StartFrequency As Double = 10000000.0
        Public Property StopFrequency As Double = 20000000000.0
        ''' <summary>
        ''' True while the channel sweeps continuously, on the trigger signal in force.
        ''' </summary>
        Friend Property IsContinuous As Boolean

        Friend Sub New(ByVal oApplication As Application, ByVal iNumber As Integer)
            m_Application = oApplication
            m_Number = iNumber
        End Sub

        ''' <summary>
        ''' In seconds; 0 selects the automatic time of one point per IF bandwidth period.
        ''' </summary>
        Public Property SweepTime As Double
            Get
                If m_SweepTime > 0 Then Return m_SweepTime
                Return NumberOfPoints / IFBandwidth
            End Get
            Set(ByVal Value As Double)
                m_SweepTime = Value
            End Set
        End Property

        ''' <summary>
        ''' How long a sweep really takes, in seconds: sweeps of 801 and 1601 points run longer than
        ''' the set sweep time by a fraction of it that depends on that time (the fitted error that
        ''' the swept test's time axis corrects for); other point counts take the set time.
        ''' </summary>
        Friend ReadOnly Property SweepDuration As Double
            Get
                Dim dTime As Double = SweepTime
                Dim dError As Double = 0
                If NumberOfPoints = 801 Then
                    If dTime >= 3.2 Then
                        dError = -0.1749 * dTime ^ -1.3602
                    ElseIf dTime >= 0.65 Then
                        dError = -0.1 / dTime
                    End If
                ElseIf NumberOfPoints = 1601 Then
                    Select Case dTime
                        Case Is < 1.3 : dError = -0.054 * dTime ^ 2 + 0.1076 * dTime - 0.0558
                        Case Is < 14.75 : dError = -0.1976 * dTime ^ -0.9958
                        Case Is <= 51 : dError = -0.4756 * dTime ^ -1.2824
                        Case Is < 73.75 : dError = -0.0004 * dTime + 0.023
                        Case Is <= 110 : dError = 0.0002 * dTime - 0.0274
                        Case Else : dError = -0.4756 * dTime ^ -1.2824
                    End Select
                End If
                Return dTime * (1 - dError)
            End Get
        End Property

        ''' <summary>
        ''' The source power in dBm; above the bench's leveled maximum the source reports unleveled.
        ''' </summary>
        Public Property TestPortPower(ByVal port As Integer) As Double
            Get
                Return m_TestPortPower(port)
            End Get
            Set(ByVal Value As Double)
                m_TestPortPower(port) = Value
                If Value > Bench.Setting("SourceMaxLeveledPower") Then m_Application.HardwareError(NAEventID.NA_EVENT_SOURCE_UNLEVELED)
            End Set
        End Property

        Public Sub [Single](ByVal bBlock As Boolean)
            IsContinuous = False
            For Each oMeasurement As IMeasurement In m_Application.Measurements.OnChannel(m_Number)
                oMeasurement.Acquire()
            Next
            m_Application.SweepDone(m_Number)
        End Sub

        ''' <summary>
        ''' This stub ignores count and always takes exactly one sweep. A real analyzer sweeps the
        ''' requested number of groups before holding.
        ''' </summary>
        Public Sub NumberOfGroups(ByVal count As Integer, ByVal bBlock As Boolean)
            [Single](bBlock)
        End Sub

        Public Sub Continuous()
            IsContinuous = True
        End Sub

        Public Sub Hold(ByVal bWait As Boolean)
            IsContinuous = False
        End Sub

        Public Sub Abort(ByVal bWait As Boolean)
            IsContinuous = False
        End Sub
    End Class

    Public Class IMeasurements
        Private ReadOnly m_Measurements As New List(Of IMeasurement)

        Public ReadOnly Property Count As Integer
            Get
                SyncLock m_Measurements
                    Return m_Measurements.Count
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Measurements are numbered from 1 in the order they were created.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal index As Integer) As IMeasurement
            Get
                SyncLock m_Measurements
                    Return m_Measurements(index - 1)
                End SyncLock
            End Get
        End Property

        Friend Function OnChannel(ByVal iChannel As Integer) As List(Of IMeasurement)
            SyncLock m_Measurements
                Return m_Measurements.FindAll(Function(m) m.channelNumber = iChannel)
            End SyncLock
        End Function

        Friend Sub Add(ByVal oMeasurement As IMeasurement)
            SyncLock m_Measurements
                m_Measurements.Add(oMeasurement)
            End SyncLock
        End Sub

        Friend Sub Clear()
            SyncLock m_Measurements
                m_Measurements.Clear()
            End SyncLock
        End Sub
    End Class

    Public Class IMeasurement
        Implements IArrayTransfer

        ''' <summary>
        ''' The polarization scanner covers its range this many times during one trace.
        ''' </summary>
        Private Const SCANS_PER_TRACE As Integer = 3

        Private ReadOnly m_Application As Application
        Private ReadOnly m_Channel As Integer
        Private m_PhaseRaw As Double()
        Private m_LogMag As Double()

        Public Property Format As NADataFormat = NADataFormat.naDataFormat_LogMag
        Public Property PhaseOffset As Double
        Public Property ShowStatistics As Boolean
        Public Property ElectricalDelay As Double
        Public Property InterpolateCorrection As Boolean
        Public Property Smoothing As Boolean
        Public Property SmoothingAperture As Double
        Public ReadOnly Property Trace As New ITrace

        Friend Sub New(ByVal oApplication As Application, ByVal iChannel As Integer, ByVal sParameter As String)
            m_Application = oApplication
            m_Channel = iChannel
        End Sub

        Public ReadOnly Property channelNumber As Integer
            Get
                Return m_Channel
            End Get
        End Property

        ''' <summary>
        ''' Both receivers see the bench's one device, so the receiver a measurement reads does not
        ''' change its readings.
        ''' </summary>
        Public Sub ChangeParameter(ByVal parameter As String, ByVal sourcePort As Integer)
        End Sub

        ''' <summary>
        ''' Takes one trace starting now.
        ''' </summary>
        Friend Sub Acquire()
            Measure(Bench.Now())
        End Sub

        Private Sub Measure(ByVal dStart As Double)
            Dim oChannel As IChannel = m_Application.Channels.Item(m_Channel)
            Dim iPoints As Integer = oChannel.NumberOfPoints
            Dim dStep As Double = If(iPoints > 1, oChannel.SweepDuration / (iPoints - 1), 0)
            Dim adPhase(iPoints - 1), adLogMag(iPoints - 1) As Double
            For k As Integer = 0 To iPoints - 1
                Dim dTime As Double = dStart + k * dStep
                Dim dWavelength As Double = Bench.Laser.EmittedWavelength(dTime)
                Dim dPolarization As Double = 0
                If Bench.ScannerRunning Then
                    Dim dScan As Double = SCANS_PER_TRACE * k / Math.Max(iPoints - 1, 1)
                    dPolarization = 4 * Math.Abs(dScan - Math.Floor(dScan) - 0.5) - 1
                End If
                Dim dDelay As Double = Bench.DutDelay(dWavelength, dTime) + Bench.Setting("DutDGD") / 2 * dPolarization * 0.000000000001
                Dim dPower As Double = Bench.DetectedPower(dWavelength) + Bench.Setting("DutPDL") / 2 * dPolarization
                Dim dNoiseScale As Double = 10 ^ (-dPower / 20)
                adPhase(k) = -360 * oChannel.CWFrequency * dDelay + Bench.Setting("ReceiverPhaseSlope") * dPower + _
                    Bench.Noise(Bench.Setting("PhaseNoise") * dNoiseScale)
                adLogMag(k) = 2 * dPower + Bench.ModulatorResponse() + Bench.Noise(2 * Bench.Setting("GainNoise") * dNoiseScale)
            Next
            m_PhaseRaw = adPhase
            m_LogMag = adLogMag
        End Sub

        ''' <summary>
        ''' The trace in a format: the held sweep, or, on a continuously sweeping channel, the
        ''' sweep that the laser's trigger started on the external trigger, or that starts now.
        ''' </summary>
        Friend Function Values(ByVal eFormat As NADataFormat) As Double()
            Dim oChannel As IChannel = m_Application.Channels.Item(m_Channel)
            If oChannel.IsContinuous Or m_PhaseRaw Is Nothing Then
                Dim dTrigger As Double = Bench.Laser.TriggerTime
                Measure(If(m_Application.TriggerSignal = NATriggerSignal.naTriggerExternalHigh And Not Double.IsNaN(dTrigger), dTrigger, Bench.Now()))
            End If
            If eFormat = NADataFormat.naDataFormat_LogMag Then Return m_LogMag
            Dim adPhase(m_PhaseRaw.GetUpperBound(0)) As Double
            For k As Integer = 0 To adPhase.GetUpperBound(0)
                Dim dPhase As Double = m_PhaseRaw(k) - PhaseOffset
                adPhase(k) = dPhase - 360 * Math.Floor((dPhase + 180) / 360)
            Next
            Return adPhase
        End Function

        Public ReadOnly Property Mean As Double
            Get
                Return Values(Format).Average()
            End Get
        End Property

        Public ReadOnly Property StandardDeviation As Double
            Get
                Dim adValues As Double() = Values(Format)
                Dim dMean As Double = adValues.Average()
                Return Math.Sqrt(adValues.Sum(Function(d) (d - dMean) ^ 2) / adValues.Length)
            End Get
        End Property

        Public ReadOnly Property PeakToPeak As Double
            Get
                Dim adValues As Double() = Values(Format)
                Return adValues.Max() - adValues.Min()
            End Get
        End Property

        Public Sub GetTraceStatistics(ByRef peakToPeak As Double, ByRef mean As Double, ByRef stdDev As Double)
            peakToPeak = Me.PeakToPeak
            mean = Me.Mean
            stdDev = StandardDeviation
        End Sub

        Public ReadOnly Property marker(ByVal index As Integer) As IMarker
            Get
                ' In this stub, every call ignores the index and returns a fresh marker at point
                ' 0. So a SearchMax on one returned marker does not move the marker that a later
                ' call returns. On a real analyzer, each marker number refers to one persistent
                ' marker whose position stays where it was set.
                Return New IMarker(Me)
            End Get
        End Property

        Public Function getData(ByVal location As NADataStore, ByVal format As NADataFormat) As Object
            Return Array.ConvertAll(Values(format), Function(d) CSng(d))
        End Function

        Public Sub getScalar(ByVal location As NADataStore, ByVal format As NADataFormat, ByRef numValues As Integer, ByRef firstValue As Single) Implements IArrayTransfer.getScalar
            Dim adValues As Double() = Values(format)
            For i As Integer = 0 To numValues - 1
                Store(Unsafe.Add(firstValue, i), CSng(adValues(i)))
            Next
        End Sub

        Private Shared Sub Store(ByRef target As Single, ByVal value As Single)
            target = value
        End Sub
    End Class

    Public Class ITrace
        Public Property ReferenceValue As Double
        Public Property YScale As Double

        ''' <summary>
        ''' This stub's AutoScale has an empty body and leaves ReferenceValue and YScale unchanged.
        ''' On a real analyzer it rescales the trace's display.
        ''' </summary>
        Public Sub AutoScale()
        End Sub
    End Class

    Public Class IMarker
        Private ReadOnly m_Measurement As IMeasurement
        Private m_Position As Integer

        Friend Sub New(ByVal oMeasurement As IMeasurement)
            m_Measurement = oMeasurement
        End Sub

        Public Sub SearchMax()
            Dim adValues As Double() = m_Measurement.Values(m_Measurement.Format)
            m_Position = Array.IndexOf(adValues, adValues.Max())
        End Sub

        Public ReadOnly Property Value(ByVal format As NADataFormat) As Double
            Get
                Return m_Measurement.Values(format)(m_Position)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The aux I/O port: DAC outputs, and port C with the optical test set on it.
    ''' </summary>
    Public Class HWAuxIO
        Implements IHWAuxIO2

        Private ReadOnly m_TestSet As New TestSet
        Private ReadOnly m_OutputVoltageMode(2) As NAOutputVoltageMode

        Public Property OutputVoltage(ByVal dac As Integer) As Double
            Get
                Return Bench.DacVoltage(dac)
            End Get
            Set(ByVal Value As Double)
                Bench.SetDacVoltage(dac, Value)
            End Set
        End Property

        Public Property OutputVoltageMode(ByVal dac As Integer) As NAOutputVoltageMode
            Get
                Return m_OutputVoltageMode(dac)
            End Get
            Set(ByVal Value As NAOutputVoltageMode)
                m_OutputVoltageMode(dac) = Value
            End Set
        End Property

        Public ReadOnly Property FootSwitch As Boolean Implements IHWAuxIO2.FootSwitch
            Get
                Return m_TestSet.FootSwitch
            End Get
        End Property

        Public WriteOnly Property PortCData As Integer Implements IHWAuxIO2.PortCData
            Set(ByVal Value As Integer)
                m_TestSet.Write(Value)
            End Set
        End Property

        ''' <summary>
        ''' This stub discards the values written to PortCLogic here and to PortCMode below, and
        ''' port C behaves the same whatever they are. On a real analyzer, these properties set port
        ''' C's logic polarity and its read or write direction.
        ''' </summary>
        Public WriteOnly Property PortCLogic As NARearPanelIOLogic Implements IHWAuxIO2.PortCLogic
            Set(ByVal Value As NARearPanelIOLogic)
            End Set
        End Property

        Public WriteOnly Property PortCMode As NAPortMode Implements IHWAuxIO2.PortCMode
            Set(ByVal Value As NAPortMode)
            End Set
        End Property
    End Class

End Namespace
