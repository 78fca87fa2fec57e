Option Strict On
Option Explicit On

Imports Agilent.RALVITRA.Solnono.InstrumentObjects.ODACommon

Namespace InstrumentObjects

    ''' <summary>
    ''' The settings of one measurement. A new instance holds plain working values that a host
    ''' changes before it triggers.
    ''' </summary>
    <Serializable()> _
    Public Class ODASettings
        ''' <summary>
        ''' All seven parameter groups are read-only and created with the instance, so a host edits
        ''' their members rather than replacing them. Every group class below is marked Serializable
        ''' because Copy serializes the whole object graph, and BinaryFormatter throws a
        ''' SerializationException on a field whose type is not serializable.
        ''' </summary>
        Public ReadOnly Property Resolution As New ODAResolution
        Public ReadOnly Property Sensitivity As New ODASensitivity
        Public ReadOnly Property TLSParams As New ODATLS
        Public ReadOnly Property XAxisParams As New ODAXAxis
        Public ReadOnly Property MWMParams As New ODAMWM
        Public ReadOnly Property Length As New ODALength
        Public ReadOnly Property TriggerModeParams As New ODATriggerMode
        ''' <summary>
        ''' The defaults are the stepped dispersion test on port 1 only (ePort1 = 1).
        ''' </summary>
        Public Property DispersionMode As eDispersionMode = eDispersionMode.eSTEPPED
        Public Property PortMode As ePortsEnabled = ePortsEnabled.ePort1

        ''' <summary>
        ''' A deep copy: no part of it is shared with this instance.
        ''' </summary>
        Friend Function Copy() As ODASettings
            ' Copy works by a binary round trip through memory: the settings and every nested
            ' object, including each ODAValidRange, are written out and read back as new
            ' instances. ODANormal.SaveMeasurementCopy relies on this, so later edits to the live
            ' settings leave its copy unchanged.
            Using oStream As New IO.MemoryStream
                Dim oFormatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
                oFormatter.Serialize(oStream, Me)
                ' Serialize leaves the stream positioned after the written data; without
                ' rewinding, Deserialize would find nothing to read and throw.
                oStream.Position = 0
                Return CType(oFormatter.Deserialize(oStream), ODASettings)
            End Using
        End Function
    End Class

    ''' <summary>
    ''' The limits and defaults of one setting.
    ''' </summary>
    <Serializable()> _
    Public Class ODAValidRange
        ''' <summary>
        ''' LimitMin and LimitMax are the inclusive bounds that ODAXAxis.Validate checks. The
        ''' constructor leaves StepRPG and StepButton at 0 unless a caller sets them.
        ''' </summary>
        Public Property LimitMin As Double
        Public Property LimitMax As Double
        Public Property StepRPG As Double
        Public Property StepButton As Double
        Public Property DefaultValue As Double

        ''' <summary>
        ''' The constructor does not compare the default with the limits.
        ''' </summary>
        Public Sub New(ByVal dLimitMin As Double, ByVal dLimitMax As Double, ByVal dDefaultValue As Double)
            LimitMin = dLimitMin
            LimitMax = dLimitMax
            DefaultValue = dDefaultValue
        End Sub
    End Class

    <Serializable()> _
    Public Class ODAResolution
        ''' <summary>
        ''' Each value is the number of trace points.
        ''' </summary>
        Public Enum eTracePointsSweptMode
            eSweptPoints801 = 801
            eSweptPoints1601 = 1601
        End Enum

        ''' <summary>
        ''' The range runs from 0.001 to 10, with 0.5 as the default. That default matches the
        ''' initial IncrementSteppedMode below and the 0.5 in ODANormal.
        ''' </summary>
        Public ReadOnly Property ValidIncrementSteppedMode As New ODAValidRange(0.001, 10, 0.5)
        Public Property IncrementSteppedMode As Double = 0.5
        ''' <summary>
        ''' The enum value is itself the point count, so CType(CInt("801"), ...) yields
        ''' eSweptPoints801. Any other integer also converts without an error but matches no named
        ''' member.
        ''' </summary>
        Public Property TracePointsSweptMode As eTracePointsSweptMode = eTracePointsSweptMode.eSweptPoints801
        Public Property AutoRFModulationFrequency As Boolean
        ''' <summary>
        ''' The frequency is in Hz, so 1000000000.0 is 1 GHz.
        ''' </summary>
        Public Property RFModulationFrequency As Double = 1000000000.0
    End Class

    <Serializable()> _
    Public Class ODASensitivity
        ''' <summary>
        ''' Each value is the bandwidth in Hz.
        ''' </summary>
        Public Enum eIFBandwidth
            ''' <summary>
            ''' The member values are the bandwidths in Hz, so a host can cast a typed number
            ''' straight to this enum; Program does this for --ifbw 1000.
            ''' </summary>
            e30Hz = 30
            e70Hz = 70
            e300Hz = 300
            e1kHz = 1000
            e2kHz = 2000
            e40kHz = 40000
        End Enum

        Public Property IFBandwidth As eIFBandwidth = eIFBandwidth.e1kHz
        Public Property RFPower As Double
        Public Property SamplesPerWavelengthStep As Integer = 21
        Public Property DynamicDriftReduction As Boolean
    End Class

    <Serializable()> _
    Public Class ODATLS
        ''' <summary>
        ''' The values equal the laser driver's output paths (high power 0, low SSE 1).
        ''' </summary>
        Public Enum eTLSPowerSelect
            ''' <summary>
            ''' These values select the laser's output path, and SetOutputPath is handed the
            ''' selection directly.
            ''' </summary>
            eHigh = 0
            eLow_SSE = 1
        End Enum

        ''' <summary>
        ''' The initial TLSHighPower (0) and TLSLowSSEPower (-10) equal the DefaultValue of these
        ''' two ranges.
        ''' </summary>
        Public ReadOnly Property ValidTLSHighPower As New ODAValidRange(-60, 5, 0)
        Public ReadOnly Property ValidTLSLowSSEPower As New ODAValidRange(-60, 0, -10)
        Public Property TLSPowerSelect As eTLSPowerSelect = eTLSPowerSelect.eHigh
        Public Property TLSHighPower As Double
        Public Property TLSLowSSEPower As Double = -10
        Public Property AttenuationOutput2 As Double = Double.NaN
    End Class

    ''' <summary>
    ''' The wavelength range in nm. A start or stop outside ValidXAxisStartStop is refused.
    ''' </summary>
    <Serializable()> _
    Public Class ODAXAxis
        ''' <summary>
        ''' The initial values 1545 and 1555 are assigned to the fields directly, so they bypass
        ''' Validate; both lie inside 1510 to 1640. Deserialization in Copy also restores the fields
        ''' without calling the setters.
        ''' </summary>
        Private m_XAxisStart As Double = 1545
        Private m_XAxisStop As Double = 1555

        ''' <summary>
        ''' The property is read-only, but the limits of the range it returns are writable. The
        ''' bounds that Validate enforces can therefore change at run time, and Program prints them
        ''' after UpdateReferences.
        ''' </summary>
        Public ReadOnly Property ValidXAxisStartStop As New ODAValidRange(1510, 1640, 1550)

        Public Property XAxisStart As Double
            Get
                Return m_XAxisStart
            End Get
            Set(ByVal Value As Double)
                ' If Validate throws, the assignment never runs and the field keeps its previous
                ' value. Each end is checked on its own; start and stop are not compared with each
                ' other.
                m_XAxisStart = Validate(Value)
            End Set
        End Property

        Public Property XAxisStop As Double
            Get
                Return m_XAxisStop
            End Get
            Set(ByVal Value As Double)
                m_XAxisStop = Validate(Value)
            End Set
        End Property

        Private Function Validate(ByVal dValue As Double) As Double
            ' Both bounds are inclusive: 1510 and 1640 pass, while 1509.9 or 1640.1 throws an
            ' ODAValidationException, which Program's Main reports as "refused".
            If dValue < ValidXAxisStartStop.LimitMin Or dValue > ValidXAxisStartStop.LimitMax Then
                Throw New ODAValidationException("Wavelength " & dValue.ToString & " nm is outside " & _
                    ValidXAxisStartStop.LimitMin.ToString & " to " & ValidXAxisStartStop.LimitMax.ToString & " nm.")
            End If
            Return dValue
        End Function
    End Class

    <Serializable()> _
    Public Class ODAMWM
        Public Property Enabled As Boolean
        Public Property Detected As Boolean
    End Class

    <Serializable()> _
    Public Class ODALength
        ''' <summary>
        ''' Program's --autolength option sets eAutomatic together with LengthBeforeEveryGDMeas.
        ''' </summary>
        Public Enum eLengthMode
            eManual
            eAutomatic
        End Enum

        Public Property LengthMode As eLengthMode = eLengthMode.eManual
        Public Property LengthBeforeEveryGDMeas As Boolean
        ''' <summary>
        ''' The group index of the fibre.
        ''' </summary>
        Public Property IndexOfRefraction As Double = 1.4682
    End Class

    <Serializable()> _
    Public Class ODATriggerMode
        ''' <summary>
        ''' Program's --continuous option switches this to eContinuous and also sets how many data
        ''' updates are allowed before it aborts.
        ''' </summary>
        Public Property TriggerType As eTriggerType = eTriggerType.eSingle
    End Class

End Namespace
