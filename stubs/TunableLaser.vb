Option Strict On
Option Explicit On

Imports System.Text

Namespace Stubs

    ''' <summary>
    ''' Stand-in: the tunable laser mainframe and module at GPIB0::20, a device. It answers the
    ''' commands the laser drivers send and keeps its settings between them. It emits the set
    ''' wavelength plus the bench's wavelength error; in a triggered sweep it tunes from the sweep
    ''' start at the sweep speed and logs its wavelength every virtual trigger step. Its wavelength
    ''' reference drifts with temperature until an auto-zero resets it.
    ''' </summary>
    Friend Class TunableLaser
        Inherits ScpiInstrument

        Private Const ROOM_TEMPERATURE As Double = 25

        Private m_Wavelength As Double = 1550
        Private m_Power As Double
        Private m_Attenuation As Double
        Private m_AttenuationAuto As Boolean = True
        Private m_OutputOn As Boolean
        Private m_SweepStart As Double = 1550
        Private m_SweepStop As Double = 1550
        Private m_SweepSpeed As Double = 40
        Private m_VTrigStep As Double = 1
        Private m_SampleTime As Double = 0.0001
        Private m_SweepArmed As Boolean
        Private m_SweepFlag As Integer
        Private m_TriggerTime As Double = Double.NaN
        Private m_ZeroTime As Double
        Private m_ZeroEnd As Double

        Protected Overrides ReadOnly Property Identity As String
            Get
                Return "Agilent Technologies,8164B,DE00000001,V5.25(72637)"
            End Get
        End Property

        Protected Overrides ReadOnly Property BusyUntil As Double
            Get
                Return m_ZeroEnd
            End Get
        End Property

        Public ReadOnly Property OutputOn As Boolean
            Get
                Return m_OutputOn
            End Get
        End Property

        ''' <summary>
        ''' The optical output power in dBm; far below any receiver's floor while the output is off.
        ''' </summary>
        Public ReadOnly Property OutputPower As Double
            Get
                If Not m_OutputOn Then Return -100
                Return If(m_AttenuationAuto, m_Power, m_Power - m_Attenuation)
            End Get
        End Property

        ''' <summary>
        ''' The wavelength in nm emitted at a bench time.
        ''' </summary>
        Public Function EmittedWavelength(ByVal dTime As Double) As Double
            SyncLock Me
                Dim dWavelength As Double = m_Wavelength
                If m_SweepArmed And dTime >= m_TriggerTime Then
                    dWavelength = Math.Min(m_SweepStart + m_SweepSpeed * (dTime - m_TriggerTime), m_SweepStop)
                End If
                Return dWavelength + Bench.Setting("LaserWavelengthError")
            End SyncLock
        End Function

        ''' <summary>
        ''' The bench time at which the last triggered sweep started; NaN before any.
        ''' </summary>
        Public ReadOnly Property TriggerTime As Double
            Get
                Return m_TriggerTime
            End Get
        End Property

        Protected Overrides Sub Reset()
            m_Wavelength = 1550
            m_Power = 0
            m_Attenuation = 0
            m_AttenuationAuto = True
            m_OutputOn = False
            m_SweepArmed = False
        End Sub

        Protected Overrides Sub Execute(ByVal sHeader As String, ByVal sArgument As String)
            Select Case sHeader
                Case "SLOT:IDN?" : Reply("Agilent Technologies,81640A,DE00000002,V4.07(38)")
                Case "LOCK?" : Reply("0")
                Case "WAV" : m_Wavelength = Number(sArgument)
                Case "WAV?" : Reply(Scientific(EmittedWavelength(Bench.Now()) * 0.000000001))
                Case "WAV:SWE:STAR?"
                    Reply(Scientific(Bench.Setting("LaserMinWavelength") * 0.000000001))
                Case "WAV:SWE:STOP?"
                    Reply(Scientific(Bench.Setting("LaserMaxWavelength") * 0.000000001))
                Case "WAV:SWE:PMAX?" : Reply(Scientific(10 ^ ((Bench.Setting("LaserMaxPower") - 30) / 10)))
                Case "WAV:SWE:STAR" : m_SweepStart = Number(sArgument)
                Case "WAV:SWE:STOP" : m_SweepStop = Number(sArgument)
                Case "WAV:SWE:SPE" : m_SweepSpeed = Number(sArgument)
                Case "WAV:SWE:STAT"
                    m_SweepArmed = sArgument.Trim() = "1"
                    m_TriggerTime = Double.NaN
                    If m_SweepArmed And m_SweepFlag Mod 2 = 0 Then m_SweepFlag += 1
                Case "TRIG"
                    If m_SweepArmed Then m_TriggerTime = Bench.Now()
                Case "POW" : m_Power = Math.Min(Number(sArgument), Bench.Setting("LaserMaxPower"))
                Case "POW?" : Reply(Scientific(m_Power))
                Case "POW:ATT" : m_Attenuation = Math.Min(Math.Max(Number(sArgument), Bench.Setting("LaserMinAttenuation")), Bench.Setting("LaserMaxAttenuation"))
                Case "POW:ATT?"
                    Select Case sArgument.Trim().ToUpperInvariant()
                        Case "MIN" : Reply(Scientific(Bench.Setting("LaserMinAttenuation")))
                        Case "MAX" : Reply(Scientific(Bench.Setting("LaserMaxAttenuation")))
                        Case Else : Reply(Scientific(m_Attenuation))
                    End Select
                Case "POW:ATT:AUTO" : m_AttenuationAuto = sArgument.Trim() = "1"
                Case "OUTP:STAT" : m_OutputOn = sArgument.Trim() = "1"
                Case "OUTP:STAT?" : Reply(If(m_OutputOn, "1", "0"))
                Case "WAV:CORR:ZERO:TEMP:ACT?" : Reply(Scientific(Temperature(Bench.Now())))
                Case "WAV:CORR:ZERO:TEMP:LAST?" : Reply(Scientific(Temperature(m_ZeroTime)))
                Case "WAV:CORR:ZERO:TEMP:DIFF?" : Reply(Scientific(Bench.Setting("LaserZeroWindow")))
                Case "WAV:CORR:ZERO:AUTO"
                    m_ZeroEnd = Bench.Now() + Bench.Setting("LaserZeroTime")
                    m_ZeroTime = m_ZeroEnd
                Case "SPEC:PASS:RUN" : RunSpecial(sArgument)
                Case "SPEC:PASS:RUN?" : Reply(Chr(34) & QuerySpecial(sArgument) & Chr(34))
                Case "SPEC:PASS:DSPR?" : Reply(LoggedWavelengths(CInt(Number(sArgument.Split(","c)(2)))))
            End Select
        End Sub

        ''' <summary>
        ''' The temperature of the wavelength reference at a bench time.
        ''' </summary>
        Private Function Temperature(ByVal dTime As Double) As Double
            Return ROOM_TEMPERATURE + Bench.Setting("LaserTemperatureDrift") * dTime / 60
        End Function

        Private Sub RunSpecial(ByVal sArgument As String)
            Dim sCommand As String = sArgument.Trim("'"c, " "c)
            If sCommand.StartsWith("SW_VTRIG_STEP_SET") Then m_VTrigStep = Number(sCommand)
            If sCommand.StartsWith("SW_SAMPLE_TIME_SET") Then m_SampleTime = Number(sCommand)
        End Sub

        Private Function QuerySpecial(ByVal sArgument As String) As String
            Select Case sArgument.Trim("'"c, " "c)
                Case "SW_VTRIG_STEP_GET" : Return m_VTrigStep.ToString(Globalization.CultureInfo.InvariantCulture)
                Case "SW_SAMPLE_TIME_GET" : Return m_SampleTime.ToString(Globalization.CultureInfo.InvariantCulture)
                Case "SW_VTRIG_NUM_GET" : Return LoggedPointCount().ToString()
                Case "SW_SPEED" : Return Scientific(m_SweepSpeed * 0.000000001)
                Case "SW_FLAG"
                    ' The flag counts up once more when a triggered sweep has reached its stop.
                    If m_SweepFlag Mod 2 = 1 AndAlso Bench.Now() >= m_TriggerTime + (m_SweepStop - m_SweepStart) / m_SweepSpeed Then
                        m_SweepFlag += 1
                    End If
                    Return m_SweepFlag.ToString()
            End Select
            Return ""
        End Function

        Private Function LoggedPointCount() As Integer
            Return CInt(Math.Round((m_SweepStop - m_SweepStart) / (m_VTrigStep * 0.0001))) + 1
        End Function

        ''' <summary>
        ''' The logged wavelengths of the last sweep as a definite-length block: per point the
        ''' count (wavelength - 1000 nm) / 0.1 pm as a big-endian unsigned 32-bit number, one
        ''' character per byte.
        ''' </summary>
        Private Function LoggedWavelengths(ByVal iPoints As Integer) As String
            Dim oBlock As New StringBuilder
            For j As Integer = 0 To iPoints - 1
                Dim dWavelength As Double = EmittedWavelength(m_TriggerTime + j * m_VTrigStep * 0.0001 / m_SweepSpeed)
                Dim lCount As Long = CLng(Math.Round((dWavelength - 1000) * 10000))
                For iShift As Integer = 24 To 0 Step -8
                    oBlock.Append(ChrW(CInt((lCount >> iShift) And &HFF)))
                Next
            Next
            Dim sLength As String = oBlock.Length.ToString()
            Return "#" & sLength.Length.ToString() & sLength & oBlock.ToString()
        End Function

    End Class

End Namespace
