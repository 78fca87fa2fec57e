' Runs a stepped gain/phase measurement as a polled state machine. Setup fixes the wavelength grid
' and the m_oPNA parameters, Initiate picks the start state, and each call to Run does one short
' step, returning True only when the next wavelength would pass the stop wavelength. At each
' wavelength step m_oTLS is moved and a phase offset is iterated until the measured phase sits
' near zero. A sweep on m_oPNA is then reduced by GetAndSaveData to gain, accumulated group delay
' and, in PMD mode, PMD and PDL. Optional branches choose the modulation frequency, correct drift
' against a reference wavelength and switch gain stages. Progress lives in NextState and in Static
' locals of Run and its helpers, so the helpers must be driven only through Run, and the m_oTLS
' and m_oTS locks are taken and released across separate calls.
Imports Agilent.RALVITRA.Solnono.InstrumentObjects
Imports Agilent.RALVITRA.EldaLor.FIFO
Imports System.IO
Imports System.Windows.Forms

Partial Friend Class tstSteppedGainPhase
    Inherits tstObject

    Public Structure structGainPhase
        Dim Gain As Double
        Dim GD As Double
        Dim PMD As Double
        Dim PDL As Double
        Dim Power As Double
        Dim TimeStamp As Double
        Dim Wavelength As Double
    End Structure
    ''' <summary>
    ''' States of the Run engine. eSetWavelength is a shared sub-step that returns to StoreState.
    ''' eFindPhaseOffset returns to the state held in Run's iFindModState.
    ''' </summary>
    Private Enum enumGainPhaseState
        'Init
        eDemoMode = 600
        eInit = 601
        eInit_TLS = 602
        eInit_PNA = 603
        eTimeEstimation = 604
        eSetWavelength = 605
        eDDR_SetRefWavelength = 606
        eDDR_MeasureRef = 607
        eGainPhase_SetWavelength = 608
        eGainPhase_Measure = 609
        eGainPhase_CollectData = 610
        eGainStage_Switch = 611
        eFindPhaseOffset = 612
        eAutoMod_StartWL = 613
        eAutoMod_StepWL = 614
        eAutoMod_FindFirstModulation = 615
        eAutoMod_FindNextModulation = 616
    End Enum

    ''' <summary>
    ''' Steps that GainStageSwitchHandler walks through in order, one per call. The value 0 is the
    ''' default, so a fresh instance starts at eWaitOPC_1.
    ''' </summary>
    Private Enum enumGSSwitchState As Integer
        eWaitOPC_1 = 0
        eWait5 = 1
        eZeroPhaseDetector = 2
        eSetCurrentWL = 3
        eWaitOPC_2 = 4
        eSweep = 5
    End Enum

    Private Enum enumFindModulationState
        eInit = 700
        eSetFirstWL = 701
        eMeasFirstPhase = 702
        eSetSecondWL = 703
        eMeasSecondPhase = 704
        eTryAgain = 705
    End Enum

    Private Enum enumDeviceConfiguration
        eAGD = 0
        eGainPhase = 1
        ePointSweep = 2
        eTotalSweep = 3
    End Enum

    ''' <summary>
    ''' The state Run executes on its next call; Initiate sets it and Run's cases advance it. Its
    ''' default value 0 is not a member, so calling Run before Initiate lands in Case Else, which
    ''' resets it to eInit and throws.
    ''' </summary>
    Private NextState As enumGainPhaseState
    ''' <summary>
    ''' Return state for eSetWavelength, set by eAutoMod_StartWL and eAutoMod_StepWL before they
    ''' hand over to it.
    ''' </summary>
    Private StoreState As enumGainPhaseState
    ''' <summary>
    ''' Set to eWaitOPC_1 by Run just before it enters eGainStage_Switch, and set back to it by the
    ''' handler's final step.
    ''' </summary>
    Private GSSwitchState As enumGSSwitchState

    Private FMS_NextState As enumFindModulationState

    ''' <summary>
    ''' Error number used when Run and its helpers wrap an exception of any other type into
    ''' ODA_Exception.
    ''' </summary>
    Private Const UN_ERROR As Integer = 1460 'Unknown Error
    Private Const SPEEDLIGHT As Double = 2.997925E+08  ' Approximately 3.0E+8
    ''' <summary>
    ''' File number from FreeFile for the pw.csv trace. Initiate opens it only on a first non-demo
    ''' run with glbVars.bIAMAPROTO set; otherwise it stays 0, which Dispose checks before writing
    ''' and closing.
    ''' </summary>
    Private FILE_PW As Integer

    Private m_oMeas As ODAMeasure
    Private m_oNorm As ODANormal
    ''' <summary>
    ''' Created in the constructor only when SimulateData is False; otherwise it stays Nothing.
    ''' </summary>
    Private m_otstAGD As tstAbsoluteGroupDelay

    ''' <summary>
    ''' One smoother shared by CalculateDrift, FindPhaseOffset and GetAndSaveData, always with
    ''' m_adKernel.
    ''' </summary>
    Private m_SmoothFIR As New SmoothFIR.Filter
    ''' <summary>
    ''' Nine mirror-symmetric taps that sum to 1. Every gain and phase trace smoothed in this class
    ''' uses them, except in DebugDGD, which builds its own kernel.
    ''' </summary>
    Private m_adKernel() As Double = _
             {0.0052877776245762, _
             -0.109206085410735, _
              0.0802602681749639, _
              0.309133709105235, _
              0.429048661011918, _
              0.309133709105235, _
              0.0802602681749639, _
             -0.109206085410735, _
              0.0052877776245762}

    '''''''''''''''''''''''''''''''''''
    'Test Properties
    Private m_NoiseXAxis As Double()

    ''' <summary>
    ''' Wavelength grid for the m_oTLS steps, fixed by Setup. Start and stop already include
    ''' m_TLSWavelengthOffset and are rounded to 9 decimals, and m_TLS_RefWavelength is their
    ''' midpoint.
    ''' </summary>
    Private m_TLS_PowerLevel As Double
    Private m_TLS_Attenuation As Double
    Private m_TLS_StartWavelength As Double
    Private m_TLS_StopWavelength As Double
    Private m_TLS_StepWavelength As Double
    Private m_TLS_RefWavelength As Double
    Private m_TLS_NumPoints As Integer
    Private m_TLSPowerSelect As instAg816x.eOutputPath
    ''' <summary>
    ''' Added to start and stop in Setup and subtracted again in LogInformation. It is 0 unless the
    ''' wave meter is both enabled and detected.
    ''' </summary>
    Private m_TLSWavelengthOffset As Double

    Private m_PNA_PowerLevel As Double
    Private m_PNA_NumPoints As Integer
    Private m_PNA_IFBandwidth As Double
    Private m_PNA_AverageFactor As Integer
    ''' <summary>
    ''' Sets the per-step phase target for auto modulation: 180 - 170 gives 10 degrees. Half of it,
    ''' 85, gives the upper bound 95 of the band accepted in DetermineNextModulationFrequency.
    ''' </summary>
    Private m_PNA_PhaseMargin As Double
    Private m_PNA_ModBias As Double
    Private m_PNA_TestModFreq As Double
    ''' <summary>
    ''' Frequency for the drift-reference sweeps. It keeps the value Setup chose, even when auto
    ''' modulation later changes each port's dTestModFreq.
    ''' </summary>
    Private m_PNA_DDR_ModFreq As Double
    ''' <summary>
    ''' Clamp range for every auto-modulation frequency estimate. Setup sets 5e6 and 2.5e9, and the
    ''' search starts at the lower limit.
    ''' </summary>
    Private m_PNA_MinModFreqLimit As Double
    Private m_PNA_MaxModFreqLimit As Double

    ''' <summary>
    ''' True when the run fills normalization gain in m_oNorm rather than measurement results in
    ''' m_oMeas. It also turns off the PMD/PDL branch in GetAndSaveData.
    ''' </summary>
    Private m_Normalize As Boolean
    ''' <summary>
    ''' Passed to PDA_CorrectPhaseArray in GetAndSaveData; their squares are then subtracted from
    ''' the squared gain and phase noise in the PDL and PMD formulas.
    ''' </summary>
    Private m_NGain As Double
    Private m_NPhase As Double

    Private m_EnableGain As Boolean
    Private m_EnablePhase As Boolean
    Private m_EnablePMD As Boolean
    ''' <summary>
    ''' When set, each wavelength point is preceded by a sweep at the reference wavelength. The
    ''' difference from the first such sweep then corrects that point's gain and phase.
    ''' </summary>
    Private m_EnableDDR As Boolean

    ''' <summary>
    ''' False until the first eGainPhase_CollectData of a run. While it is false, the wavelength and
    ''' DDR states detour through eFindPhaseOffset before measuring. With DDR on, it also holds the
    ''' index at 0 for one extra pass, so point 0 is measured twice.
    ''' </summary>
    Private m_FirstSweepDone As Boolean
    ''' <summary>
    ''' Drift data for two port slots: eDDR_MeasureRef fills slot 0 from port 1 and slot 1 from port
    ''' 2.
    ''' </summary>
    Private Structure structDDR
        Dim ReferenceWavelength As Double
        Public PortDDR() As structPortDDR
        ''' <summary>
        ''' ReDim without Preserve gives a fresh, zeroed array, so ReferencePhase also starts at 0
        ''' and the next CalculateDrift takes a new reference. iPortCount 0 gives upper bound -1 and
        ''' an empty array, and any exception here is swallowed.
        ''' </summary>
        Public Sub Init(ByVal dRefWL As Double, ByVal iPortCount As Integer)
            Dim iIndex As Integer

            Try
                ReferenceWavelength = dRefWL
                ReDim PortDDR(iPortCount - 1)
                For iIndex = 0 To PortDDR.GetUpperBound(0)
                    PortDDR(iIndex).GainDrift = 0
                    PortDDR(iIndex).ReferenceGain = 0
                    PortDDR(iIndex).PhaseDrift = 0
                Next iIndex
            Catch ex As Exception
            End Try
        End Sub
    End Structure
    Private m_DDRData As structDDR
    ''' <summary>
    ''' Copied from the settings by Setup. When true, the run first searches a start frequency and
    ''' then re-checks it after every point past index 0.
    ''' </summary>
    Private m_EnableAutoModulation As Boolean

    ''' <summary>
    ''' Setup sets this False. While it is false, GainStageCheckForSwitch, GainStageSwitchLogic and
    ''' GainStageSwitchHandler do nothing, and FindPhaseOffset does not read stages back.
    ''' </summary>
    Private m_EnableGainStage As Boolean
    ''' <summary>
    ''' Stage number last applied to each port. GainStageSwitchLogic compares it with 0, 1 and 3 and
    ''' updates it ByRef when a switch is decided.
    ''' </summary>
    Private m_CurrentGainStage1 As Integer
    Private m_CurrentGainStage2 As Integer
    Private m_GainStageSwitch1 As Boolean
    Private m_GainStageSwitch2 As Boolean
    ''' <summary>
    ''' Stamped when a stage change is sent to m_oPNA. eWait5 in GainStageSwitchHandler waits until
    ''' more than 5 seconds have passed since then.
    ''' </summary>
    Private m_GainStageSwitchTimer As Date

    ''' <summary>
    ''' Measurement numbers returned by SetAR and SetBR in PNA_SendSettings. Every later per-port
    ''' m_oPNA call passes them, so PNA_SendSettings must have run on this instance first.
    ''' </summary>
    Private m_DataPort1 As Integer
    ''' <summary>
    ''' Derived in the Port setter, never set directly.
    ''' </summary>
    Private m_EnablePort1 As Boolean
    Private m_DataPort2 As Integer
    Private m_EnablePort2 As Boolean
    ''' <summary>
    ''' Fixed to ePort1 by Setup and cast to instAg880x.enumPNAChannel wherever m_oPNA needs a
    ''' channel.
    ''' </summary>
    Private m_DataChannel As tstObject.enumTestPort
    ''' <summary>
    ''' True only when the wave meter is both enabled and detected. Together with glbVars.bIAMAPROTO
    ''' it routes m_oTLS to eBHR and turns on LogInformation.
    ''' </summary>
    Private m_UseWaveMeter As Boolean
    Private m_WM_FileName As String

    Private m_oPNA As instAg880x
    Private m_oTLS As instAg816x
    Private m_oTS As instAgTestSet
    Private m_oMWM As instAg86122x

    Private m_AutoFrequency As Boolean
    Private m_SubTest As Boolean
    Private m_TestType As ODACommon.enumTestType
    Private m_DemoMode As Boolean
    Private m_Repeat As Boolean
    ''' <summary>
    ''' Incremented by Initiate. A value of 1 selects the full start-up path with the scanner and
    ''' m_oPNA setup; later runs restart at eInit_TLS.
    ''' </summary>
    Private m_RunCount As Integer
    Private m_Port As tstObject.enumTestPort
    Private m_TestName As String
    ''' <summary>
    ''' Converted with TimeSpan.FromSeconds by EstimatedTestTime, and filled in eTimeEstimation.
    ''' </summary>
    Private m_EstimatedTestTime As Double

    ''' <summary>
    ''' With SimulateData the instrument fields and m_otstAGD stay Nothing. Such an instance can
    ''' then only run in DemoMode, whose state in Run touches no instrument.
    ''' </summary>
    Public Sub New(ByRef oMeas As ODAMeasure, _
                   ByRef oNorm As ODANormal, _
                   ByRef oPNA As instAg880x, _
                   ByRef oTLS As instAg816x, _
                   ByRef oTS As instAgTestSet, _
                   ByRef oMWM As instAg86122x, _
                   Optional ByVal SimulateData As Boolean = False)
        m_oMeas = oMeas
        m_oNorm = oNorm

        If Not SimulateData Then
            m_oPNA = oPNA
            m_oTLS = oTLS
            m_oTS = oTS
            m_oMWM = oMWM

            m_otstAGD = New tstAbsoluteGroupDelay(oMeas, oNorm, oPNA, oTLS, SimulateData)
        End If

        Try
            ' Any exception in this block is swallowed, leaving m_UseWaveMeter False or
            ' m_WM_FileName Nothing.
            m_UseWaveMeter = m_oMeas.Settings.MWMParams.Enabled And m_oMeas.Settings.MWMParams.Detected
            If glbVars.bIAMAPROTO And m_UseWaveMeter Then
                ' The name carries the construction time to the second, so each instance gets its
                ' own file. An existing file of that name is made writable and deleted first.
                m_WM_FileName = Application.StartupPath & _
                                "\Wave_Meter_" & Format(Now(), "yyyyMMdd_HHmmss") & ".txt"
                If System.IO.File.Exists(m_WM_FileName) Then
                    System.IO.File.SetAttributes(m_WM_FileName, FileAttributes.Normal)
                    System.IO.File.Delete(m_WM_FileName)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Setup overwrites this with the auto-modulation setting. Run branches on
    ''' m_EnableAutoModulation, not on this property.
    ''' </summary>
    Public Property AutoFrequency() As Boolean
        Get
            Return m_AutoFrequency
        End Get
        Set(ByVal Value As Boolean)
            m_AutoFrequency = Value
        End Set
    End Property

    Public Property SubTest() As Boolean
        Get
            Return m_SubTest
        End Get
        Set(ByVal Value As Boolean)
            m_SubTest = Value
        End Set
    End Property

    Public Overrides ReadOnly Property EstimatedTestTime() As System.TimeSpan
        Get
            ' Zero until Run has passed eTimeEstimation.
            Return TimeSpan.FromSeconds(m_EstimatedTestTime)
        End Get
    End Property

    Public Overrides ReadOnly Property TestName() As String
        Get
            m_TestName = "Stepped Gain/Phase Measurement"
            Return m_TestName
        End Get
    End Property

    Public Overrides Property TestType() As ODACommon.enumTestType
        Get
            Return m_TestType
        End Get
        Set(ByVal Value As ODACommon.enumTestType)
            m_TestType = Value
        End Set
    End Property

    Public Overrides Property DemoMode() As Boolean
        Get
            Return m_DemoMode
        End Get
        Set(ByVal Value As Boolean)
            m_DemoMode = Value
        End Set
    End Property

    Public Overrides Property Repeat() As Boolean
        Get
            Return m_Repeat
        End Get
        Set(ByVal Value As Boolean)
            m_Repeat = Value
        End Set
    End Property

    Public Overrides Property RunCount() As Integer
        Get
            Return m_RunCount
        End Get
        Set(ByVal Value As Integer)
            m_RunCount = Value
        End Set
    End Property

    Public Overrides Property Port() As tstObject.enumTestPort
        Get
            Return m_Port
        End Get
        Set(ByVal Value As tstObject.enumTestPort)
            m_Port = Value
            ' Port 1 is enabled for eAllPorts or ePort1, and port 2 for eAllPorts or ePort2. Any
            ' other value disables both, and then every per-port branch in Run is skipped.
            If (m_Port = tstObject.enumTestPort.eAllPorts) Or (m_Port = tstObject.enumTestPort.ePort1) Then
                m_EnablePort1 = True
            Else
                m_EnablePort1 = False
            End If
            If (m_Port = tstObject.enumTestPort.eAllPorts) Or (m_Port = tstObject.enumTestPort.ePort2) Then
                m_EnablePort2 = True
            Else
                m_EnablePort2 = False
            End If

        End Set
    End Property

    ''' <summary>
    ''' Must run before Initiate. It fixes the flags, the m_oPNA parameters and the wavelength grid
    ''' Run uses, and it resets the DDR references through m_DDRData.Init.
    ''' </summary>
    Public Overrides Sub Setup(ByVal Normalize As Boolean, _
                               ByRef CheckStatusMsg As Boolean)
        Dim oSettings As ODASettings

        m_Normalize = Normalize
        m_EnableGain = False
        m_EnablePhase = False
        m_EnablePMD = False

        ' Gain and phase always end up enabled; only PMD depends on the dispersion mode below.
        m_EnableGain = True
        m_EnablePhase = True
        ' PMD and PDL are produced only in PMD dispersion mode.
        If m_oMeas.Settings.DispersionMode = ODACommon.eDispersionMode.ePMD Then
            m_EnablePMD = True
        End If

        m_AutoFrequency = False

        m_DataChannel = tstObject.enumTestPort.ePort1

        'Initialize the Stepped Gain/Phase Test Set Up
        oSettings = m_oMeas.Settings

        m_EnableDDR = oSettings.Sensitivity.DynamicDriftReduction
        m_PNA_PowerLevel = oSettings.Sensitivity.RFPower
        m_PNA_NumPoints = oSettings.Sensitivity.SamplesPerWavelengthStep
        ' CInt rounds the IF bandwidth to a whole number before storing it in a Double.
        m_PNA_IFBandwidth = CInt(oSettings.Sensitivity.IFBandwidth)
        ' An averaging factor of 1 is also passed as the group-sweep count in eDDR_MeasureRef and
        ' eGainPhase_Measure.
        m_PNA_AverageFactor = 1

        ' Read from the normalization object and sent by PNA_SendSettings through SetDAC.
        m_PNA_ModBias = m_oNorm.ModBiasVoltage.RawDataValue
        m_PNA_PhaseMargin = 170.0
        m_PNA_MaxModFreqLimit = 2500000000.0
        m_PNA_MinModFreqLimit = 5000000.0
        ' With auto modulation both the test and DDR frequencies start at the lower limit. Only
        ' the test frequency is refined later; the DDR frequency keeps this start value.
        If oSettings.Resolution.AutoRFModulationFrequency Then
            m_PNA_TestModFreq = m_PNA_MinModFreqLimit
            m_PNA_DDR_ModFreq = m_PNA_TestModFreq
            m_EnableAutoModulation = True
        Else
            m_PNA_TestModFreq = oSettings.Resolution.RFModulationFrequency
            m_PNA_DDR_ModFreq = m_PNA_TestModFreq
            m_EnableAutoModulation = False
        End If
        m_AutoFrequency = m_EnableAutoModulation

        m_EnableGainStage = False

        If oSettings.MWMParams.Enabled And oSettings.MWMParams.Detected Then
            m_TLSWavelengthOffset = m_oNorm.WavelengthOffset.RawDataValue
        Else
            m_TLSWavelengthOffset = 0
        End If
        m_TLS_PowerLevel = m_oMeas.Settings.TLSParams.TLSHighPower
        ' The settings' AttenuationOutput2 is overwritten with NaN, and m_TLS_Attenuation reads
        ' that property back.
        m_oMeas.Settings.TLSParams.AttenuationOutput2 = Double.NaN
        m_TLS_Attenuation = m_oMeas.Settings.TLSParams.AttenuationOutput2
        m_TLSPowerSelect = m_oMeas.Settings.TLSParams.TLSPowerSelect

        ' In normalization mode the grid is copied from the existing normalization results, so the
        ' two data sets line up point for point. Otherwise it comes from the display axis and the
        ' stepped-mode increment.
        If Not m_Normalize Then
            m_TLS_StartWavelength = oSettings.XAxisParams.XAxisStart
            m_TLS_StopWavelength = oSettings.XAxisParams.XAxisStop
            m_TLS_StepWavelength = oSettings.Resolution.IncrementSteppedMode
        Else
            m_TLS_StartWavelength = m_oNorm.Results.XStart
            m_TLS_StopWavelength = m_oNorm.Results.XStop
            m_TLS_StepWavelength = m_oNorm.Results.XIncrement
        End If
        m_TLS_StartWavelength = Math.Round(m_TLS_StartWavelength + m_TLSWavelengthOffset, 9)
        m_TLS_StopWavelength = Math.Round(m_TLS_StopWavelength + m_TLSWavelengthOffset, 9)
        ' Example: start 10, stop 12, step 0.5 give CInt(2 / 0.5 + 1) = 5 points. CInt rounds, so
        ' a span that is not a whole number of steps gives the nearest count. A zero step divides
        ' to infinity and CInt throws.
        m_TLS_NumPoints = CInt((m_TLS_StopWavelength - m_TLS_StartWavelength) / m_TLS_StepWavelength + 1)
        ' The midpoint becomes the DDR reference wavelength: 10 and 12 give 11.
        m_TLS_RefWavelength = Math.Round((m_TLS_StartWavelength + m_TLS_StopWavelength) / 2, 9)

        ' Two port slots are always created, whichever ports are enabled.
        m_DDRData.Init(m_TLS_RefWavelength, 2)
        oSettings = Nothing

    End Sub

    Public Overrides Sub Initiate()
        ' Only the first run of an instance takes the full eInit path. Later runs skip the scanner
        ' and m_oPNA setup and start at eInit_TLS.
        m_RunCount = m_RunCount + 1
        If m_DemoMode Then
            NextState = enumGainPhaseState.eDemoMode
        ElseIf m_RunCount = 1 Then
            NextState = enumGainPhaseState.eInit
            If glbVars.bIAMAPROTO Then
                ' pw.csv is opened for output, replacing earlier content. Every later write to
                ' FILE_PW in this class is guarded by the same glbVars.bIAMAPROTO flag.
                FILE_PW = FreeFile()
                FileOpen(FILE_PW, Application.StartupPath & "\pw.csv", OpenMode.Output)
                WriteLine(FILE_PW, "Initiate", TimeString, DateString)
            End If
        Else
            NextState = enumGainPhaseState.eInit_TLS
        End If
    End Sub

    ''' <summary>
    ''' Performs one step of the engine per call. It returns True only when the next wavelength
    ''' would exceed the stop wavelength. SleepInterval is handed back to the caller as the wait
    ''' before the next call; states set values from 5 to 800. NewData_P1 and NewData_P2 are cleared
    ''' on entry, so what they carry belongs to this call alone. Static locals, kept per instance,
    ''' hold triggers, counters and port parameters between calls.
    ''' </summary>
    Public Overrides Function Run(ByRef NewData_P1 As structUpdateData, ByRef NewData_P2 As structUpdateData, ByRef CheckStatusMsg As Boolean, Optional ByRef SleepInterval As Integer = 10) As Boolean

        Dim TestComplete As Boolean = False
        Dim DoCleanup As Boolean
        ' dFrequencyEstimate is the auto-modulation frequency being tried. eInit_TLS resets it to
        ' the lower limit, and iFrequencyCounter counts its refinements.
        Static dFrequencyEstimate As Double
        Static iCounter As Integer

        ' dPhaseCal is the mean phase one step past the start, measured after the phase offset was
        ' zeroed at the start. It drives the first frequency estimate.
        Static dPhaseCal As Double

        Static bLowPowerWarning_P1 As Boolean
        Static bLowPowerWarning_P2 As Boolean

        ' bFirstPass and bSweepComplete split eAutoMod_StartWL and eAutoMod_StepWL into three
        ' sub-steps over successive calls.
        Static bFirstPass As Boolean
        Static dRefWL As Double
        Static dWavelength As Double
        ' False means the next call starts an action (a wavelength change or a sweep); True means
        ' it polls for that action's completion. Several states share it, so each one sets it back
        ' to False when it finishes.
        Static bSweepTrigger As Boolean
        Static bSweepComplete As Boolean
        Static iPhaseCounter As Integer
        Static iFrequencyCounter As Integer
        Static bWarningLogged As Boolean
        ' The state eFindPhaseOffset returns to. It also decides whether FindPhaseOffset stores
        ' its result as the DDR reference offset or as dLastPhase.
        Static iFindModState As enumGainPhaseState

        ' Index of the current wavelength point: wavelength = start + index * step, rounded to 9
        ' decimals.
        Static iGainPhaseIndex As Integer

        Static P1 As structPortParameters
        Static P2 As structPortParameters

        Try
            NewData_P1.ClearAllData()
            NewData_P2.ClearAllData()

            CheckStatusMsg = False
            ' A fresh, empty StatusMsg on every call. A state that wants a message shown also sets
            ' CheckStatusMsg True.
            StatusMsg = New ODACommon.StatusEntry

            Select Case NextState
                ' Nothing happens and Run returns False, so a demo run never completes through
                ' this method.
                Case enumGainPhaseState.eDemoMode
                    'Do Nothing
                Case enumGainPhaseState.eInit
                    If glbVars.bIAMAPROTO Then
                        WriteLine(FILE_PW, "eInit", iGainPhaseIndex)
                    End If
                    ' The scanner needs the m_oTS lock. If it is not acquired, the state stays
                    ' eInit and the attempt repeats on the next call.
                    If m_EnablePMD Then
                        If m_oTS.ThreadProtection(Me.GetType.Name, _
                                                  instAgTestSet.eThreadProtection.eAcquire) Then
                            m_oTS.PresetPolScanner()
                            m_oTS.StartScanner()
                            m_oTS.ThreadProtection(Me.GetType.Name, _
                                                   instAgTestSet.eThreadProtection.eRelease)
                            NextState = enumGainPhaseState.eInit_PNA
                        Else
                            NextState = enumGainPhaseState.eInit
                        End If
                    Else
                        NextState = enumGainPhaseState.eInit_PNA
                    End If
                Case enumGainPhaseState.eInit_PNA
                    If glbVars.bIAMAPROTO Then
                        WriteLine(FILE_PW, "eInit_PNA", iGainPhaseIndex)
                    End If
                    ' Reached only on the first run, since later runs start at eInit_TLS.
                    Call PNA_SendSettings()
                    If m_RunCount = 1 Then
                        ' Only an informational status on the first run; the measurement goes on
                        ' regardless.
                        If m_EnablePMD And (m_PNA_IFBandwidth < 70) Then
                            CheckStatusMsg = True
                            StatusMsg = New ODACommon.StatusEntry(EventLogEntryType.Information, _
                                                                  "IFBW is too low for accurate PDL measurements.", _
                                                                  "An IFBW of 70Hz or greater is recommended for accurate PDL measurments.")
                        End If
                    End If
                    SleepInterval = 100
                    NextState = enumGainPhaseState.eInit_TLS
                Case enumGainPhaseState.eInit_TLS
                    If glbVars.bIAMAPROTO Then
                        WriteLine(FILE_PW, "eInit_TLS", iGainPhaseIndex)
                    End If
                    ' Every per-run flag and counter is reset here, so runs that restart at this
                    ' state begin clean.
                    bSweepTrigger = False
                    bFirstPass = False
                    bSweepComplete = False
                    bLowPowerWarning_P1 = False
                    bLowPowerWarning_P2 = False
                    m_GainStageSwitch1 = False
                    m_GainStageSwitch2 = False
                    m_FirstSweepDone = False
                    iPhaseCounter = 0
                    iCounter = 0
                    iFrequencyCounter = 0
                    dFrequencyEstimate = m_PNA_MinModFreqLimit
                    dWavelength = m_TLS_StartWavelength
                    iGainPhaseIndex = 0
                    ' If the m_oTLS lock is not acquired, nothing below runs and NextState stays
                    ' eInit_TLS, so the reset repeats next call. When it is acquired, this state
                    ' does not release it.
                    If m_oTLS.ThreadProtection(Me.GetType.Name, _
                                               instAg816x.eThreadProtection.eAcquire) Then
                        If m_EnableAutoModulation Then
                            ' PDA data is only reported as not applied here; the following states
                            ' pass Not m_EnableAutoModulation to PDA_CorrectPhaseArray.
                            If (m_EnablePort1 And m_oNorm.Results.Port1.PDA.Enabled) Or _
                               (m_EnablePort2 And m_oNorm.Results.Port2.PDA.Enabled) Then
                                CheckStatusMsg = True
                                StatusMsg = New ODACommon.StatusEntry(EventLogEntryType.Information, _
                                            "PDA corrections will not be applied.", _
                                            "PDA corrections are best used with the modulation frequency in which it was acquired.  Therefore, PDA corrections will not be used while Auto Modulation Frequency is enabled.")
                            End If
                        ElseIf m_EnableDDR Then
                        End If
                        ' In prototype mode with a wave meter, output goes to eBHR; otherwise to
                        ' the configured path.
                        If glbVars.bIAMAPROTO And m_UseWaveMeter Then
                            m_oTLS.SetOutputPath(instAg816x.eOutputPath.eBHR)
                        Else
                            m_oTLS.SetOutputPath(m_TLSPowerSelect)
                        End If
                        m_oTLS.AttenuationAuto = True
                        m_oTLS.SetPowerLevel(CSng(m_TLS_PowerLevel))
                        m_oTLS.OutputState = True
                        ' dLastPhase, dMeanPhase and dAccumTauPhase restart at 0, and both ports
                        ' take the configured test frequency.
                        P1.ClearAllData(m_PNA_TestModFreq)
                        P2.ClearAllData(m_PNA_TestModFreq)
                        SleepInterval = 100
                        If m_EnableAutoModulation Then
                            NextState = enumGainPhaseState.eAutoMod_StartWL
                        Else
                            NextState = enumGainPhaseState.eTimeEstimation
                        End If
                    End If
                Case enumGainPhaseState.eTimeEstimation
                    If glbVars.bIAMAPROTO Then
                        WriteLine(FILE_PW, "eTimeEstimation", iGainPhaseIndex)
                    End If
                    m_EstimatedTestTime = Me.GetTimeEstimate()
                    NewData_P1.bTimeEstimateReady = True
                    NewData_P2.bTimeEstimateReady = True
                    SleepInterval = 5
                    ' DDR runs go to the reference wavelength first, so the first drift reference
                    ' is taken before point 0.
                    If True AndAlso m_EnableDDR Then
                        NextState = enumGainPhaseState.eDDR_SetRefWavelength
                    Else
                        NextState = enumGainPhaseState.eGainPhase_SetWavelength
                    End If
                ' Sub-step for the auto-modulation states. The first call commands dRefWL; later
                ' calls poll Reg_STB until bit value 32 is set, then release the m_oTLS lock and
                ' return to StoreState.
                Case enumGainPhaseState.eSetWavelength
                    If glbVars.bIAMAPROTO Then
                        WriteLine(FILE_PW, "eSetWavelength", iGainPhaseIndex)
                    End If
                    If m_oTLS.ThreadProtection(Me.GetType.Name, _
                                               instAg816x.eThreadProtection.eAcquire) Then
                        If bSweepTrigger = False Then
                            bSweepTrigger = True
                            m_oTLS.SetWavelength(dRefWL, True)
                            NextState = enumGainPhaseState.eSetWavelength
                            If glbVars.bIAMAPROTO Then
                                Write(FILE_PW, dRefWL)
                            End If
                        Else
                            If (m_oTLS.Reg_STB And 32) = 32 Then
                                bSweepTrigger = False
                                m_oTLS.ThreadProtection(Me.GetType.Name, _
                                                        instAg816x.eThreadProtection.eRelease)
                                NextState = StoreState

                                ' Extra settle time after reaching the start wavelength or while
                                ' the index is still 0.
                                If dRefWL = m_TLS_StartWavelength Or iGainPhaseIndex = 0 Then
                                    SleepInterval = 200
                                End If
                            Else
                                SleepInterval = 100
                            End If
                        End If
                    End If

                ' Same trigger-and-poll pattern. Before the first point is collected, it detours
                ' through eFindPhaseOffset; because iFindModState is eDDR_MeasureRef, that result
                ' goes to dRef_PhaseOffset.
                Case enumGainPhaseState.eDDR_SetRefWavelength
                    If glbVars.bIAMAPROTO Then
                        WriteLine(FILE_PW, "eDDR_SetRefWavelength", iGainPhaseIndex, m_FirstSweepDone)
                    End If
                    If m_oTLS.ThreadProtection(Me.GetType.Name, _
                                               instAg816x.eThreadProtection.eAcquire) Then
                        If bSweepTrigger = False Then
                            bSweepTrigger = True
                            m_oTLS.SetWavelength(m_DDRData.ReferenceWavelength, True)
                            NextState = enumGainPhaseState.eDDR_SetRefWavelength
                        Else
                            If (m_oTLS.Reg_STB And 32) = 32 Then
                                bSweepTrigger = False

                                m_oTLS.ThreadProtection(Me.GetType.Name, _
                                                        instAg816x.eThreadProtection.eRelease)
                                If m_FirstSweepDone Then
                                    NextState = enumGainPhaseState.eDDR_MeasureRef
                                    SleepInterval = 100
                                Else
                                    NextState = enumGainPhaseState.eFindPhaseOffset
                                    iFindModState = enumGainPhaseState.eDDR_MeasureRef
                                End If
                            Else
                                SleepInterval = 100
                            End If
                        End If
                    End If
                Case enumGainPhaseState.eDDR_MeasureRef
                    If glbVars.bIAMAPROTO Then
                        WriteLine(FILE_PW, "eDDR_MeasureRef", iGainPhaseIndex, m_FirstSweepDone)
                    End If
                    ' Each port's reference offset and the DDR frequency are set before a group
                    ' sweep. The m_oTLS lock taken here is held from the sweep start until
                    ' SweepComplete; if it is not acquired, the trigger stays False and the next
                    ' call tries again.
                    If bSweepTrigger = False Then
                        If m_oTLS.ThreadProtection(Me.GetType.Name, _
                                                   instAg816x.eThreadProtection.eAcquire) Then
                            bSweepTrigger = True
                            If m_EnablePort1 Then
                                m_oPNA.SetPhaseOffset(m_DataPort1, _
                                                      CSng(P1.dRef_PhaseOffset))
                            End If
                            If m_EnablePort2 Then
                                m_oPNA.SetPhaseOffset(m_DataPort2, _
                                                      CSng(P2.dRef_PhaseOffset))
                            End If
                            m_oPNA.SetCWFrequency(CType(m_DataChannel, instAg880x.enumPNAChannel), _
                                                  m_PNA_DDR_ModFreq)
                            m_oPNA.DoGroupSweep(CType(m_DataChannel, instAg880x.enumPNAChannel), _
                                                CShort(m_PNA_AverageFactor), _
                                                False)
                        End If
                    Else
                        If m_oPNA.SweepComplete(m_DataChannel) Then
                            bSweepTrigger = False
                            m_oTLS.ThreadProtection(Me.GetType.Name, _
                                                    instAg816x.eThreadProtection.eRelease)

                            ' The first CalculateDrift after Setup stores the reference. Later
                            ' calls store reference minus current, which GetAndSaveData adds to
                            ' the next point's gain and phase.
                            If m_EnablePort1 Then
                                CalculateDrift(m_oNorm.Results.Port1, _
                                               m_DataPort1, _
                                               m_DDRData.PortDDR(0), _
                                               P1.dRef_PhaseOffset)
                            End If
                            If m_EnablePort2 Then
                                CalculateDrift(m_oNorm.Results.Port2, _
                                               m_DataPort2, _
                                               m_DDRData.PortDDR(1), _
                                               P2.dRef_PhaseOffset)
                            End If
                            NextState = enumGainPhaseState.eGainPhase_SetWavelength
                            If glbVars.bIAMAPROTO Then
                                Write(FILE_PW, ".PhaseDrift", m_DDRData.PortDDR(0).PhaseDrift, ".ReferencePhase", m_DDRData.PortDDR(0).ReferencePhase)
                            End If
                        End If
                    End If
                Case enumGainPhaseState.eGainPhase_SetWavelength
                    If glbVars.bIAMAPROTO Then
                        WriteLine(FILE_PW, "eGaínPhase_SetWavelength", iGainPhaseIndex, m_FirstSweepDone)
                    End If

                    If m_oTLS.ThreadProtection(Me.GetType.Name, _
                                               instAg816x.eThreadProtection.eAcquire) Then
                        If bSweepTrigger = False Then
                            bSweepTrigger = True
                            ' The wavelength is computed from the index rather than by adding
                            ' steps, so rounding does not accumulate. With start 10 and step 0.5,
                            ' index 5 gives 12.5, which passes stop 12 and ends the run.
                            dWavelength = Math.Round((m_TLS_StartWavelength + (iGainPhaseIndex * m_TLS_StepWavelength)), 9)
                            If dWavelength > m_TLS_StopWavelength Then
                                bSweepTrigger = False
                                TestComplete = True
                                ' On completion gain-stage auto mode is restored, the m_oTLS lock
                                ' is released, and True is returned directly.
                                m_oPNA.GainStageAutoMode = True
                                m_oTLS.ThreadProtection(Me.GetType.Name, _
                                                        instAg816x.eThreadProtection.eRelease)
                                Return TestComplete
                            End If
                            m_oTLS.SetWavelength(dWavelength, True)
                            If glbVars.bIAMAPROTO Then
                                Write(FILE_PW, dWavelength)
                            End If
                        Else
                            If (m_oTLS.Reg_STB And 32) = 32 Then
                                bSweepTrigger = False
                                LogInformation(dWavelength)
                                ' Before the first collected point, the phase offset is searched
                                ' first and the result goes to dLastPhase.
                                If m_FirstSweepDone Then
                                    NextState = enumGainPhaseState.eGainPhase_Measure
                                Else
                                    NextState = enumGainPhaseState.eFindPhaseOffset
                                    iFindModState = enumGainPhaseState.eGainPhase_Measure
                                End If
                                m_oTLS.ThreadProtection(Me.GetType.Name, _
                                                        instAg816x.eThreadProtection.eRelease)
                                If iGainPhaseIndex = 0 Then
                                    SleepInterval = 200
                                End If
                            Else
                                SleepInterval = 100
                            End If
                        End If
                    End If
                Case enumGainPhaseState.eGainPhase_Measure
                    If glbVars.bIAMAPROTO Then
                        WriteLine(FILE_PW, "eGainPhase_Measure", iGainPhaseIndex)
                    End If
                    If bSweepTrigger = False Then
                        If m_oTLS.ThreadProtection(Me.GetType.Name, _
                                                   instAg816x.eThreadProtection.eAcquire) Then
                            bSweepTrigger = True
                            ' Each enabled port's accumulated dLastPhase becomes its phase offset,
                            ' so the sweep reads phase relative to the previous point. The CW
                            ' frequency comes from P1 when port 1 is enabled, otherwise from P2.
                            If m_EnablePort1 Then
                                m_oPNA.SetPhaseOffset(m_DataPort1, _
                                                      CSng(P1.dLastPhase))
                                m_oPNA.SetCWFrequency(CType(m_DataChannel, instAg880x.enumPNAChannel), _
                                                      P1.dTestModFreq)
                            Else
                                m_oPNA.SetCWFrequency(CType(m_DataChannel, instAg880x.enumPNAChannel), _
                                                      P2.dTestModFreq)
                            End If
                            If m_EnablePort2 Then
                                m_oPNA.SetPhaseOffset(m_DataPort2, _
                                                      CSng(P2.dLastPhase))
                            End If
                            m_oPNA.DoGroupSweep(CType(m_DataChannel, instAg880x.enumPNAChannel), _
                                                CShort(m_PNA_AverageFactor), _
                                                False)
                            NextState = enumGainPhaseState.eGainPhase_Measure
                        End If
                    Else
                        If m_oPNA.SweepComplete(m_DataChannel) Then
                            bSweepTrigger = False
                            ' When a gain stage changed, the switch wavelength is reported and
                            ' m_oTLS is sent back one step to index - 1 while the lock is still
                            ' held. GainStageSwitchHandler releases the lock after that move,
                            ' re-zeroes the phase there and returns to this index, so index 5
                            ' re-zeroes at index 4.
                            If GainStageCheckForSwitch() Then
                                NewData_P1.bGainStageSwitch = m_GainStageSwitch1
                                If m_GainStageSwitch1 Then
                                    NewData_P1.dGainStageSwitchWL = Math.Round(m_TLS_StartWavelength + (iGainPhaseIndex * m_TLS_StepWavelength), 9)
                                End If

                                NewData_P2.bGainStageSwitch = m_GainStageSwitch2
                                If m_GainStageSwitch2 Then
                                    NewData_P2.dGainStageSwitchWL = Math.Round(m_TLS_StartWavelength + (iGainPhaseIndex * m_TLS_StepWavelength), 9)
                                End If

                                m_oTLS.SetWavelength(Math.Round(m_TLS_StartWavelength + ((iGainPhaseIndex - 1) * m_TLS_StepWavelength), 9), True)

                                GSSwitchState = enumGSSwitchState.eWaitOPC_1
                                SleepInterval = 50
                                NextState = enumGainPhaseState.eGainStage_Switch
                            Else
                                ' No switch: the switch fields are cleared, the m_oTLS lock is
                                ' released and the data is read next.
                                NewData_P1.dGainStageSwitchWL = 0
                                NewData_P2.dGainStageSwitchWL = 0
                                NewData_P1.bGainStageSwitch = False
                                NewData_P2.bGainStageSwitch = False
                                m_oTLS.ThreadProtection(Me.GetType.Name, _
                                                        instAg816x.eThreadProtection.eRelease)
                                SleepInterval = 50
                                NextState = enumGainPhaseState.eGainPhase_CollectData
                            End If
                        End If
                    End If
                ' Stays in this state until the handler finishes its sequence, clearing the switch
                ' flags in each call's data.
                Case enumGainPhaseState.eGainStage_Switch
                    If glbVars.bIAMAPROTO Then
                        WriteLine(FILE_PW, "eGainStage_Switch", iGainPhaseIndex)
                    End If
                    If GainStageSwitchHandler(SleepInterval, iGainPhaseIndex, P1.dLastPhase, P2.dLastPhase) Then
                        m_GainStageSwitch1 = False
                        m_GainStageSwitch2 = False
                        NewData_P1.bGainStageSwitch = False
                        NewData_P2.bGainStageSwitch = False
                        NextState = enumGainPhaseState.eGainPhase_CollectData
                    Else
                        NewData_P1.bGainStageSwitch = False
                        NewData_P2.bGainStageSwitch = False
                    End If
                Case enumGainPhaseState.eGainPhase_CollectData
                    If glbVars.bIAMAPROTO Then
                        WriteLine(FILE_PW, "eGainPhase_CollectData", iGainPhaseIndex)
                    End If
                    ' AutoScale only adjusts the display. GetAndSaveData then reads the sweep and
                    ' writes the point's results for this port.
                    If m_EnablePort1 Then
                        m_oPNA.AutoScale(m_DataPort1)
                        GetAndSaveData(dWavelength, _
                                       iGainPhaseIndex, _
                                       P1, _
                                       NewData_P1, _
                                       m_DataPort1, _
                                       tstObject.enumTestPort.ePort1)
                        NewData_P1.iIndex = iGainPhaseIndex
                        ' The low-power warning is passed on only the first time per port in a
                        ' run; later warnings are cleared before returning.
                        If NewData_P1.bLowPowerWarning And Not bLowPowerWarning_P1 Then
                            bLowPowerWarning_P1 = True
                        Else
                            NewData_P1.bLowPowerWarning = False
                        End If
                    End If
                    If m_EnablePort2 Then
                        m_oPNA.AutoScale(m_DataPort2)
                        GetAndSaveData(dWavelength, _
                                       iGainPhaseIndex, _
                                       P2, _
                                       NewData_P2, _
                                       m_DataPort2, _
                                       tstObject.enumTestPort.ePort2)
                        NewData_P2.iIndex = iGainPhaseIndex
                        If NewData_P2.bLowPowerWarning And Not bLowPowerWarning_P2 Then
                            bLowPowerWarning_P2 = True
                        Else
                            NewData_P2.bLowPowerWarning = False
                        End If
                    End If

                    ' The next state is chosen before the index advances. With auto modulation,
                    ' every point after index 0 first re-checks the frequency before the next
                    ' wavelength.
                    If m_EnableAutoModulation And iGainPhaseIndex > 0 Then
                        NextState = enumGainPhaseState.eAutoMod_FindNextModulation
                    ElseIf True AndAlso m_EnableDDR Then
                        NextState = enumGainPhaseState.eDDR_SetRefWavelength
                    Else
                        NextState = enumGainPhaseState.eGainPhase_SetWavelength
                    End If
                    If m_EnableDDR Then
                        If glbVars.bIAMAPROTO Then
                            WriteLine(FILE_PW, "eGainPhase_CollectData", iGainPhaseIndex, m_FirstSweepDone)
                        End If
                        ' With DDR the first pass leaves the index at 0, so point 0 is measured
                        ' again after the first drift reference. The second pass writes the same
                        ' result index and replaces the first value.
                        If m_FirstSweepDone Then
                            iGainPhaseIndex = iGainPhaseIndex + 1
                        Else
                            m_FirstSweepDone = True
                        End If
                    Else
                        iGainPhaseIndex = iGainPhaseIndex + 1
                        m_FirstSweepDone = True
                    End If
                    SleepInterval = 50
                Case enumGainPhaseState.eFindPhaseOffset
                    If glbVars.bIAMAPROTO Then
                        WriteLine(FILE_PW, "eFindPhaseOffset", iGainPhaseIndex)
                    End If
                    ' FindPhaseOffset writes NextState itself. It keeps eFindPhaseOffset until the
                    ' search ends, then moves on to iFindModState.
                    FindPhaseOffset(P1, P2, NextState, iFindModState)
                    SleepInterval = 175
                Case enumGainPhaseState.eAutoMod_StartWL
                    If glbVars.bIAMAPROTO Then
                        WriteLine(FILE_PW, "eAutoMod_StartWL", iGainPhaseIndex)
                    End If
                    ' Three calls make up this state. The first sets the start wavelength and the
                    ' current estimate through eSetWavelength. The second zeroes the phase offset
                    ' there through eFindPhaseOffset. The third hands over to eAutoMod_StepWL.
                    If Not bFirstPass Then
                        bFirstPass = True
                        If m_EnablePort1 And m_EnablePort2 And m_EnableAutoModulation Then
                            ' bWarningLogged is never reset, so this message appears once per
                            ' instance.
                            If Not bWarningLogged Then
                                bWarningLogged = True
                                CheckStatusMsg = True
                                StatusMsg = New ODACommon.StatusEntry(EventLogEntryType.Information, _
                                         "Auto Modulation based on Port1.", _
                                         "When both ports are enabled, decisions on Modulation Frequency will be based on Port 1 data.  If Port 2 has a more aggressive Group Delay slope then Port 1, Port 2 may display misleading results.")
                            End If
                        End If
                        dRefWL = m_TLS_StartWavelength
                        StoreState = enumGainPhaseState.eAutoMod_StartWL
                        NextState = enumGainPhaseState.eSetWavelength
                        m_oPNA.SetCWFrequency(CType(m_DataChannel, instAg880x.enumPNAChannel), dFrequencyEstimate)
                    Else
                        If bSweepComplete = False Then
                            bSweepComplete = True
                            P1.dTestModFreq = dFrequencyEstimate
                            P2.dTestModFreq = dFrequencyEstimate
                            iFindModState = enumGainPhaseState.eAutoMod_StartWL
                            NextState = enumGainPhaseState.eFindPhaseOffset
                        Else
                            bSweepComplete = False
                            bFirstPass = False
                            NextState = enumGainPhaseState.eAutoMod_StepWL
                        End If
                    End If
                Case enumGainPhaseState.eAutoMod_StepWL
                    If glbVars.bIAMAPROTO Then
                        WriteLine(FILE_PW, "eAutoMod_StepWL", iGainPhaseIndex)
                    End If
                    ' Moves one step past the start and takes a single sweep. Its mean phase,
                    ' relative to the offset just zeroed at the start, becomes dPhaseCal, the
                    ' phase change over one step.
                    If Not bFirstPass Then
                        bFirstPass = True
                        dRefWL = m_TLS_StartWavelength + m_TLS_StepWavelength
                        StoreState = enumGainPhaseState.eAutoMod_StepWL
                        NextState = enumGainPhaseState.eSetWavelength
                    Else
                        If bSweepComplete = False Then
                            bSweepComplete = True
                            m_oPNA.DoSingleSweep(CType(Me.m_DataChannel, instAg880x.enumPNAChannel), _
                                                 False)
                            NextState = enumGainPhaseState.eAutoMod_StepWL
                        Else
                            If m_oPNA.SweepComplete(m_DataChannel) Then
                                dPhaseCal = GetMeanPhaseOfEnabledPort()
                                bSweepComplete = False
                                bFirstPass = False
                                NextState = enumGainPhaseState.eAutoMod_FindFirstModulation
                            End If
                        End If
                    End If
                Case enumGainPhaseState.eAutoMod_FindFirstModulation
                    If glbVars.bIAMAPROTO Then
                        WriteLine(FILE_PW, "eAutoMod_FindFirstModulation", iGainPhaseIndex)
                    End If
                    Dim ModulationFrequency As Double

                    ' Scales the frequency so one step gives 180 - margin degrees. Margin 170,
                    ' estimate 5e6 and dPhaseCal 2 give |10 * 5e6 / 2| = 2.5e7. A dPhaseCal of 0
                    ' gives infinity, which the clamp turns into the upper limit.
                    ModulationFrequency = Math.Abs(((180 - m_PNA_PhaseMargin) * dFrequencyEstimate) / dPhaseCal)
                    If ModulationFrequency > m_PNA_MaxModFreqLimit Then
                        ModulationFrequency = m_PNA_MaxModFreqLimit
                    ElseIf ModulationFrequency < m_PNA_MinModFreqLimit Then
                        ModulationFrequency = m_PNA_MinModFreqLimit
                    End If

                    ' Refines while the measured step phase is more than 0.5 degree from the
                    ' 10-degree target, for at most 10 refinements. dPhaseCal 2 is 8 away, so the
                    ' search repeats at 2.5e7. After ten refinements the last clamped value is
                    ' used as it is.
                    If Math.Abs((180 - m_PNA_PhaseMargin) - Math.Abs(dPhaseCal)) > 0.5 And iFrequencyCounter < 10 Then
                        iFrequencyCounter += 1
                        dFrequencyEstimate = ModulationFrequency
                        NextState = enumGainPhaseState.eAutoMod_StartWL
                    Else
                        ' ClearAllData also zeroes dLastPhase and dAccumTauPhase. Because
                        ' m_FirstSweepDone is still false, the phase offset is searched again
                        ' before point 0.
                        P1.ClearAllData(ModulationFrequency)
                        P2.ClearAllData(ModulationFrequency)
                        NextState = enumGainPhaseState.eTimeEstimation
                    End If
                    ' The chosen frequency, or the next trial frequency, is sent in both branches.
                    m_oPNA.SetCWFrequency(CType(m_DataChannel, instAg880x.enumPNAChannel), _
                                          ModulationFrequency)
                Case enumGainPhaseState.eAutoMod_FindNextModulation
                    If glbVars.bIAMAPROTO Then
                        WriteLine(FILE_PW, "eAutoMod_FindNextModulation", iGainPhaseIndex)
                    End If
                    ' Port 1 drives the decision when it is enabled, and port 2 then copies its
                    ' frequency. Otherwise port 2 decides alone.
                    If m_EnablePort1 Then
                        DetermineNextModulationFrequency(P1, NextState, iFindModState)
                        If m_EnablePort2 Then
                            P2.dTestModFreq = P1.dTestModFreq
                        End If
                    Else
                        DetermineNextModulationFrequency(P2, NextState, iFindModState)
                    End If
                Case Else
                    ' An unknown state resets to eInit before the exception, so a later call
                    ' starts over. The message names the unknown state.
                    Dim sInvalidState As String = NextState.ToString
                    ' Every named member has its own case, so only an undefined numeric value
                    ' reaches this branch.
                    NextState = enumGainPhaseState.eInit
                    Throw New ODA_Exception(1400, _
                                            "GainPhase Engine entered invalid state (" & _
                                            sInvalidState & ")")
            End Select
        Catch ex As ODA_VISAException
            If (ex.Number = 1000) Or _
               (ex.Number = 1001) Then
                'Do Nothing - Assume Demo Mode
            Else
                ' Any other error sets DoCleanup, so Finally clears the trigger flags and releases
                ' both instrument locks before the exception leaves Run.
                DoCleanup = True
                Throw New ODA_VISAException(ex.Number, ex.Message)
            End If
        Catch ex As ODA_Exception
            DoCleanup = True
            ' A new exception carries the same number and message.
            Throw New ODA_Exception(ex.Number, ex.Message)
        Catch ex As Exception
            DoCleanup = True
            Throw New ODA_Exception(UN_ERROR, ex.Message)
        Finally
            ' Only the trigger flags are cleared here; NextState keeps its value, so a later call
            ' resumes in the same state.
            If DoCleanup Then
                bSweepTrigger = False
                bFirstPass = False
                bSweepComplete = False
                m_oTLS.ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.eRelease)
                m_oTS.ThreadProtection(Me.GetType.Name, instAgTestSet.eThreadProtection.eRelease)
            End If
        End Try

        Return TestComplete
    End Function

    ''' <summary>
    ''' Runs the gain-stage recovery, one step per call. It returns True only when the final group
    ''' sweep completes, and False at every other step, including whenever m_EnableGainStage is
    ''' false. The caller must have commanded m_oTLS to the previous wavelength with its lock held.
    ''' PhaseOffset_P1 and PhaseOffset_P2 are ByRef on the caller's dLastPhase, so re-zeroed offsets
    ''' carry into later points.
    ''' </summary>
    Private Function GainStageSwitchHandler(ByRef iSleepInterval As Integer, _
                                            ByVal iWLIndex As Integer, _
                                            ByRef PhaseOffset_P1 As Double, _
                                            ByRef PhaseOffset_P2 As Double) As Boolean
        ' Marks that a sweep has been started in the current sub-state. It is cleared when each
        ' sweep sub-state ends, so the next one starts its own sweep.
        Static bNewValue As Boolean

        Dim dPNA_Data_Phase() As Double
        Dim dPhaseSmoothed() As Double
        Dim dPhase_1() As Double

        Dim iWaitTime As TimeSpan

        Try
            If m_EnableGainStage Then
                GainStageSwitchHandler = False
                Select Case GSSwitchState
                    Case enumGSSwitchState.eWaitOPC_1
                        ' Releases the m_oTLS lock the caller still holds once Reg_STB shows bit
                        ' value 32 set.
                        If (m_oTLS.Reg_STB And 32) = 32 Then
                            m_oTLS.ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.eRelease)
                            bNewValue = False
                            GSSwitchState = enumGSSwitchState.eWait5
                        End If
                    Case enumGSSwitchState.eWait5
                        ' Waits more than 5 seconds from the stage change stamped in
                        ' GainStageCheckForSwitch. A sweep still running then is aborted, and a
                        ' longer wait is requested.
                        iWaitTime = DateTime.Now.Subtract(m_GainStageSwitchTimer)
                        If iWaitTime.TotalSeconds > 5 Then
                            If Not m_oPNA.SweepComplete(Me.m_DataChannel) Then
                                m_oPNA.Abort(CType(Me.m_DataChannel, instAg880x.enumPNAChannel), True)
                                iSleepInterval = 800
                            End If
                            GSSwitchState = enumGSSwitchState.eZeroPhaseDetector
                        End If
                    Case enumGSSwitchState.eZeroPhaseDetector
                        If m_oTLS.ThreadProtection(Me.GetType.Name, _
                                                   instAg816x.eThreadProtection.eAcquire) Then
                            If Not bNewValue Then
                                m_oPNA.DoSingleSweep(Me.m_DataChannel, False)
                                bNewValue = True
                            Else
                                If m_oPNA.SweepComplete(Me.m_DataChannel) Then
                                    If m_EnablePort1 Then
                                        m_oPNA.GetOpticalPowerAndPhase(m_DataPort1, dPNA_Data_Phase, dPhaseSmoothed)
                                        PDA_CorrectPhaseArray(True, _
                                                              m_oNorm.Results.Port1, _
                                                              dPNA_Data_Phase, _
                                                              dPhaseSmoothed, _
                                                              dPhase_1)
                                        ' The corrected mean phase is folded into the offset. A
                                        ' previous offset of 350 plus a mean of 20 gives 370 Mod
                                        ' 360 = 10. A negative sum keeps its sign, since VB Mod
                                        ' follows the dividend.
                                        PhaseOffset_P1 = (PhaseOffset_P1 + Mean(dPhase_1)) Mod 360
                                        m_oPNA.SetPhaseOffset(m_DataPort1, _
                                                              CSng(PhaseOffset_P1))
                                        dPNA_Data_Phase = Nothing
                                        dPhaseSmoothed = Nothing
                                        dPhase_1 = Nothing
                                    End If

                                    If m_EnablePort2 Then
                                        m_oPNA.GetOpticalPowerAndPhase(m_DataPort2, dPNA_Data_Phase, dPhaseSmoothed)
                                        PDA_CorrectPhaseArray(True, _
                                                              m_oNorm.Results.Port2, _
                                                              dPNA_Data_Phase, _
                                                              dPhaseSmoothed, _
                                                              dPhase_1)
                                        PhaseOffset_P2 = (PhaseOffset_P2 + Mean(dPhase_1)) Mod 360
                                        m_oPNA.SetPhaseOffset(m_DataPort2, _
                                                              CSng(PhaseOffset_P2))
                                        dPNA_Data_Phase = Nothing
                                        dPhaseSmoothed = Nothing
                                        dPhase_1 = Nothing
                                    End If
                                    m_oTLS.ThreadProtection(Me.GetType.Name, _
                                                            instAg816x.eThreadProtection.eRelease)
                                    bNewValue = False
                                    GSSwitchState = enumGSSwitchState.eSetCurrentWL
                                End If
                            End If
                        End If
                    Case enumGSSwitchState.eSetCurrentWL
                        If m_oTLS.ThreadProtection(Me.GetType.Name, _
                                                   instAg816x.eThreadProtection.eAcquire) Then
                            ' Returns m_oTLS to the point's own wavelength. The lock acquired here
                            ' is released in eWaitOPC_2.
                            m_oTLS.SetWavelength(Math.Round(m_TLS_StartWavelength + (iWLIndex * m_TLS_StepWavelength), 9), True)

                            GSSwitchState = enumGSSwitchState.eWaitOPC_2
                        End If
                    Case enumGSSwitchState.eWaitOPC_2
                        If (m_oTLS.Reg_STB And 32) = 32 Then
                            m_oTLS.ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.eRelease)

                            GSSwitchState = enumGSSwitchState.eSweep
                        End If
                    Case enumGSSwitchState.eSweep
                        If m_oTLS.ThreadProtection(Me.GetType.Name, _
                                                  instAg816x.eThreadProtection.eAcquire) Then
                            If bNewValue = False Then
                                ' A group sweep with count 1. When it completes, the state returns
                                ' to eWaitOPC_1, ready for the next switch.
                                m_oPNA.DoGroupSweep(m_DataChannel, 1, False)
                                bNewValue = True
                            Else
                                If m_oPNA.SweepComplete(m_DataChannel) Then
                                    m_oTLS.ThreadProtection(Me.GetType.Name, _
                                                            instAg816x.eThreadProtection.eRelease)
                                    bNewValue = False
                                    GSSwitchState = enumGSSwitchState.eWaitOPC_1
                                    GainStageSwitchHandler = True
                                End If
                            End If
                        End If
                End Select
            End If

        Catch ex As Exception
            Console.WriteLine(ex.ToString)
            ' The return value is set before the rethrow, but Run sees only the exception.
            GainStageSwitchHandler = True
            Throw New ODA_Exception(UN_ERROR, ex.Message)

        End Try
    End Function

    ''' <summary>
    ''' Decides, from a port's mean log-magnitude, whether to move to the stage the m_oPNA lookup
    ''' suggests. A new stage 3, or 1 coming from 3, is judged against the high switch point; a new
    ''' stage 0, or 1 coming from 0, against the low one. Either switches only when the mean lies
    ''' more than 1.2 from that point, except that direct jumps from 0 to 3 or 3 to 0 always switch.
    ''' Other changes, such as to stage 2, keep the current stage.
    ''' </summary>
    Private Function GainStageSwitchLogic(ByVal dMeanGain As Double, _
                                          ByRef iCurrentGainStage As Integer, _
                                          ByVal ePort As tstObject.enumTestPort) As Boolean
        Dim bGainStageSwitch As Boolean = False
        Dim iGainStage As Integer
        Dim eSource As instAg880x.enumPNASource

        Try
            If m_EnableGainStage Then
                If ePort = tstObject.enumTestPort.ePort1 Then
                    iGainStage = m_oPNA.GainStage_FindGainStageForValue(dMeanGain, _
                                                                        instAg880x.enumPNASource.eA)
                    eSource = instAg880x.enumPNASource.eA
                Else
                    iGainStage = m_oPNA.GainStage_FindGainStageForValue(dMeanGain, _
                                                                        instAg880x.enumPNASource.eB)
                    eSource = instAg880x.enumPNASource.eB
                End If

                If iGainStage <> iCurrentGainStage Then
                    If iGainStage = 3 Or (iGainStage = 1 And iCurrentGainStage = 3) Then
                        ' Example: a high point of -10 and a mean of -12 differ by 2, so the stage
                        ' switches. A mean of -10.5 differs by 0.5 and the current stage is kept.
                        If Math.Abs(m_oPNA.GainStageSwitchPointHigh(eSource) - dMeanGain) > 1.2 Then
                            bGainStageSwitch = True
                        ElseIf iGainStage = 3 And iCurrentGainStage = 0 Then
                            bGainStageSwitch = True
                        End If
                    ElseIf iGainStage = 0 Or (iGainStage = 1 And iCurrentGainStage = 0) Then
                        If Math.Abs(m_oPNA.GainStageSwitchPointLow(eSource) - dMeanGain) > 1.2 Then
                            bGainStageSwitch = True
                        ElseIf iGainStage = 0 And iCurrentGainStage = 3 Then
                            bGainStageSwitch = True
                        End If
                    End If
                End If
                If bGainStageSwitch Then
                    ' The port's current stage is updated only when a switch is decided, so a
                    ' rejected change is evaluated again on the next point.
                    iCurrentGainStage = iGainStage
                End If
                Return bGainStageSwitch
            Else
                Return False
            End If
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
            GainStageSwitchLogic = False
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reads each enabled port's mean log-magnitude and lets GainStageSwitchLogic decide. On any
    ''' change it writes the stages to m_oPNA, starts a single sweep and stamps
    ''' m_GainStageSwitchTimer for the 5-second wait in GainStageSwitchHandler.
    ''' </summary>
    Private Function GainStageCheckForSwitch() As Boolean
        Dim dMeanGain As Double

        Try
            If m_EnableGainStage Then
                ' Both flags are cleared on each call, so Run reports only the switches decided
                ' for this point.
                m_GainStageSwitch1 = False
                m_GainStageSwitch2 = False
                If m_EnablePort1 Then
                    dMeanGain = m_oPNA.GetMean(m_DataPort1, AgilentPNA835x.NADataFormat.naDataFormat_LogMag)
                    m_GainStageSwitch1 = GainStageSwitchLogic(dMeanGain, _
                                                              m_CurrentGainStage1, _
                                                              tstObject.enumTestPort.ePort1)
                End If

                If m_EnablePort2 Then
                    dMeanGain = m_oPNA.GetMean(m_DataPort2, AgilentPNA835x.NADataFormat.naDataFormat_LogMag)
                    m_GainStageSwitch2 = GainStageSwitchLogic(dMeanGain, _
                                                              m_CurrentGainStage2, _
                                                              tstObject.enumTestPort.ePort2)
                End If

                If m_GainStageSwitch1 Or m_GainStageSwitch2 Then
                    ' eAllPorts writes both stages in one call; otherwise only the selected port's
                    ' stage is written.
                    If m_Port = tstObject.enumTestPort.eAllPorts Then
                        m_oPNA.GainStageAdvanced_Set2Port(m_CurrentGainStage1, _
                                                          m_CurrentGainStage2)
                    ElseIf m_Port = tstObject.enumTestPort.ePort1 Then
                        m_oPNA.GainStageAdvanced(instAg880x.enumGainStageChannels.eA) = m_CurrentGainStage1
                    Else
                        m_oPNA.GainStageAdvanced(instAg880x.enumGainStageChannels.eB) = m_CurrentGainStage2
                    End If
                    m_oPNA.DoSingleSweep(m_DataChannel, False)
                    m_GainStageSwitchTimer = DateTime.Now
                    GainStageCheckForSwitch = m_GainStageSwitch1 Or m_GainStageSwitch2
                Else
                    GainStageCheckForSwitch = False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
            GainStageCheckForSwitch = False
            Throw New ODA_Exception(UN_ERROR, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Port 1 takes precedence when both ports are enabled, matching the auto-modulation message
    ''' shown to the user.
    ''' </summary>
    Private Function GetMeanPhaseOfEnabledPort() As Double
        If m_EnablePort1 Then
            GetMeanPhaseOfEnabledPort = m_oPNA.GetMean(m_DataPort1, _
                                                       AgilentPNA835x.NADataFormat.naDataFormat_Phase)
        Else
            GetMeanPhaseOfEnabledPort = m_oPNA.GetMean(m_DataPort2, _
                                                       AgilentPNA835x.NADataFormat.naDataFormat_Phase)
        End If
    End Function

    ''' <summary>
    ''' Undoes a single jump of more than 180 degrees against the previous raw point, and index 0
    ''' resets that reference. Example: last 170 and new -175 differ by -345, so 360 is added and
    ''' 185 returned. The stored reference is the raw input, not the adjusted value.
    ''' </summary>
    Private Function RemovePhaseWrapping(ByVal dNewPhasePoint As Double, _
                                         ByVal iIndex As Integer) As Double
        Static dLastPhasePoint As Double
        Dim iDeltaPi As Long = 0

        If iIndex = 0 Then
            dLastPhasePoint = dNewPhasePoint
        End If
        If dNewPhasePoint - dLastPhasePoint < -180 Then
            iDeltaPi = 360
        End If
        If dNewPhasePoint - dLastPhasePoint > 180 Then
            iDeltaPi = -360
        End If
        RemovePhaseWrapping = dNewPhasePoint + iDeltaPi
        dLastPhasePoint = dNewPhasePoint
    End Function

    ''' <summary>
    ''' Reads one port's sweep, runs PDA_CorrectPhaseArray, smooths the traces and compares their
    ''' means with the port's stored reference. A reference of exactly 0 gain and 0 phase counts as
    ''' unset, so the first call after Setup records it and reports zero drift. Example: reference
    ''' phase 12 and a current mean of 11.5 give PhaseDrift 0.5. With DDR off, both drifts and the
    ''' passed offset are zeroed. Errors are swallowed and the previous drift stays.
    ''' </summary>
    Private Sub CalculateDrift(ByVal oNorm As ODANormPort, _
                               ByVal iDataChannel As Integer, _
                               ByRef PortDDR As structPortDDR, _
                               ByRef dLastPhaseOffset As Double)
        Dim dPNA_Data_Phase() As Double
        Dim adPhaseArraySmoothed() As Double
        Dim adGainArraySmoothed() As Double
        Dim adGainArray() As Double
        Dim adPhaseArray() As Double
        Try
            If m_EnableDDR Then
                m_oPNA.GetOpticalPowerAndPhase(iDataChannel, _
                                               dPNA_Data_Phase, _
                                               adGainArray)
                PDA_CorrectPhaseArray(Not m_EnableAutoModulation, _
                                      oNorm, _
                                      dPNA_Data_Phase, _
                                      adGainArray, _
                                      adPhaseArray)
                m_SmoothFIR.Smooth(adPhaseArray, m_adKernel, adPhaseArraySmoothed)
                m_SmoothFIR.Smooth(dPNA_Data_Phase, m_adKernel, adGainArraySmoothed)
                If PortDDR.ReferenceGain = 0 And _
                   PortDDR.ReferencePhase = 0 Then
                    PortDDR.ReferencePhase = Mean(adPhaseArraySmoothed)
                    PortDDR.PhaseDrift = 0
                    PortDDR.ReferenceGain = Mean(adGainArraySmoothed)
                    PortDDR.GainDrift = 0
                Else
                    PortDDR.PhaseDrift = PortDDR.ReferencePhase _
                                                - Mean(adPhaseArraySmoothed)

                    PortDDR.GainDrift = PortDDR.ReferenceGain _
                                                - Mean(adGainArraySmoothed)

                End If
            Else
                PortDDR.PhaseDrift = 0
                PortDDR.GainDrift = 0
                dLastPhaseOffset = 0
            End If
        Catch ex As Exception
            'do nothing
        Finally
            adGainArray = Nothing
            adPhaseArraySmoothed = Nothing
            adPhaseArray = Nothing
            dPNA_Data_Phase = Nothing
            adGainArraySmoothed = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Per-port running state for one run. dLastPhase is the offset built up point by point,
    ''' dMeanPhase the latest mean phase, dAccumTauPhase the summed group delay, dTestModFreq the
    ''' frequency in use, and dRef_PhaseOffset the offset for the DDR reference sweeps.
    ''' </summary>
    Private Structure structPortParameters
        Public dLastPhase As Double
        Public dMeanPhase As Double
        Public dAccumTauPhase As Double
        Public dTestModFreq As Double
        Public dRef_PhaseOffset As Double

        ''' <summary>
        ''' dRef_PhaseOffset is left untouched, so the DDR reference offset survives a frequency
        ''' change.
        ''' </summary>
        Public Sub ClearAllData(ByVal dPNA_TestModFreq As Double)
            dLastPhase = 0
            dMeanPhase = 0
            dAccumTauPhase = 0
            dTestModFreq = dPNA_TestModFreq
        End Sub
    End Structure

    Private Structure structPortDDR
        Dim ReferencePhase As Double
        Dim PhaseDrift As Double
        Dim ReferenceGain As Double
        Dim GainDrift As Double
    End Structure

    ''' <summary>
    ''' Iterates the phase offset of each enabled port until its smoothed mean phase is near zero,
    ''' using one sweep over two calls per iteration. Convergence needs a mean within 0.1 degree, a
    ''' spread under 0.01 in the FIFO's values and at least two sweeps. More than 10 sweeps end the
    ''' search anyway. The result goes to the port fields chosen by eFOStoreState, and eNextState is
    ''' set back to that state.
    ''' </summary>
    Private Sub FindPhaseOffset(ByRef sPortParams_P1 As structPortParameters, _
                                ByRef sPortParams_P2 As structPortParameters, _
                                ByRef eNextState As enumGainPhaseState, _
                                ByRef eFOStoreState As enumGainPhaseState)

        ' Static locals persist between calls and across every caller of this search. The
        ' completion branch resets them all, so the next search starts from a zero offset.
        Static FIFO_P1_Phase As New fifoDouble(3)
        Static FIFO_P2_Phase As New fifoDouble(3)
        Static bSweepTrigger As Boolean
        Static bPort1Done As Boolean
        Static bPort2Done As Boolean
        Static dPhaseOffset_P1 As Double
        Static dPhaseOffset_P2 As Double
        Static dIterations As Double
        Static dLastGain_P1 As Double
        Static dLastGain_P2 As Double

        Dim bCleanUp As Boolean

        Dim dPNA_Data_Power() As Double
        Dim dPNA_Data_Phase() As Double
        Dim dNearZeroPhasePoint As Double
        Dim dPhaseMean As Double
        Dim dStdDev As Double
        Dim aPhaseArray() As Double
        Dim aPhaseArraySmoothed() As Double
        Dim aGainArray() As Double
        Dim aGainArraySmoothed() As Double
        Dim aArrayForStdDev() As Double

        Try
            ' Without the m_oTLS lock the state stays eFindPhaseOffset and nothing else happens.
            ' With it, the lock is held from sweep start to completion.
            If m_oTLS.ThreadProtection(Me.GetType.Name, _
                                      instAg816x.eThreadProtection.eAcquire) Then
                If Not bSweepTrigger Then
                    bSweepTrigger = True
                    ' A disabled or already converged port is marked done here, so the exit test
                    ' depends only on the ports still searching.
                    If m_EnablePort1 And Not bPort1Done Then
                        m_oPNA.SetPhaseOffset(m_DataPort1, CType(dPhaseOffset_P1 Mod 360, Single))
                    Else
                        bPort1Done = True
                    End If
                    If m_EnablePort2 And Not bPort2Done Then
                        m_oPNA.SetPhaseOffset(m_DataPort2, CType(dPhaseOffset_P2 Mod 360, Single))
                    Else
                        bPort2Done = True
                    End If
                    m_oPNA.DoSingleSweep(m_DataChannel, False)
                Else
                    If m_oPNA.SweepComplete(m_DataChannel) Then
                        bSweepTrigger = False
                        m_oTLS.ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.eRelease)
                        ' dIterations counts sweeps shared by both ports, so the two-sweep minimum
                        ' and the limit of 10 apply to the search as a whole.
                        dIterations += 1

                        If m_EnablePort1 And Not bPort1Done Then
                            m_oPNA.GetOpticalPowerAndPhase(m_DataPort1, dPNA_Data_Power, dPNA_Data_Phase)
                            PDA_CorrectPhaseArray(Not m_EnableAutoModulation, _
                                                  m_oNorm.Results.Port1, _
                                                  dPNA_Data_Power, _
                                                  dPNA_Data_Phase, _
                                                  aPhaseArray)
                            m_SmoothFIR.Smooth(aPhaseArray, m_adKernel, aPhaseArraySmoothed)
                            dNearZeroPhasePoint = Mean(aPhaseArraySmoothed)

                            ' When the phase trace spans more than 300 degrees peak to peak, the
                            ' offset moves a fixed 90 degrees instead of by the mean. Otherwise
                            ' the mean is added: means of 37.2 and then 0.05 leave an offset of
                            ' 37.25.
                            If m_oPNA.GetPeakToPeak(m_DataPort1, AgilentPNA835x.NADataFormat.naDataFormat_Phase) > 300 Then
                                dPhaseOffset_P1 += 90
                            Else
                                dPhaseOffset_P1 += dNearZeroPhasePoint
                            End If

                            dPhaseMean = Mean(dPNA_Data_Power)
                            FIFO_P1_Phase.Add(dPhaseMean)
                            aArrayForStdDev = FIFO_P1_Phase.GetArray
                            dStdDev = StdDev(aArrayForStdDev)
                            ' The Mod 360 on convergence keeps the stored offset within one turn.
                            If Math.Abs(dNearZeroPhasePoint) < 0.1 And dStdDev < 0.01 And dIterations >= 2 Then
                                Console.WriteLine("PhaseOffset Iterations = " & _
                                                  dIterations.ToString & _
                                                  " NearZeroPhase = " & _
                                                  dNearZeroPhasePoint & _
                                                  " Gain StdDev = " & _
                                                  dStdDev.ToString)

                                dPhaseOffset_P1 = dPhaseOffset_P1 Mod 360
                                bPort1Done = True
                            Else
                                dLastGain_P1 = dPhaseMean
                            End If
                            dPNA_Data_Power = Nothing
                            dPNA_Data_Phase = Nothing
                            aPhaseArray = Nothing
                            aPhaseArraySmoothed = Nothing
                        End If

                        If m_EnablePort2 And Not bPort2Done Then
                            m_oPNA.GetOpticalPowerAndPhase(m_DataPort2, aGainArray, aGainArraySmoothed)
                            PDA_CorrectPhaseArray(Not m_EnableAutoModulation, _
                                                  m_oNorm.Results.Port2, _
                                                  aGainArray, _
                                                  aGainArraySmoothed, _
                                                  aPhaseArraySmoothed)
                            m_SmoothFIR.Smooth(aPhaseArraySmoothed, m_adKernel, aPhaseArray)
                            dNearZeroPhasePoint = Mean(aPhaseArray)

                            If m_oPNA.GetPeakToPeak(m_DataPort2, AgilentPNA835x.NADataFormat.naDataFormat_Phase) > 300 Then
                                dPhaseOffset_P2 += 90
                            Else
                                dPhaseOffset_P2 += dNearZeroPhasePoint
                            End If

                            dPhaseMean = Mean(aGainArray)
                            FIFO_P2_Phase.Add(dPhaseMean)
                            aArrayForStdDev = FIFO_P2_Phase.GetArray
                            dStdDev = StdDev(aArrayForStdDev)
                            If Math.Abs(dNearZeroPhasePoint) < 0.1 And dStdDev < 0.01 And dIterations >= 2 Then
                                dPhaseOffset_P2 = dPhaseOffset_P2 Mod 360
                                bPort2Done = True
                            Else
                                dLastGain_P2 = dPhaseMean
                            End If
                            aGainArray = Nothing
                            aGainArraySmoothed = Nothing
                            aPhaseArraySmoothed = Nothing
                            aPhaseArray = Nothing
                        End If
                        ' Reaching more than 10 sweeps ends the search with whatever offsets were
                        ' reached; the failure is written only to the console.
                        If (bPort1Done And bPort2Done) Or (dIterations > 10) Then
                            If dIterations > 10 Then
                                Console.WriteLine("Find Phase Offset Failed on Iterations!  Near Zero = " & dNearZeroPhasePoint.ToString & _
                                    " StdDevGain = " & dStdDev.ToString)
                            End If
                            ' Only a search started for the DDR reference writes dRef_PhaseOffset;
                            ' all others write dLastPhase. Both ports' fields are written, and a
                            ' disabled port's offset is 0.
                            Select Case eFOStoreState
                                Case enumGainPhaseState.eDDR_MeasureRef
                                    sPortParams_P1.dRef_PhaseOffset = dPhaseOffset_P1
                                    sPortParams_P2.dRef_PhaseOffset = dPhaseOffset_P2
                                Case Else
                                    sPortParams_P1.dLastPhase = dPhaseOffset_P1
                                    sPortParams_P2.dLastPhase = dPhaseOffset_P2
                            End Select
                            If m_EnablePort1 Then
                                m_oPNA.SetPhaseOffset(m_DataPort1, CType(dPhaseOffset_P1, Single))
                            End If
                            If m_EnablePort2 Then
                                m_oPNA.SetPhaseOffset(m_DataPort2, CType(dPhaseOffset_P2, Single))
                            End If
                            dIterations = 0
                            bPort1Done = False
                            dPhaseOffset_P1 = 0
                            bPort2Done = False
                            dPhaseOffset_P2 = 0
                            dLastGain_P1 = 0
                            dLastGain_P2 = 0
                            FIFO_P1_Phase.Clear(3)
                            FIFO_P2_Phase.Clear(3)
                            ' With gain stages enabled, auto mode is turned off and the stages
                            ' m_oPNA holds are read back as the starting stages for
                            ' GainStageSwitchLogic.
                            If m_EnableGainStage Then
                                m_oPNA.GainStageAutoMode = False
                                If m_EnablePort1 Then
                                    m_CurrentGainStage1 = m_oPNA.GainStageAdvanced(instAg880x.enumGainStageChannels.eA)
                                End If
                                If m_EnablePort2 Then
                                    m_CurrentGainStage2 = m_oPNA.GainStageAdvanced(instAg880x.enumGainStageChannels.eB)
                                End If
                            End If
                            eNextState = eFOStoreState
                        Else
                            eNextState = enumGainPhaseState.eFindPhaseOffset
                        End If
                    End If
                End If
            Else
                eNextState = enumGainPhaseState.eFindPhaseOffset
            End If

        Catch ex As System.Exception
            ' Only the trigger is cleared on error; the iteration count and offsets keep their
            ' values.
            bCleanUp = True
            Throw New ODA_Exception(UN_ERROR, ex.Message)
        Finally
            If bCleanUp Then
                bSweepTrigger = False
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Checks the last point's mean phase against the accepted band. If the phase is outside it,
    ''' the method computes a new clamped frequency. A changed frequency is sent to m_oPNA and the
    ''' phase offset is searched again before the next wavelength. Otherwise the run goes straight
    ''' on to the DDR reference or the next wavelength. iRetryCount counts consecutive means of
    ''' exactly 0 and resets when a mean falls inside the band.
    ''' </summary>
    Private Sub DetermineNextModulationFrequency(ByRef AutoModPort As structPortParameters, _
                                   ByRef eNextState As enumGainPhaseState, _
                                   ByRef eFOStoreState As enumGainPhaseState)
        Static iRetryCount As Integer
        Dim dModulationFrequency As Double
        Dim bChanged As Boolean
        Dim absDelta As Double

        absDelta = Math.Abs(AutoModPort.dMeanPhase)
        ' With margin 170 the band is 5 < |phase| < 95, so a mean of 20 keeps the frequency.
        If absDelta > 5 And absDelta < (180 - (m_PNA_PhaseMargin / 2)) Then
            iRetryCount = 0
            bChanged = False
        ElseIf AutoModPort.dMeanPhase = 0 Then
            If iRetryCount < 10 Then
                iRetryCount += 1
                bChanged = True
            Else
                Throw New ODA_Exception(UN_ERROR, _
                                        "The auto-modulation algorigth is unable to determine the optimum modulation frequency.  Please set modulation frequency manually.")
            End If
        Else
            ' Example: a mean of 100 at 1e8 gives |10 * 1e8 / 100| = 1e7. A mean of 2 at 2.5e7
            ' gives 1.25e8, clamped to 2.5e9 at most.
            dModulationFrequency = Math.Abs(((180 - m_PNA_PhaseMargin) * AutoModPort.dTestModFreq) / AutoModPort.dMeanPhase)
            If dModulationFrequency >= m_PNA_MaxModFreqLimit Then
                dModulationFrequency = m_PNA_MaxModFreqLimit
            End If
            If dModulationFrequency <= m_PNA_MinModFreqLimit Then
                dModulationFrequency = m_PNA_MinModFreqLimit
            End If
            ' Stays False when clamping returns the current value, for example when the frequency
            ' is already at a limit.
            bChanged = Not (dModulationFrequency = AutoModPort.dTestModFreq)
            AutoModPort.dTestModFreq = dModulationFrequency

        End If

        'd) send instruction to PNA with new estimated modulation frequency
        If bChanged Then
            ' The new frequency is sent at once, and the offset search ends by returning to the
            ' DDR reference or to the wavelength step.
            m_oPNA.SetCWFrequency(CType(m_DataChannel, instAg880x.enumPNAChannel), _
                                  AutoModPort.dTestModFreq)
            If m_EnableDDR Then
                eFOStoreState = enumGainPhaseState.eDDR_SetRefWavelength
            Else
                eFOStoreState = enumGainPhaseState.eGainPhase_SetWavelength
            End If

            eNextState = enumGainPhaseState.eFindPhaseOffset
        Else
            If m_EnableDDR Then
                eNextState = enumGainPhaseState.eDDR_SetRefWavelength
            Else
                eNextState = enumGainPhaseState.eGainPhase_SetWavelength
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads one port's sweep and turns it into the point's results. It applies PDA correction,
    ''' smooths gain and phase, adds the DDR drift, and advances the running phase offset and
    ''' accumulated group delay. In PMD mode outside normalization it also derives PMD and PDL.
    ''' Results are written by Index, so a repeated index replaces the earlier value. Exceptions are
    ''' rethrown as System.Exception with the same message.
    ''' </summary>
    Private Sub GetAndSaveData(ByVal dWavelength As Double, _
                               ByVal Index As Integer, _
                               ByRef PortParams As structPortParameters, _
                               ByRef NewData As structUpdateData, _
                               ByVal iMeasNum As Integer, _
                               ByVal ePort As tstObject.enumTestPort)
        Dim dPNA_Data_Gain() As Double
        Dim dPNA_Data_Phase() As Double
        Dim dPhaseArraySmoothed() As Double
        Dim dGainArraySmoothed() As Double
        Dim dPhaseArray() As Double
        Dim dGainPhase_Gain As Double
        Dim dPhaseNoise As Double
        Dim dPhasePower As Double
        Dim dGainNoise As Double
        Dim dDGD As Double
        Dim dPMD As Double
        Dim dPDL As Double
        Dim bCorrectFarRight As Boolean
        Try
            ' PMD and PDL are computed only for measurements, never while normalizing.
            bCorrectFarRight = ((Not m_Normalize) And m_EnablePMD)
            m_oPNA.GetOpticalPowerAndPhase(iMeasNum, _
                                           dPNA_Data_Gain, _
                                           dPNA_Data_Phase, _
                                           NewData.bLowPowerWarning, _
                                           NewData.bGainStageSwitch, _
                                           NewData.iGainStage)
            ' With low-power warnings turned off in the configuration, the flag read from m_oPNA
            ' is discarded.
            If Not m_oMeas.Configuration.EnableLowPowerWarnings Then
                NewData.bLowPowerWarning = False
            End If

            If ePort = tstObject.enumTestPort.ePort1 Then
                PDA_CorrectPhaseArray(Not m_EnableAutoModulation, _
                                  m_oNorm.Results.Port1, _
                                  dPNA_Data_Gain, _
                                  dPNA_Data_Phase, _
                                  dPhaseArray, _
                                  bCorrectFarRight, _
                                  m_NGain, _
                                  m_NPhase)
            End If
            If ePort = tstObject.enumTestPort.ePort2 Then
                PDA_CorrectPhaseArray(Not m_EnableAutoModulation, _
                                 m_oNorm.Results.Port2, _
                                 dPNA_Data_Gain, _
                                 dPNA_Data_Phase, _
                                 dPhaseArray, _
                                 bCorrectFarRight, _
                                 m_NGain, _
                                 m_NPhase)
            End If

            m_SmoothFIR.Smooth(dPNA_Data_Gain, m_adKernel, dGainArraySmoothed)
            m_SmoothFIR.Smooth(dPhaseArray, m_adKernel, dPhaseArraySmoothed)
            dGainPhase_Gain = Mean(dGainArraySmoothed)
            ' Gain noise is the standard deviation left after a straight-line fit against
            ' m_NoiseXAxis, the time axis built in PNA_SendSettings.
            dGainNoise = StdDev(SubtractLinearCurveFit(m_NoiseXAxis, dGainArraySmoothed))

            ' With DDR off the drift stays 0 from Init, so this adds nothing.
            dGainPhase_Gain += m_DDRData.PortDDR(ePort - 1).GainDrift
            NewData.Gain.bValid = True
            ' NewData carries the drift-corrected gain before the normalization gain is subtracted
            ' below.
            NewData.Gain.dData = dGainPhase_Gain
            PortParams.dMeanPhase = Mean(dPhaseArraySmoothed)

            If glbVars.bIAMAPROTO Then
                Write(FILE_PW, ".dMeanPhase before", PortParams.dMeanPhase, ".dLastPhase before", PortParams.dLastPhase)
            End If

            PortParams.dMeanPhase += m_DDRData.PortDDR(ePort - 1).PhaseDrift
            ' The point's mean is folded into the offset the next sweep starts from: 350 plus 20
            ' gives 10. Negative sums stay negative, since Mod follows the dividend.
            PortParams.dLastPhase = (PortParams.dLastPhase + PortParams.dMeanPhase) Mod 360

            dPhaseNoise = StdDev( _
                  SubtractLinearCurveFit(m_NoiseXAxis, _
                                         dPhaseArraySmoothed))

            ' Example: at 1e8, dDGD is -1 / 3.6e10. A mean phase of 3.6 adds -1e-10 to the
            ' accumulated delay, which reports as -100 after the 1e12 scale.
            dDGD = -1 / (360 * PortParams.dTestModFreq)
            PortParams.dAccumTauPhase += (PortParams.dMeanPhase * dDGD)
            NewData.GD.dData = 1.0E+12 * PortParams.dAccumTauPhase

            NewData.GD.bValid = True

            If glbVars.bIAMAPROTO Then
                WriteLine(FILE_PW, "Phase Drift", m_DDRData.PortDDR(ePort - 1).PhaseDrift, ".dMeanPhase after", PortParams.dMeanPhase, ".dLastPhase after", PortParams.dLastPhase, _
                          ".PhaseDrift", _
                      m_DDRData.PortDDR(ePort - 1).PhaseDrift, "GD.dData", NewData.GD.dData)
            End If

            bCorrectFarRight = ((Not m_Normalize) And m_EnablePMD)
            If bCorrectFarRight Then
                dPhasePower = 1
                Dim dPI As Double = 3.645
                Dim dArg As Double

                ' Example: a phase noise of 0.5 and an m_NPhase of 0.3 give sqrt(|0.25 - 0.09|) =
                ' 0.4. At 1e8 that yields 3.645 * 0.4 / 3.6e10 * 1e12 = 40.5. Abs keeps the square
                ' root real when the noise is below the reference term.
                dArg = ((dPhaseNoise * dPhaseNoise) - (dPhasePower * (m_NPhase * m_NPhase)))
                dArg = Math.Sqrt(Math.Abs(dArg))
                dPMD = (dPI * dArg) / (PortParams.dTestModFreq * 360) * 1.0E+12

                dArg = ((dGainNoise * dGainNoise) - (dPhasePower * (m_NGain * m_NGain)))
                dArg = Math.Sqrt(Math.Abs(dArg))
                dPDL = dPI * dArg

                NewData.PMD.dData = dPMD
                NewData.PMD.bValid = True

                NewData.PDL.dData = dPDL
                NewData.PDL.bValid = True
            End If

            ' Measurements subtract the normalization gain interpolated at this wavelength and
            ' store the result in m_oMeas. Normalization runs store the gain without subtraction
            ' into m_oNorm.
            If Not m_Normalize Then
                Select Case ePort
                    Case tstObject.enumTestPort.ePort2
                        dGainPhase_Gain -= LinearInterpolation(m_oNorm.Results.Port2.Gain.RawData, _
                                                               m_oNorm.Results.XStart, _
                                                               m_oNorm.Results.XStop, _
                                                               m_oNorm.Results.XIncrement, _
                                                               dWavelength)

                        m_oMeas.Results.Port2.Gain.RawData(Index) = dGainPhase_Gain
                        If bCorrectFarRight Then
                            m_oMeas.Results.Port2.PDL.RawData(Index) = dPDL
                            m_oMeas.Results.Port2.PMD.RawData(Index) = dPMD
                        End If
                    Case Else
                        dGainPhase_Gain -= LinearInterpolation(m_oNorm.Results.Port1.Gain.RawData, _
                                                               m_oNorm.Results.XStart, _
                                                               m_oNorm.Results.XStop, _
                                                               m_oNorm.Results.XIncrement, _
                                                               dWavelength)
                        m_oMeas.Results.Port1.Gain.RawData(Index) = dGainPhase_Gain
                        If bCorrectFarRight Then
                            m_oMeas.Results.Port1.PDL.RawData(Index) = dPDL
                            m_oMeas.Results.Port1.PMD.RawData(Index) = dPMD
                        End If
                End Select
            Else
                Select Case ePort
                    Case tstObject.enumTestPort.ePort2
                        m_oNorm.Results.Port2.Gain.RawData(Index) = dGainPhase_Gain
                    Case Else
                        m_oNorm.Results.Port1.Gain.RawData(Index) = dGainPhase_Gain
                End Select
            End If
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
            Throw New System.Exception(ex.Message)
        Finally
            dPNA_Data_Phase = Nothing
            dPNA_Data_Gain = Nothing
            dGainArraySmoothed = Nothing
            dPhaseArraySmoothed = Nothing
            dPhaseArray = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Only in prototype mode outside normalization, writes the wavelength, the given phase noise,
    ''' the raw phase trace and a copy smoothed with its own 51-tap kernel. The file name has
    ''' 12-hour time with an AM/PM marker, and the file is opened in append mode, so calls in the
    ''' same second share a file. Errors are ignored, and the writer and stream are closed in
    ''' Finally.
    ''' </summary>
    Private Sub DebugDGD(ByVal dWavelength As Double, ByVal adPhaseData() As Double, ByVal dPhaseNoise As Double)
        If glbVars.bIAMAPROTO And Not m_Normalize Then

            Dim adPhaseArraySmoothed() As Double
            Dim iIndex As Integer
            Dim sFileName As String
            Dim oSmoothFIR As SmoothFIR.Filter
            Dim FileStream As System.IO.FileStream
            Dim sw As System.IO.StreamWriter
            Dim adKernel() As Double = _
                     {-0.0078679240216870, _
                      -0.0040133633772820, _
                      -0.0047406805929310, _
                      -0.0053070019176490, _
                      -0.0056275949866410, _
                      -0.0056152912804310, _
                      -0.0051836747945170, _
                      -0.00425519523214, _
                      -0.0027650977087860, _
                      -0.00066437861550000, _
                      0.0020714453821460, _
                      0.0054430033804320, _
                      0.0094217555142250, _
                      0.0139500582972930, _
                      0.0189421542959100, _
                      0.0242838362565380, _
                      0.0298386088570370, _
                      0.0354508819939900, _
                      0.0409534208023490, _
                      0.0461729560709960, _
                      0.0509387069734220, _
                      0.0550889941983340, _
                      0.0584807547661440, _
                      0.0609939499472360, _
                      0.0625393588918820, _
                      0.0630606748728110, _
                      0.0625393588918820, _
                      0.0609939499472360, _
                      0.0584807547661440, _
                      0.0550889941983340, _
                      0.0509387069734220, _
                      0.0461729560709960, _
                      0.0409534208023490, _
                      0.0354508819939900, _
                      0.0298386088570370, _
                      0.0242838362565380, _
                      0.0189421542959100, _
                      0.0139500582972930, _
                      0.0094217555142250, _
                      0.0054430033804320, _
                      0.0020714453821460, _
                      -0.00066437861550000, _
                      -0.0027650977087860, _
                      -0.00425519523214, _
                      -0.0051836747945170, _
                      -0.0056152912804310, _
                      -0.0056275949866410, _
                      -0.0053070019176490, _
                      -0.0047406805929310, _
                      -0.0040133633772820, _
                      -0.0078679240216870}

            Try
                oSmoothFIR = New SmoothFIR.Filter
                sFileName = Application.StartupPath & _
                            "\DGD_" & dWavelength.ToString & "_" & _
                            Format(Now(), "yyyyMMdd_hhmmss_tt") & ".txt"
                If System.IO.File.Exists(sFileName) Then
                    System.IO.File.SetAttributes(sFileName, FileAttributes.Normal)
                End If
                FileStream = System.IO.File.Open(sFileName, FileMode.Append)
                sw = New System.IO.StreamWriter(FileStream)
                sw.AutoFlush = True
                sw.WriteLine("Wavelength" & vbTab & dWavelength.ToString)
                sw.WriteLine("Phase Noise" & vbTab & dPhaseNoise.ToString)
                sw.WriteLine(" ")
                sw.WriteLine("Phase Data")
                For iIndex = adPhaseData.GetLowerBound(0) To adPhaseData.GetUpperBound(0)
                    sw.WriteLine(adPhaseData(iIndex).ToString)
                Next iIndex
                sw.WriteLine(" ")
                oSmoothFIR.Smooth(adPhaseData, adKernel, adPhaseArraySmoothed)
                sw.WriteLine("Smoothed Phase Data")
                For iIndex = adPhaseArraySmoothed.GetLowerBound(0) To adPhaseArraySmoothed.GetUpperBound(0)
                    sw.WriteLine(adPhaseArraySmoothed(iIndex).ToString)
                Next iIndex
            Catch ex As Exception
                'do nothing
            Finally
                oSmoothFIR = Nothing
                If Not sw Is Nothing Then
                    sw.Close()
                End If
                If Not FileStream Is Nothing Then
                    FileStream.Close()
                End If
                sw = Nothing
                FileStream = Nothing
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Per-sweep time is 0.02995 * (30 / IF bandwidth) * points + 1.3265. At 30 and 100 points that
    ''' gives 4.3215. For 5 wavelength points, (5 + 3) sweeps give 34.572, DDR doubles it to 69.144,
    ''' and auto modulation adds 4 sweeps, 17.286, for 86.43.
    ''' </summary>
    Private Function GetTimeEstimate() As Double
        Dim dSweepTime_FileName As Double
        Dim dPhaseGainSweep As Double

        Dim dFirmTLS_CorrectionConstant As Double 'ms

        '1. Time estimation
        dSweepTime_FileName = 0.02995     ' @30Hz
        dSweepTime_FileName = dSweepTime_FileName * _
                              (30 / m_PNA_IFBandwidth) * _
                              m_PNA_NumPoints + 1.3265
        GetTimeEstimate = 0
        dFirmTLS_CorrectionConstant = dSweepTime_FileName
        dPhaseGainSweep = 0

        If m_EnableAutoModulation Then
            dPhaseGainSweep = dFirmTLS_CorrectionConstant * 4
        End If
        ' Three sweeps are added to the wavelength-point count before any doubling.
        dFirmTLS_CorrectionConstant = dFirmTLS_CorrectionConstant * (m_TLS_NumPoints + 3)

        If m_EnableDDR Then
            GetTimeEstimate = dFirmTLS_CorrectionConstant * 2
        Else
            GetTimeEstimate = dFirmTLS_CorrectionConstant
        End If

        If m_EnableAutoModulation Then
            GetTimeEstimate += dPhaseGainSweep
        End If
    End Function

    ''' <summary>
    ''' Clears the display and creates one measurement per enabled port on m_DataChannel, storing
    ''' the handles in m_DataPort1 and m_DataPort2. Both ports use port 1 as the source. It then
    ''' sets CW time mode, frequency, power, IF bandwidth, points and averaging, and builds
    ''' m_NoiseXAxis from the sweep time.
    ''' </summary>
    Private Sub PNA_SendSettings()
        Dim iPNAIndex As Integer
        Dim dPNASweepTime As Double

        Try

            m_oPNA.ClearAllWindows()
            m_oPNA.TriggerSignal = AgilentPNA835x.NATriggerSignal.naTriggerInternal
            If m_EnablePort1 Then
                m_DataPort1 = m_oPNA.SetAR(CType(m_DataChannel, instAg880x.enumPNAChannel), _
                                           instAg880x.enumPNAReference.eR, _
                                           instAg880x.enumPNASrcPort.ePORT1, _
                                           instAg880x.enumPNAWindow.eWindow1)
                m_oPNA.SetIntrpolcal(m_DataPort1, False)
                m_oPNA.SetStats(m_DataPort1, True)
                m_oPNA.SetSmoothing(m_DataPort1, False, 0.035)
                m_oPNA.SetPhaseOffset(m_DataPort1, 0)
                m_oPNA.AutoScale(m_DataPort1)
            End If

            If m_EnablePort2 Then
                m_DataPort2 = m_oPNA.SetBR(CType(m_DataChannel, instAg880x.enumPNAChannel), _
                                           instAg880x.enumPNAReference.eR, _
                                           instAg880x.enumPNASrcPort.ePORT1, _
                                           instAg880x.enumPNAWindow.eWindow1)
                m_oPNA.SetIntrpolcal(m_DataPort2, False)
                m_oPNA.SetStats(m_DataPort2, True)
                m_oPNA.SetSmoothing(m_DataPort2, False, 0.035)
                m_oPNA.SetPhaseOffset(m_DataPort2, 0)
                m_oPNA.AutoScale(m_DataPort2)
            End If

            m_oPNA.SetCWTimeMode(CType(m_DataChannel, instAg880x.enumPNAChannel))

            m_oPNA.SetCWFrequency(CType(m_DataChannel, instAg880x.enumPNAChannel), _
                                  m_PNA_TestModFreq)
            m_oPNA.SetPower(CType(m_DataChannel, instAg880x.enumPNAChannel), _
                            instAg880x.enumPNASrcPort.ePORT1, _
                            CType(m_PNA_PowerLevel, Single))
            m_oPNA.SetIfbw(CType(m_DataChannel, instAg880x.enumPNAChannel), _
                           CType(m_PNA_IFBandwidth, Single))
            m_oPNA.SetNumPoints(CType(m_DataChannel, instAg880x.enumPNAChannel), _
                                CShort(m_PNA_NumPoints))
            m_oPNA.SetAvgFactor(CType(m_DataChannel, instAg880x.enumPNAChannel), _
                                CShort(m_PNA_AverageFactor))
            m_oPNA.SetAveraging(CType(m_DataChannel, instAg880x.enumPNAChannel), True)
            m_oPNA.SetAvgFactor(CType(m_DataChannel, instAg880x.enumPNAChannel), _
                                CShort(m_PNA_AverageFactor))
            m_oPNA.SetSweepAuto(CType(m_DataChannel, instAg880x.enumPNAChannel))

            m_oPNA.SetVeloFactor(1)
            m_oPNA.SetDAC(instAg880x.enumDACChannel.eDAC1, _
                          m_PNA_ModBias)
            m_oPNA.TriggerType = AgilentPNA835x.NATriggerType.naTriggerTypeGlobal

            ' The axis has NumPoints - 8 entries: 100 points give 92 entries, 0 to 91, spaced by
            ' sweep time / 99. Eight points leave it empty, and fewer make ReDim throw.
            ReDim m_NoiseXAxis(((m_PNA_NumPoints - 1) - 8))
            dPNASweepTime = m_oPNA.GetSweepTime(CType(m_DataChannel, instAg880x.enumPNAChannel)) _
                            / (m_PNA_NumPoints - 1)
            For iPNAIndex = 0 To m_NoiseXAxis.GetUpperBound(0)
                m_NoiseXAxis(iPNAIndex) = dPNASweepTime * iPNAIndex
            Next iPNAIndex
            m_oPNA.Channel_Events(True)
        Catch ex As ODA_PNAException
            ' m_oPNA exceptions keep their type and number; others are rethrown as plain
            ' exceptions with the same message.
            Throw New ODA_PNAException(ex.Number, ex.Message)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Appends one line per settled wavelength to the wave-meter file, only in prototype mode with
    ''' a wave meter. The commanded wavelength and the meter reading are separated by a tab. Errors
    ''' go to the console and the measurement continues.
    ''' </summary>
    Private Sub LogInformation(ByVal dCurrentWavelength As Double)
        Dim dWM_Wavelength As Double
        If glbVars.bIAMAPROTO And m_UseWaveMeter Then
            Dim FileStream As System.IO.FileStream
            Dim sw As System.IO.StreamWriter
            Try
                If System.IO.File.Exists(m_WM_FileName) Then
                    System.IO.File.SetAttributes(m_WM_FileName, FileAttributes.Normal)
                End If
                FileStream = System.IO.File.Open(m_WM_FileName, FileMode.Append)
                sw = New System.IO.StreamWriter(FileStream)
                sw.AutoFlush = True
                m_oMWM.ReadWavelength(dWM_Wavelength)
                ' Subtracting the offset Setup added gives the nominal wavelength: offset 0.002
                ' and a commanded 10.002 are logged as 10.
                Dim dTLS_Wavelength As Double = Math.Round(dCurrentWavelength - m_TLSWavelengthOffset, 9)
                sw.WriteLine(dTLS_Wavelength.ToString & vbTab & dWM_Wavelength.ToString)
            Catch ex As UnauthorizedAccessException
                Console.WriteLine(ex.ToString)
            Catch ex As Exception
                Console.WriteLine("Error Logging information!" & vbCrLf & ex.ToString)
            Finally
                If Not sw Is Nothing Then
                    sw.Close()
                End If
                If Not FileStream Is Nothing Then
                    FileStream.Close()
                End If
                sw = Nothing
                FileStream = Nothing
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Outside demo mode, makes up to 51 passes, 10 apart, to abort both m_oPNA channels and stop
    ''' the scanner. It stops early once both succeed. Finally releases both locks, drops all object
    ''' references and closes the pw.csv log.
    ''' </summary>
    Public Overrides Sub Dispose()
        Dim iCount As Integer
        Dim bCleanupPNA As Boolean
        Dim bCleanupTS As Boolean

        Try
            If Not m_DemoMode Then
                iCount = 0
                Do
                    If Not bCleanupPNA Then
                        Try
                            If Not m_oPNA Is Nothing Then
                                m_oPNA.Abort(instAg880x.enumPNAChannel.eChannel1, True)
                                m_oPNA.Abort(instAg880x.enumPNAChannel.eChannel2, True)
                            End If

                            bCleanupPNA = True
                        Catch ex As Exception
                            'do nothing
                        End Try
                    End If

                    ' The scanner is stopped only under the m_oTS lock. If m_oTS is Nothing,
                    ' bCleanupTS stays False and the loop runs all 51 passes.
                    If Not m_oTS Is Nothing Then
                        If m_oTS.ThreadProtection(Me.GetType.Name, _
                                                  instAgTestSet.eThreadProtection.eAcquire) Then
                            Try
                                m_oTS.StopScanner()
                                bCleanupTS = True
                            Catch ex As Exception
                                'do nothing
                            End Try
                        End If
                    End If

                    If bCleanupTS And bCleanupPNA Then
                        Exit Do
                    Else
                        Threading.Thread.Sleep(10)
                    End If

                    iCount = iCount + 1
                Loop While iCount <= 50
            End If
        Catch ex As ODA_VISAException
            'do nothing
        Finally
            ' The locks are released whether or not the loop succeeded, including in demo mode.
            If Not m_oTS Is Nothing Then
                m_oTS.ThreadProtection(Me.GetType.Name, _
                                       instAgTestSet.eThreadProtection.eRelease)
            End If
            If Not m_oTLS Is Nothing Then
                m_oTLS.ThreadProtection(Me.GetType.Name, _
                                       instAg816x.eThreadProtection.eRelease)
            End If
            m_oMeas = Nothing
            m_oNorm = Nothing
            m_otstAGD = Nothing
            m_oPNA = Nothing
            m_oTLS = Nothing
            m_oTS = Nothing
            m_oMWM = Nothing
            m_SmoothFIR = Nothing
            ' The log is open only once a first non-demo Initiate has opened it.
            If glbVars.bIAMAPROTO And FILE_PW <> 0 Then
                WriteLine(FILE_PW, "Dispose", TimeString, DateString)
                FileClose(FILE_PW)
            End If
            GC.SuppressFinalize(Me)
        End Try
    End Sub

End Class
