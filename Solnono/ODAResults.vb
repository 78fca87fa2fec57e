Option Strict On
Option Explicit On

Imports Agilent.RALVITRA.Solnono.InstrumentObjects.ODACommon

Namespace InstrumentObjects

    ''' <summary>
    ''' A measurement document: its settings and the results the engine fills.
    ''' </summary>
    Public Class ODAMeasure
        Public ReadOnly Property Settings As New ODASettings
        Public ReadOnly Property Results As New ODAMeasResults
        Public ReadOnly Property Configuration As New ODAConfiguration
    End Class

    Public Class ODAConfiguration
        Public Property EnableLowPowerWarnings As Boolean = True
    End Class

    ''' <summary>
    ''' A normalization document: the reference results and the calibration values that later
    ''' measurements apply, with a copy of the measurement settings in force when it was taken.
    ''' </summary>
    Public Class ODANormal
        Private m_MeasSettingsCopy As New ODASettings

        Public ReadOnly Property Results As New ODANormResults
        Public ReadOnly Property ModBiasVoltage As New ODAScalarResult
        Public ReadOnly Property WavelengthOffset As New ODAScalarResult
        Public ReadOnly Property Factory As New ODAFactory
        Public Property PDAEnabled As Boolean
        Public Property CustomNormalizationRange As Boolean
        Public Property XStart As Double = 1510
        Public Property XStop As Double = 1640
        Public Property IncrementSteppedMode As Double = 0.5
        Public Property TracePointsSweptMode As ODAResolution.eTracePointsSweptMode = ODAResolution.eTracePointsSweptMode.eSweptPoints1601

        Public ReadOnly Property MeasSettingsCopy As ODASettings
            Get
                Return m_MeasSettingsCopy
            End Get
        End Property

        ''' <summary>
        ''' Keeps a copy of the settings, so later changes to them leave the copy as it was.
        ''' </summary>
        Public Sub SaveMeasurementCopy(ByVal oSettings As ODASettings)
            m_MeasSettingsCopy = oSettings.Copy()
        End Sub
    End Class

    Public Class ODAFactory
        ''' <summary>
        ''' The keys of the custom settings in force.
        ''' </summary>
        Public ReadOnly Property CustomSettingKeys As New List(Of String)
        ''' <summary>
        ''' The swept-mode wavelength margin in nm.
        ''' </summary>
        Public Property TLS_SWEPT_Margin As Double = 0.25

        Public Function UseCustomSettings(ByVal sKey As String) As Boolean
            Return CustomSettingKeys.Contains(sKey)
        End Function
    End Class

    ''' <summary>
    ''' One value such as the modulator bias in V or the wavelength offset in nm.
    ''' </summary>
    Public Class ODAScalarResult
        Public Property RawDataValue As Double
        Public Property Enabled As Boolean
    End Class

    ''' <summary>
    ''' One result trace over the wavelength axis.
    ''' </summary>
    Public Class ODAResultArray
        Public Property RawData As Double()
        Public Property Enabled As Boolean

        ''' <summary>
        ''' Allocates elements 0 to iUpperBound, each set to dFill.
        ''' </summary>
        Public Sub RedimRawData(ByVal dFill As Double, ByVal iUpperBound As Integer)
            Dim adData(iUpperBound) As Double
            For i As Integer = 0 To iUpperBound
                adData(i) = dFill
            Next
            RawData = adData
        End Sub
    End Class

    ''' <summary>
    ''' The wavelength axis in nm and the settings that the results were taken with.
    ''' </summary>
    Public Class ODABaseResults
        Public Property XStart As Double
        Public Property XStop As Double
        Public Property XIncrement As Double
        Public Property TracePointsSweptMode As ODAResolution.eTracePointsSweptMode
        Public Property SamplesPerWavelengthStep As Integer
        ''' <summary>
        ''' In Hz; -1 when the frequency was chosen automatically.
        ''' </summary>
        Public Property RFModulationFrequency As Double
        Public Property IFBandwidth As ODASensitivity.eIFBandwidth
        Public Property TLSHighPower As Double
        Public Property DispersionMode As eDispersionMode
    End Class

    Public Class ODAMeasResults
        Inherits ODABaseResults
        Public ReadOnly Property Port1 As New ODAMeasPort
        Public ReadOnly Property Port2 As New ODAMeasPort
    End Class

    Public Class ODANormResults
        Inherits ODABaseResults
        Public ReadOnly Property Port1 As New ODANormPort
        Public ReadOnly Property Port2 As New ODANormPort
    End Class

    ''' <summary>
    ''' Gain in dB, GD and PMD in ps, CD in ps/nm, PDL in dB, and the fibre length in m.
    ''' </summary>
    Public Class ODAMeasPort
        Public ReadOnly Property Gain As New ODAResultArray
        Public ReadOnly Property GD As New ODAResultArray
        Public ReadOnly Property CD As New ODAResultArray
        Public ReadOnly Property PMD As New ODAResultArray
        Public ReadOnly Property PDL As New ODAResultArray
        Public Property FiberLengthResults As Double
    End Class

    Public Class ODANormPort
        Public ReadOnly Property Gain As New ODAResultArray
        Public ReadOnly Property GD As New ODAResultArray
        Public ReadOnly Property PDA As New ODAPdaTable
        Public Property Time As Date
        Public Property FiberLengthResults As Double

        ''' <summary>
        ''' Sets the reference traces to NaN and clears their time; bCalibration also clears the
        ''' PDA table and the fibre length.
        ''' </summary>
        Public Sub ClearResults(ByVal bCalibration As Boolean)
            For Each oTrace As ODAResultArray In New ODAResultArray() {Gain, GD}
                If Not IsNothing(oTrace.RawData) Then oTrace.RedimRawData(Double.NaN, oTrace.RawData.GetUpperBound(0))
            Next
            Time = Nothing
            If bCalibration Then
                PDA.Enabled = False
                PDA.PDAArray = Nothing
                FiberLengthResults = 0
            End If
        End Sub
    End Class

    ''' <summary>
    ''' The phase dynamic accuracy table of a port: per modulation frequency, the phase error and
    ''' noise against the measured gain.
    ''' </summary>
    Public Class ODAPdaTable
        ''' <summary>
        ''' Noise is looked up at element 39, so each frequency holds at least 40 elements.
        ''' </summary>
        Private Const MIN_ELEMENTS As Integer = 40

        Public Property Enabled As Boolean
        Public Property PDAArray As ODAPdaModFreqTable()

        Public Sub ReDimArray(ByVal iModFreqUpperBound As Integer, ByVal iAttenPoints As Integer)
            Dim aTable(iModFreqUpperBound) As ODAPdaModFreqTable
            For i As Integer = 0 To iModFreqUpperBound
                aTable(i) = New ODAPdaModFreqTable(Math.Max(iAttenPoints, MIN_ELEMENTS - 1))
            Next
            PDAArray = aTable
        End Sub
    End Class

    Public Class ODAPdaModFreqTable
        Public Property ModulationFrequency As Double
        Public ReadOnly Property PDAElements As ODAPdaDataElement()

        Public Sub New(ByVal iUpperBound As Integer)
            Dim aElements(iUpperBound) As ODAPdaDataElement
            For i As Integer = 0 To iUpperBound
                aElements(i) = New ODAPdaDataElement
            Next
            PDAElements = aElements
        End Sub
    End Class

    ''' <summary>
    ''' Gain in dB, phase in degrees and their noise.
    ''' </summary>
    Public Class ODAPdaDataElement
        Public Property Gain As Double
        Public Property Phase As Double
        Public Property SigmaGain As Double
        Public Property SigmaGD As Double
    End Class

End Namespace
