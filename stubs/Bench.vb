Option Strict On
Option Explicit On

Imports System.Globalization

Namespace Stubs

    ''' <summary>
    ''' Stand-in: the optical bench behind the instrument stand-ins. It holds the bench's settings
    ''' (bench.ini in the program's folder, or the file that ELDALOR_BENCH names), the state the
    ''' drivers set (laser wavelength, power and sweep, analyzer DAC voltages, the test set's
    ''' polarization scanner), and the device under test's response, from which every reading is
    ''' computed.
    ''' </summary>
    Public Module Bench

        Public Const SPEED_OF_LIGHT As Double = 299792458.0

        Private ReadOnly m_Settings As Dictionary(Of String, Double) = LoadSettings()
        Private ReadOnly m_Clock As Stopwatch = Stopwatch.StartNew()
        Private ReadOnly m_Random As New Random()
        Private ReadOnly m_DacVoltage(2) As Double

        Friend ReadOnly Laser As New TunableLaser
        Friend ReadOnly Wavemeter As New WavelengthMeter
        ''' <summary>
        ''' True while the test set's polarization scanner runs.
        ''' </summary>
        Friend Property ScannerRunning As Boolean

        ''' <summary>
        ''' A setting of the bench, by its name in the settings file.
        ''' </summary>
        Public Function Setting(ByVal sName As String) As Double
            Return m_Settings(sName)
        End Function

        Public ReadOnly Property LaserOutputOn As Boolean
            Get
                Return Laser.OutputOn
            End Get
        End Property

        Public ReadOnly Property DacVoltage(ByVal iDac As Integer) As Double
            Get
                Return m_DacVoltage(iDac)
            End Get
        End Property

        Friend Sub SetDacVoltage(ByVal iDac As Integer, ByVal dVolts As Double)
            m_DacVoltage(iDac) = dVolts
        End Sub

        ''' <summary>
        ''' Seconds since the bench started; every time-dependent reading uses this clock.
        ''' </summary>
        Friend Function Now() As Double
            Return m_Clock.Elapsed.TotalSeconds
        End Function

        ''' <summary>
        ''' The device's group delay in seconds at a wavelength in nm and a bench time.
        ''' </summary>
        Friend Function DutDelay(ByVal dWavelength As Double, ByVal dTime As Double) As Double
            Dim dOffset As Double = dWavelength - Setting("DutReferenceWavelength")
            Return Setting("DutLength") * Setting("DutGroupIndex") / SPEED_OF_LIGHT + _
                (Setting("DutDispersion") * dOffset + Setting("DutDispersionSlope") * dOffset * dOffset / 2 + _
                 Setting("DutDrift") * dTime / 60) * 0.000000000001
        End Function

        ''' <summary>
        ''' The optical power in dBm that reaches a receiver through the device.
        ''' </summary>
        Friend Function DetectedPower(ByVal dWavelength As Double) As Double
            Return Laser.OutputPower - Setting("DutLoss") - _
                Setting("DutLossSlope") * (dWavelength - Setting("DutReferenceWavelength"))
        End Function

        ''' <summary>
        ''' The modulator's response in electrical dB at DAC1's voltage: 0 at its peak bias.
        ''' </summary>
        Friend Function ModulatorResponse() As Double
            Return -Setting("ModulatorCurvature") * (m_DacVoltage(1) - Setting("ModulatorPeakBias")) ^ 2
        End Function

        ''' <summary>
        ''' A normally distributed sample with the given standard deviation.
        ''' </summary>
        Friend Function Noise(ByVal dSigma As Double) As Double
            SyncLock m_Random
                Return dSigma * Math.Sqrt(-2 * Math.Log(1 - m_Random.NextDouble())) * Math.Cos(2 * Math.PI * m_Random.NextDouble())
            End SyncLock
        End Function

        Private Function LoadSettings() As Dictionary(Of String, Double)
            Dim sPath As String = Environment.GetEnvironmentVariable("ELDALOR_BENCH")
            If String.IsNullOrEmpty(sPath) Then
                sPath = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "bench.ini")
            End If
            Dim oSettings As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)
            For Each sLine As String In IO.File.ReadAllLines(sPath)
                Dim sEntry As String = sLine.Split("#"c)(0)
                Dim iEquals As Integer = sEntry.IndexOf("="c)
                If iEquals > 0 Then
                    oSettings(sEntry.Substring(0, iEquals).Trim()) = Double.Parse(sEntry.Substring(iEquals + 1).Trim(), CultureInfo.InvariantCulture)
                End If
            Next
            Return oSettings
        End Function

    End Module

End Namespace
