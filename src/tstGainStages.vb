' Sets up a network analyzer and a tunable laser, then finds the laser attenuation at which the
' analyzer's receiver reports a change of gain stage. Setup copies the measurement and
' normalization settings into fields and builds two gain-stage records with their target stages,
' and Initiate counts the run and picks the first state. SearchForSwitch steps the attenuation,
' sweeps, and reads the reported stage until it reaches the goal, then stores the power and
' attenuation at that point. PNA_SendSettings must run first, because it creates the trace that
' the sweep helper reads. Dispose releases the laser's thread protection and drops every
' instrument reference.
Imports System.Math
Imports Agilent.RALVITRA.Solnono.InstrumentObjects.ODACommon
Imports Agilent.RALVITRA.Solnono.InstrumentObjects
Imports AgilentPNA835x

Partial Friend Class tstGainStages
    Inherits tstObject


    ''' <summary>
    ''' Initiate uses this flag to choose the first state, and Dispose skips its non-demo branch
    ''' when it is set.
    ''' </summary>
    Public Overrides Property DemoMode() As Boolean
        Get
            Return m_DemoMode
        End Get
        Set(ByVal Value As Boolean)
            m_DemoMode = Value
        End Set
    End Property

    ''' <summary>
    ''' The estimate is kept as seconds in a Double and converted to a TimeSpan on each read.
    ''' </summary>
    Public Overrides ReadOnly Property EstimatedTestTime() As TimeSpan
        Get
            Return TimeSpan.FromSeconds(m_EstimatedTestTime)
        End Get
    End Property

    ''' <summary>
    ''' Both accessors are empty, so reads return the enum's default value and writes are discarded.
    ''' The port actually used comes from PortMode in Setup.
    ''' </summary>
    Public Overrides Property Port() As tstObject.enumTestPort
        Get
        End Get
        Set(ByVal Value As tstObject.enumTestPort)
        End Set
    End Property

    Public Overrides Property Repeat() As Boolean
        Get
            Repeat = m_Repeat
        End Get
        Set(ByVal Value As Boolean)
            m_Repeat = Value
        End Set
    End Property

    Public Overrides Property RunCount() As Integer
        Get
            RunCount = m_RunCount
        End Get
        Set(ByVal Value As Integer)
            m_RunCount = Value
        End Set
    End Property

    Public Overrides ReadOnly Property TestName() As String
        Get
            ' The field is reassigned on every read, so m_TestName holds this text only after the
            ' property has been read once.
            m_TestName = "Normalization - Phase Dynamic Accuracy"
            TestName = m_TestName
        End Get
    End Property

    Public Overrides Property TestType() As InstrumentObjects.ODACommon.enumTestType
        Get
            Return m_TestType
        End Get
        Set(ByVal Value As InstrumentObjects.ODACommon.enumTestType)
            m_TestType = Value
        End Set
    End Property

#Region " Private Classes "
    ''' <summary>
    ''' Each record describes one gain-stage transition. Setup fills in the goal step and threshold,
    ''' and SearchForSwitch fills either the Up or the Down values, depending on the direction it
    ''' searched.
    ''' </summary>
    Private Class GainStages
        Enum enumGSStep As Integer
            egsLow = 0
            egsMedium = 1
            ''' <summary>
            ''' SearchForSwitch compares these values directly with the integer that
            ''' GainStageAdvanced returns. The sequence jumps from 1 to 3.
            ''' </summary>
            egsHigh = 3
        End Enum

        Public eGainStageStep As enumGSStep
        Public bEnabled As Boolean
        Public dSwitchValue As Double
        Public dDownSwitch As Double
        Public dUpSwitch As Double
        Public dDownAttenValue As Double
        Public dUpAttenValue As Double
    End Class

#End Region

#Region " Private Declarations "

    ''' <summary>
    ''' The state codes start at 100. Initiate sets eDemoMode or eInit as the first state.
    ''' </summary>
    Private Enum enumGainStageState As Integer
        eDemoMode = 100
        eInit = 101
        eInitTLS = 102
        eInitPNA = 103
        eCheckMaxPower = 104
        eSetNewAttenuation = 105
        eFindGainStage = 106
    End Enum


    'Object declarations

    Private m_oPNA As instAg880x
    Private m_oTLS As instAg816x
    Private m_oMeas As InstrumentObjects.ODAMeasure
    Private m_oNorm As InstrumentObjects.ODANormal

    'State declarations
    Private NextState As enumGainStageState

    'PNA Variables
    Private m_PNA_ModBias As Double
    Private m_PNA_PowerLevel As Double
    Private m_PNA_NumPoints As Integer
    Private m_PNA_IFBandwidth As Double
    Private m_PNA_ModFreq As Double
    Private m_PNA_AverageFactor As Integer
    Private m_PNA_PhaseMargin As Double
    Private m_PNA_SweepTime As Double
    Private m_PNA_GainChannel As instAg880x.enumPNAChannel
    Private m_PNA_GainMeasRef As Integer

    'TLS variables
    Private m_TLS_WaveLength As Double
    Private m_TLS_StartWavelength As Double
    Private m_TLS_StopWavelength As Double
    Private m_TLS_WavelengthOffset As Double
    Private m_TLS_PowerLevel As Double
    Private m_TLS_AttenMin As Double
    Private m_TLS_AttenMax As Double

    'Class params
    Private m_Port1Enabled As Boolean
    Private m_Port2Enabled As Boolean
    ''' <summary>
    ''' Setup sizes this to two entries. Entry 0 waits for the medium stage and entry 1 for the high
    ''' stage.
    ''' </summary>
    Private m_GainStages() As GainStages
    Private m_Max_dBe As Double
    Private m_dBe As Double
    Private m_CurrentAttenuation As Double
    ''' <summary>
    ''' Runs parallel to m_GainStages. Setup marks each entry -1 to show that its switch point has
    ''' not yet been measured.
    ''' </summary>
    Private m_AverageAttenValueAtSwitchPoint() As Double

    ''' <summary>
    ''' SearchForSwitch passes this number with ODA_Exception when it gives up.
    ''' </summary>
    Private Const UN_ERROR As Integer = 1473 'custom error

    Private m_DemoMode As Boolean
    Private m_Repeat As Boolean
    Private m_RunCount As Integer
    Private m_Port As tstObject.enumTestPort
    Private m_TestName As String
    Private m_TestType As InstrumentObjects.ODACommon.enumTestType
    Private m_EstimatedTestTime As Double

#End Region

#Region " Public Interface "

    ''' <summary>
    ''' When SimulateData is True, both instrument references stay Nothing. The measurement and
    ''' normalization objects are always kept.
    ''' </summary>
    Public Sub New(ByRef oMeas As InstrumentObjects.ODAMeasure, ByRef oNorm As ODANormal, ByRef oPNA As instAg880x, ByRef oTLS As instAg816x, Optional ByVal SimulateData As Boolean = False)
        m_oMeas = oMeas
        m_oNorm = oNorm
        If Not SimulateData Then
            m_oPNA = oPNA
            m_oTLS = oTLS
        End If
    End Sub

    ''' <summary>
    ''' Out-of-range indexes are clamped to the ends of the array. With two entries, index -5 reads
    ''' element 0 and index 7 reads element 1. The array exists only after Setup, so reading earlier
    ''' throws.
    ''' </summary>
    Default Public ReadOnly Property AverageAttenValueAtSwitchPoint(ByVal index As Integer) As Double
        Get
            If index < 0 Then index = 0
            If index > m_AverageAttenValueAtSwitchPoint.GetUpperBound(0) Then index = m_AverageAttenValueAtSwitchPoint.GetUpperBound(0)
            Return m_AverageAttenValueAtSwitchPoint(index)
        End Get
    End Property

    Public Overrides Sub Setup(ByVal Normalize As Boolean, ByRef CheckStatusMsg As Boolean)
        Dim X As Integer
        Dim CurrentMeasSettings As InstrumentObjects.ODASettings

        CurrentMeasSettings = m_oMeas.Settings

        'PNA
        m_PNA_ModFreq = CurrentMeasSettings.Resolution.RFModulationFrequency
        m_PNA_PowerLevel = CurrentMeasSettings.Sensitivity.RFPower
        m_PNA_NumPoints = 51
        m_PNA_IFBandwidth = 10 'PNA only supports 10 3 30
        m_PNA_AverageFactor = 1
        m_PNA_GainChannel = instAg880x.enumPNAChannel.eChannel1

        m_PNA_ModBias = m_oNorm.ModBiasVoltage.RawDataValue
        'TLS
        If (CurrentMeasSettings.MWMParams.Enabled And CurrentMeasSettings.MWMParams.Detected) Then m_TLS_WavelengthOffset = m_oNorm.WavelengthOffset.RawDataValue
        ' The centre is the midpoint of the normalization X range plus the offset. For example,
        ' XStart 1.5 and XStop 1.6 with an offset of 0 give 1.55. The offset is refreshed only
        ' when MWM is both enabled and detected; otherwise it keeps its earlier value.
        m_TLS_WaveLength = (CType(m_oNorm.Results, ODABaseResults).XStart + CType(m_oNorm.Results, ODABaseResults).XStop) / 2 + m_TLS_WavelengthOffset
        m_TLS_WaveLength = Round(m_TLS_WaveLength, 9)

        ' This window of ±0.1 around the centre is the range FindTLSMaxPower searches.
        m_TLS_StartWavelength = m_TLS_WaveLength - 0.1 '(100 / 1000)
        m_TLS_StopWavelength = m_TLS_WaveLength + 0.1 '(100 / 1000)
        m_TLS_PowerLevel = CurrentMeasSettings.TLSParams.TLSHighPower

        'set ranges class vars 4 searching
        m_Port1Enabled = False
        m_Port2Enabled = False
        ' Exactly one port flag ends up True. Any mode other than port 1 or port 2 alone falls
        ' back to port 1.
        Select Case m_oNorm.MeasSettingsCopy.PortMode
            Case ePortsEnabled.ePort1
                m_Port1Enabled = True
            Case ePortsEnabled.ePort2
                m_Port2Enabled = True
            Case Else
                m_Port1Enabled = True
        End Select
        CurrentMeasSettings = Nothing

        Try
            ' ReDim with bound 1 gives two elements, at indexes 0 and 1, and each is created
            ' enabled.
            ReDim m_GainStages(1)
            ReDim m_AverageAttenValueAtSwitchPoint(1)
            For X = 0 To m_GainStages.GetUpperBound(0)
                m_GainStages(X) = New GainStages
                m_GainStages(X).bEnabled = True
                m_AverageAttenValueAtSwitchPoint(X) = -1
            Next

            'set switch points for the number of gain stages used (just 2 for now)
            m_GainStages(0).dSwitchValue = -17
            m_GainStages(0).eGainStageStep = GainStages.enumGSStep.egsMedium
            m_GainStages(1).dSwitchValue = -36
            m_GainStages(1).eGainStageStep = GainStages.enumGSStep.egsHigh

        Catch ex As Exception
            Console.WriteLine(ex.ToString())
        End Try
    End Sub

    Public Overrides Sub Initiate()
        ' The count rises on every Initiate and changes otherwise only through the RunCount
        ' setter.
        m_RunCount += 1
        If m_DemoMode Then
            NextState = enumGainStageState.eDemoMode
        Else
            NextState = enumGainStageState.eInit
        End If
    End Sub

    Public Overrides Sub Dispose()
        Try
            If m_DemoMode = False Then
                If Abort = True Then
                    'cleanup after run and I stop here
                End If
            End If
        Catch ex As ODA_VISAException
            Return
        Finally
            ' The Finally block also runs after the Return in the Catch, so the laser lock, keyed
            ' by this type's name, is released and the references are cleared either way.
            If Not m_oTLS Is Nothing Then
                m_oTLS.ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.eRelease)
            End If
            m_oNorm = Nothing
            m_oMeas = Nothing
            m_oTLS = Nothing
            m_oPNA = Nothing
            GC.SuppressFinalize(Me)
        End Try
    End Sub

#End Region

#Region " Private Interface "

    ''' <summary>
    ''' Moves attenuation by iDir × 0.1 per pass until the stage reading equals the goal. For
    ''' example, starting at 10.0 with iDir -1 gives 9.9, then 9.8, and so on. LoopIterations is
    ''' checked before it is incremented, so 61 steps (6.1) run, and the 62nd pass throws.
    ''' </summary>
    Private Sub SearchForSwitch(ByVal iGainStage As Integer, ByVal iDir As Integer, ByVal eGainStageGoal As GainStages.enumGSStep, ByRef dCurrentAtten As Double)
        Dim dNewMeanOneSweep As Double
        Dim iCount As Integer
        Dim enumPNAGainStageChannel As instAg880x.enumGainStageChannels = instAg880x.enumGainStageChannels.eA

        iCount = 0
        Dim LoopIterations As Integer = 0
        ' Channel B is read for port 2 and channel A otherwise, which matches GetCurrentGainStage
        ' because only one port flag is ever set.
        If m_Port2Enabled = True Then enumPNAGainStageChannel = instAg880x.enumGainStageChannels.eB

        Do
            'look for change in gain stage
            If LoopIterations > 60 Then
                Throw New ODA_Exception(UN_ERROR, "Unable to locate Gain Stage switch")
            End If
            LoopIterations += 1
            ' Rounding to two decimals stops floating-point error from building up over repeated
            ' 0.1 steps.
            dCurrentAtten = Round(dCurrentAtten + (iDir * 0.1), 2)  'Increment attenuation
            m_oTLS.Attenuation = dCurrentAtten

            dNewMeanOneSweep = SweepAndGetElectricalPower()
            iCount = m_oPNA.GainStageAdvanced(enumPNAGainStageChannel)
        Loop Until iCount = eGainStageGoal

        ' Only iDir = 1 counts as upward; any other value writes the Down fields.
        If iDir = 1 Then
            m_GainStages(iGainStage).dUpSwitch = dNewMeanOneSweep
            m_GainStages(iGainStage).dUpAttenValue = dCurrentAtten
        Else
            m_GainStages(iGainStage).dDownSwitch = dNewMeanOneSweep
            m_GainStages(iGainStage).dDownAttenValue = dCurrentAtten
        End If
    End Sub

    ''' <summary>
    ''' Needs m_PNA_GainMeasRef from PNA_SendSettings. It sweeps once and returns that trace's mean
    ''' in log magnitude.
    ''' </summary>
    Private Function SweepAndGetElectricalPower() As Double
        m_oPNA.DoSingleSweep(m_PNA_GainChannel, True)
        Return m_oPNA.GetMean(m_PNA_GainMeasRef, NADataFormat.naDataFormat_LogMag)
    End Function

    Private Function GetCurrentGainStage() As GainStages.enumGSStep
        If m_Port1Enabled = True Then
            Return m_oPNA.GainStageAdvanced(instAg880x.enumGainStageChannels.eA)
        Else
            Return m_oPNA.GainStageAdvanced(instAg880x.enumGainStageChannels.eB)
        End If
    End Function

    ''' <summary>
    ''' Overwrites the power level taken from settings in Setup with the laser's maximum over the
    ''' Start/Stop window.
    ''' </summary>
    Private Function FindTLSMaxPower() As Double
        'no need to use meter
        m_TLS_PowerLevel = m_oTLS.GetMaxPowerForRange(m_TLS_StartWavelength, m_TLS_StopWavelength, 40)

        Return m_TLS_PowerLevel
    End Function

    Private Sub PNA_SendSettings()
        ' The trigger source is held while the analyzer is configured, and set back to auto at the
        ' end of this method.
        m_oPNA.ClearAllWindows()  'C010209 force single window  'C050119 move to after AR to see this in action
        m_oPNA.TriggerSignal = instAg880x.enumTriggerSignal.eTrig_Signal_Source_Hold  'set up correctly each time 'C040437

        ' The number returned identifies the A/R or B/R trace that smoothing, statistics and
        ' GetMean act on later.
        If m_Port1Enabled = True Then
            m_PNA_GainMeasRef = m_oPNA.SetAR(m_PNA_GainChannel, instAg880x.enumPNAReference.eR, instAg880x.enumPNASrcPort.ePORT1, instAg880x.enumPNAWindow.eWindow1)
        Else
            m_PNA_GainMeasRef = m_oPNA.SetBR(m_PNA_GainChannel, instAg880x.enumPNAReference.eR, instAg880x.enumPNASrcPort.ePORT1, instAg880x.enumPNAWindow.eWindow1)
        End If
        m_oPNA.SetDAC(instAg880x.enumDACChannel.eDAC1, m_PNA_ModBias)
        m_oPNA.SetNumPoints(m_PNA_GainChannel, 5)
        m_oPNA.SetPower(m_PNA_GainChannel, instAg880x.enumPNASrcPort.ePORT1, m_PNA_PowerLevel)
        m_oPNA.SetIfbw(m_PNA_GainChannel, 300) 'C010209 use high bandwidth for speed, since bessel/bandpass not used
        m_oPNA.SetAvgFactor(m_PNA_GainChannel, m_PNA_AverageFactor)
        m_oPNA.SetCWFrequency(m_PNA_GainChannel, m_PNA_ModFreq)
        m_oPNA.SetSweepAuto(m_PNA_GainChannel)
        m_oPNA.SetSmoothing((m_PNA_GainMeasRef), False, 0.035)
        ' Statistics must be on for this trace so that GetMean has a mean to return.
        m_oPNA.SetStats((m_PNA_GainMeasRef), True)

        Dim PNACurrentGainMode As Boolean
        Dim PNACurrentGainStage As String
        'save current gain stage from PNA B4 changing so you can restor afterwards
        m_oPNA.DoSingleSweep(m_PNA_GainChannel, True)
        PNACurrentGainMode = m_oPNA.GainStageAutoMode
        PNACurrentGainStage = m_oPNA.GainStage
        'turn on the auto mode detection for the gain stage
        m_oPNA.GainStageAutoMode = True 'force on (PNA bug)

        ' Ending with events on, the trigger disabled and the source on auto replaces the hold
        ' that was set at the start.
        m_oPNA.Channel_Events(True)
        m_oPNA.TriggerType = instAg880x.enumTriggerType.eTrigger_Disabled 'continuous is on
        m_oPNA.TriggerSignal = instAg880x.enumTriggerSignal.eTrig_Signal_Source_Auto

    End Sub

#End Region

End Class
