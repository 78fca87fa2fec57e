' Defines the abstract base that every test derives from, plus the per-port record a test fills
' with each new measurement point. A derived test is configured by Setup, started by Initiate (the
' shown subclass's Initiate only increments RunCount and picks its first state), and advanced by
' Run. Run hands back one structUpdateData per port by reference. Dispose releases whatever the
' test holds, and the public Abort flag changes how that cleanup treats partial results.
Imports Agilent.RALVITRA.Solnono.InstrumentObjects
Imports Agilent.RALVITRA.Solnono.InstrumentObjects.ODACommon

<Serializable()> _
Public MustInherit Class tstObject
    Implements IDisposable

    ''' <summary>
    ''' Abort is a plain public field any caller may set; the shown subclass reads it in Dispose to
    ''' disable and clear each enabled port's PDA results.
    ''' </summary>
    Public Abort As Boolean
    Public StatusMsg As StatusEntry

    Public MustOverride ReadOnly Property TestName() As String

    Public MustOverride Property TestType() As enumTestType

    Public MustOverride ReadOnly Property EstimatedTestTime() As System.TimeSpan

    Public MustOverride Property DemoMode() As Boolean

    Public MustOverride Property Repeat() As Boolean

    Public MustOverride Property RunCount() As Integer

    Public MustOverride Property Port() As enumTestPort

    Public MustOverride Sub Setup(ByVal Normalize As Boolean, ByRef CheckStatusMsg As Boolean)

    Public MustOverride Sub Initiate()

    ''' <summary>
    ''' NewData_P1 and NewData_P2 carry one record per port back to the caller. SleepInterval is
    ''' ByRef with a default of 10, so an implementation can change the value the caller sees.
    ''' </summary>
    Public MustOverride Function Run(ByRef NewData_P1 As structUpdateData, _
                                     ByRef NewData_P2 As structUpdateData, _
                                     ByRef CheckStatusMsg As Boolean, _
                                     Optional ByRef SleepInterval As Integer = 10) As Boolean

    ''' <summary>
    ''' Each test must release its own instruments here; the shown subclass releases its
    ''' laser-source thread protection in a Finally block and calls GC.SuppressFinalize.
    ''' </summary>
    Public MustOverride Sub Dispose() Implements IDisposable.Dispose

    Public Sub New()
    End Sub

    <Serializable()> _
    Public Class structGenericData
        Implements ICloneable

        ''' <summary>
        ''' bValid tells whether dData holds a real value; ClearAllData pairs False with NaN.
        ''' </summary>
        Public bValid As Boolean
        Public dData As Double

        Public Sub New()
        End Sub

        Public Function Clone() As Object Implements ICloneable.Clone
            Dim oClone As New structGenericData
            oClone.bValid = bValid
            oClone.dData = dData
            Return oClone
        End Function

    End Class

    <Serializable()> _
    Public Class structUpdateData
        Implements ICloneable

        Public iIndex As Integer
        Public bTimeEstimateReady As Boolean
        Public bLowPowerWarning As Boolean
        Public bGainStageSwitch As Boolean
        Public dGainStageSwitchWL As Double
        Public iGainStage As Integer
        Public Length As New structGenericData
        Public Gain As New structGenericData
        Public GD As New structGenericData
        Public CD As New structGenericData
        Public PMD As New structGenericData
        Public PDL As New structGenericData
        Public ModBias As New structGenericData
        Public PowerMonitor As New structGenericData
        Public DriftMonitor As New structGenericData
        Public AbsoluteGroupDelay As New structGenericData

        Public Sub New()
        End Sub

        ''' <summary>
        ''' True when any of seven measurement fields is valid. ModBias, PowerMonitor and
        ''' DriftMonitor are ignored here, so a record with only PowerMonitor valid returns False.
        ''' </summary>
        Public Function CheckForNewData() As Boolean
            Return Length.bValid Or Gain.bValid Or GD.bValid Or CD.bValid Or _
                PMD.bValid Or PDL.bValid Or AbsoluteGroupDelay.bValid
        End Function

        ''' <summary>
        ''' Needs both monitors valid, so PowerMonitor valid alone still gives False.
        ''' </summary>
        Public Function CheckForPowerAndDriftMonitorData() As Boolean
            Return PowerMonitor.bValid And DriftMonitor.bValid
        End Function

        ''' <summary>
        ''' Resets nine of the ten structGenericData fields to invalid and NaN along with the flags
        ''' and index; ModBias keeps its value and valid flag.
        ''' </summary>
        Public Sub ClearAllData()
            Length.bValid = False
            Length.dData = Double.NaN
            Gain.bValid = False
            Gain.dData = Double.NaN
            GD.bValid = False
            GD.dData = Double.NaN
            CD.bValid = False
            CD.dData = Double.NaN
            PMD.bValid = False
            PMD.dData = Double.NaN
            PDL.bValid = False
            PDL.dData = Double.NaN
            PowerMonitor.bValid = False
            PowerMonitor.dData = Double.NaN
            DriftMonitor.bValid = False
            DriftMonitor.dData = Double.NaN
            AbsoluteGroupDelay.bValid = False
            AbsoluteGroupDelay.dData = Double.NaN
            bTimeEstimateReady = False
            bLowPowerWarning = False
            bGainStageSwitch = False
            dGainStageSwitchWL = 0
            iGainStage = 0
            iIndex = 0
        End Sub

        ''' <summary>
        ''' Each nested structGenericData is cloned through its own Clone, so the copy and the
        ''' original can be edited independently.
        ''' </summary>
        Public Function Clone() As Object Implements ICloneable.Clone
            Dim oClone As New structUpdateData
            oClone.AbsoluteGroupDelay = CType(AbsoluteGroupDelay.Clone(), structGenericData)
            oClone.bTimeEstimateReady = bTimeEstimateReady
            oClone.bLowPowerWarning = bLowPowerWarning
            oClone.bGainStageSwitch = bGainStageSwitch
            oClone.dGainStageSwitchWL = dGainStageSwitchWL
            oClone.iGainStage = iGainStage
            oClone.CD = CType(CD.Clone(), structGenericData)
            oClone.DriftMonitor = CType(DriftMonitor.Clone(), structGenericData)
            oClone.Gain = CType(Gain.Clone(), structGenericData)
            oClone.GD = CType(GD.Clone(), structGenericData)
            oClone.iIndex = iIndex
            oClone.Length = CType(Length.Clone(), structGenericData)
            oClone.ModBias = CType(ModBias.Clone(), structGenericData)
            oClone.PDL = CType(PDL.Clone(), structGenericData)
            oClone.PMD = CType(PMD.Clone(), structGenericData)
            oClone.PowerMonitor = CType(PowerMonitor.Clone(), structGenericData)
            Return oClone
        End Function

    End Class

    ''' <summary>
    ''' Values are distinct powers of two, so they combine with Or as flags; for example, eGain Or
    ''' eGD gives 6, and eNone (0) means no type.
    ''' </summary>
    Public Enum enumDataType As Integer
        eNone = 0
        eLength = 1
        eGain = 2
        eGD = 4
        eCD = 8
        ePMD = 16
        ePDL = 32
        ePwrMon = 64
        eDrftMon = 128
        eAGD = 256
    End Enum

    ''' <summary>
    ''' eAllPorts is 0, the default value for an unset field of this type.
    ''' </summary>
    Public Enum enumTestPort As Integer
        eAllPorts = 0
        ePort1 = 1
        ePort2 = 2
    End Enum

End Class
