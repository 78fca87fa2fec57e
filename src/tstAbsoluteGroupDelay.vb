' Measures absolute group delay as a state machine that a caller drives one step at a time: Setup
' loads settings, Initiate resets the working values and picks the demo or live path, and each Run
' call executes one state until Run returns True. Every phase reading goes through the shared pair
' eAvgGrp_TakeSweep and eAvgGrp_WaitSweepComplete, which jump to whatever StoreState names once
' the sweep finishes. Stage 1 grows a frequency offset above m_StartModFreq until the phase moves
' more than m_PhaseMargin, which gives a coarse phase-per-frequency slope. Stage 2 uses that slope
' to step the offset by whole 360-degree cycles, counting cycles so the final slope divided by 360
' gives the delay.
Imports Agilent.RALVITRA.Solnono.InstrumentObjects

Friend Class tstAbsoluteGroupDelay
    Inherits tstObject

#Region " Private Constants & Enums "
    ''' <summary>
    ''' States of the Run engine; the numbers only need to be distinct, and an unknown value's name
    ''' goes into the exception raised by the Case Else branch.
    ''' </summary>
    Private Enum enumAGDState
        eDemoMode = 600
        eInit = 601
        ePrepareTLS = 602
        eAvgGrp_TakeSweep = 603
        eAvgGrp_WaitSweepComplete = 604
        ePreS_FindInitialPhase = 605
        ePreS_FindBeginningPhaseOffset = 606
        eStg1_SetModFreq = 607
        eStg1_CheckPhase = 608
        eStg1_CalcAGD = 609
        eStg2_GetInitialPhase = 610
        eStg2_GetBeginningPhaseOffset = 611
        eStg2_LoopSetModFreq = 612
        eStg2_LoopGetCurrentPhase = 613
        eStg2_GetEndPhase = 614
        eStg2_CalcAGD = 615
    End Enum
    ''' <summary>
    ''' Error number that Run uses when it wraps any exception that is neither a VISA nor an ODA
    ''' exception.
    ''' </summary>
    Private Const UN_ERROR As Integer = 1472
#End Region

#Region " Private Declarations "
    Private m_oMeas As InstrumentObjects.ODAMeasure
    Private m_oNorm As InstrumentObjects.ODANormal
    ''' <summary>
    ''' Selects the branch that the next Run call executes.
    ''' </summary>
    Private NextState As enumAGDState
    ''' <summary>
    ''' The state to resume once the shared sweep states report the sweep complete, so a step that
    ''' needs fresh data sets this and then jumps to eAvgGrp_TakeSweep.
    ''' </summary>
    Private StoreState As enumAGDState
    Private m_oPNA As instAg880x
    Private m_oTLS As instAg816x
    Private m_DemoMode As Boolean
    Private m_Repeat As Boolean
    Private m_RunCount As Integer
    Private m_Port As tstObject.enumTestPort
    Private m_SubTest As Boolean
    Private m_TestName As String
    Private m_TestType As ODACommon.enumTestType
    Private m_EstimatedTestTime As Double
    Private m_PNA_Channel As instAg880x.enumPNAChannel
    Private m_RFCWpower As Double
    Private m_IFbandwidth As Double
    Private m_NumPoints As Integer
    Private m_TLSturnOnAttempts As Integer
    Private m_TLSpower As Double
    Private m_TLSwavelength As Double
    Private m_TLSPowerSelect As instAg816x.eOutputPath
    Private m_TLSWavelengthOffset As Double
    Private m_StartModFreq As Double
    Private m_AvgFactor As Integer
    ''' <summary>
    ''' Growth base for stage-1 offsets: each pass multiplies m_InitOffsetFreq by this raised to
    ''' m_LoopCnt.
    ''' </summary>
    Private m_BaseNum As Integer
    Private m_MaxModFreqLim As Double
    ''' <summary>
    ''' Largest phase change, in degrees, that stage 1 accepts before falling back to the previous
    ''' offset.
    ''' </summary>
    Private m_PhaseMargin As Double
    ''' <summary>
    ''' First stage-1 offset, in the same units as m_StartModFreq, because the two are added for
    ''' SetCWFrequency.
    ''' </summary>
    Private m_InitOffsetFreq As Double
    Private m_PNA_ModBias As Double
    Private m_InitialPhase As Double
    Private m_InitialPhaseOffset As Double
    ''' <summary>
    ''' Phase read right after the phase offset is applied; every later phase difference in each
    ''' stage is measured from it.
    ''' </summary>
    Private m_BeginningPhaseOffset As Double
    Private m_CurrentFreqOffset As Double
    Private m_PreviousFreqOffset As Double
    Private m_LoopCnt As Integer
    Private m_CurrentPhase As Double
    Private m_DeltaPhase As Double
    Private m_Slope As Double
    Private m_Stg1_GD As Double
    Private m_CurrentTotalNumCycles As Integer
    ''' <summary>
    ''' Cycle count of the previous stage-2 step, restored whenever a step overshoots the frequency
    ''' limit.
    ''' </summary>
    Private m_PreviousTotalNumCycles As Integer
    Private m_NumCycles As Integer
    Private m_Stg2_GD As Double
    Private m_EndPhase As Double
    Private m_AbsoluteGroupDelay As Double
#End Region

#Region " Public Properties "
    Public Overrides ReadOnly Property EstimatedTestTime() As System.TimeSpan
        Get
            Return TimeSpan.FromSeconds(m_EstimatedTestTime)
        End Get
    End Property
    Public Overrides ReadOnly Property TestName() As String
        Get
            ' The name is fixed; the getter stores it in m_TestName on each read and returns it.
            m_TestName = "Absolute Group Delay Measurement"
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
    Public Property SubTest() As Boolean
        Get
            Return m_SubTest
        End Get
        Set(ByVal Value As Boolean)
            m_SubTest = Value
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
        End Set
    End Property
    Public ReadOnly Property AbsoluteGroupDelay() As Double
        Get
            Return m_AbsoluteGroupDelay
        End Get
    End Property
#End Region

#Region " Public Methods "
    ''' <summary>
    ''' With SimulateData set, m_oPNA and m_oTLS stay Nothing, so the Finally blocks in Run and
    ''' Dispose skip the light-source release.
    ''' </summary>
    Public Sub New(ByRef oMeas As InstrumentObjects.ODAMeasure, _
                    ByRef oNorm As InstrumentObjects.ODANormal, _
                    ByRef oPNA As instAg880x, _
                    ByRef oTLS As instAg816x, _
                    Optional ByVal SimulateData As Boolean = False)
        m_oMeas = oMeas
        m_oNorm = oNorm
        If Not SimulateData Then
            'connect to instrument sessions
            m_oPNA = oPNA
            m_oTLS = oTLS
        End If
    End Sub
    ''' <summary>
    ''' Copies settings into fields before Initiate and Run use them; CheckStatusMsg is not read
    ''' here.
    ''' </summary>
    Public Overrides Sub Setup(ByVal Normalize As Boolean, ByRef CheckStatusMsg As Boolean)
        'Load Measurement Settings information
        With m_oMeas.Settings

            'Load test settings from measurement object
            m_RFCWpower = .Sensitivity.RFPower
            m_IFbandwidth = .Sensitivity.IFBandwidth
            m_NumPoints = .Sensitivity.SamplesPerWavelengthStep

            'Modulation Bias measured in DAC Sweep
            m_PNA_ModBias = m_oNorm.ModBiasVoltage.RawDataValue
            m_TLSturnOnAttempts = 2

            'get TLS wavelength offset; measured in MWM_DEV normalization
            If .MWMParams.Enabled And .MWMParams.Detected Then
                m_TLSWavelengthOffset = m_oNorm.WavelengthOffset.RawDataValue
            End If

            'load tls power
            If m_oMeas.Settings.TLSParams.TLSPowerSelect = 0 Then
                m_TLSpower = m_oMeas.Settings.TLSParams.TLSHighPower
            Else
                m_TLSpower = m_oMeas.Settings.TLSParams.TLSLowSSEPower
            End If

            m_TLSPowerSelect = m_oMeas.Settings.TLSParams.TLSPowerSelect

            'load TLS wavelength - in nm
            If Normalize Then
                m_TLSwavelength = Math.Round(((m_oNorm.MeasSettingsCopy.XAxisParams.XAxisStart + _
                                                    m_oNorm.MeasSettingsCopy.XAxisParams.XAxisStop) / 2) + m_TLSWavelengthOffset, 4)
            Else
                m_TLSwavelength = Math.Round(((.XAxisParams.XAxisStart + .XAxisParams.XAxisStop) / 2) + m_TLSWavelengthOffset, 4)
            End If
        End With

        m_PNA_Channel = instAg880x.enumPNAChannel.eChannel1
        ' Only one port is measured, so an all-ports request is narrowed to port 1.
        If m_Port = enumTestPort.eAllPorts Then m_Port = enumTestPort.ePort1
        m_StartModFreq = CDbl(100000000)
        m_AvgFactor = 1
        m_BaseNum = 2
        ' Stage 2 stops at this offset, and stage 1 stops at a tenth of it.
        m_MaxModFreqLim = CDbl(2000000000)
        m_PhaseMargin = 90.0#
        m_InitOffsetFreq = 5
    End Sub
    ''' <summary>
    ''' Clears the stage values so a repeated run starts fresh. m_AbsoluteGroupDelay is not cleared,
    ''' so it holds the last result until a new one is computed.
    ''' </summary>
    Public Overrides Sub Initiate()
        m_InitialPhase = 0.0#
        m_InitialPhaseOffset = 0.0#
        m_BeginningPhaseOffset = 0.0#
        m_CurrentFreqOffset = 0.0#
        m_PreviousFreqOffset = 0.0#
        m_LoopCnt = 0
        m_CurrentPhase = 0.0#
        m_DeltaPhase = 0.0#
        m_Slope = 0.0#
        m_Stg1_GD = 0.0#
        m_CurrentTotalNumCycles = 0
        m_PreviousTotalNumCycles = 0
        m_NumCycles = 0
        m_Stg2_GD = 0.0#
        m_EndPhase = 0.0#

        ' Counts every start, including demo runs.
        m_RunCount = m_RunCount + 1
        If m_DemoMode Then

            NextState = enumAGDState.eDemoMode
        Else

            NextState = enumAGDState.eInit
        End If
    End Sub
    ''' <summary>
    ''' Each call does one state's work. It returns True only from the demo state or after the final
    ''' result, and otherwise it returns the default False so the caller calls again.
    ''' </summary>
    Public Overrides Function Run(ByRef NewData_P1 As structUpdateData, ByRef NewData_P2 As structUpdateData, _
                                    ByRef CheckStatusMsg As Boolean, _
                                    Optional ByRef SleepInterval As Integer = 10) As Boolean
        Try
            ' The warning flags are cleared on every call, so a low-power warning is visible only
            ' in the call that reads the first phase.
            NewData_P1.bLowPowerWarning = False
            NewData_P2.bLowPowerWarning = False

            Select Case True
                Case (NextState = enumAGDState.eDemoMode)
                    ' The demo path returns a fixed delay at once without touching any instrument.
                    m_AbsoluteGroupDelay = 0.0000241050726752671

                    Return True

                Case (NextState = enumAGDState.eInit)
                    ' setup PNA
                    If Not m_SubTest Then
                        m_oPNA.ClearAllWindows()
                        m_oPNA.TriggerType = AgilentPNA835x.NATriggerType.naTriggerTypeChannel
                        m_oPNA.TriggerSignal = AgilentPNA835x.NATriggerSignal.naTriggerInternal
                        m_oPNA.SetAR(m_PNA_Channel, instAg880x.enumPNAReference.eR, _
                                        m_Port, instAg880x.enumPNAWindow.eWindow1)
                        m_oPNA.SetCWTimeMode(m_PNA_Channel)
                        m_oPNA.SetPower(m_PNA_Channel, m_Port, m_RFCWpower)
                        m_oPNA.SetIfbw(m_PNA_Channel, CSng(m_IFbandwidth))
                        m_oPNA.SetNumPoints(m_PNA_Channel, CShort(m_NumPoints))
                        m_oPNA.SetIntrpolcal(m_PNA_Channel, True)
                        m_oPNA.SetMode(m_PNA_Channel, AgilentPNA835x.NADataFormat.naDataFormat_Phase)
                        m_oPNA.SetStats(m_PNA_Channel, True)
                        m_oPNA.SetSweepAuto(m_PNA_Channel)
                        m_oPNA.SetDAC(instAg880x.enumDACChannel.eDAC1, m_PNA_ModBias)
                    End If

                    m_oPNA.SetCWFrequency(m_PNA_Channel, m_StartModFreq)
                    m_oPNA.SetPhaseOffset(m_PNA_Channel, 0)
                    m_oPNA.SetAveraging(m_PNA_Channel, True)
                    m_oPNA.SetAvgFactor(m_PNA_Channel, CShort(m_AvgFactor))
                    m_oPNA.DoSingleSweep(m_PNA_Channel, True)
                    m_oPNA.Channel_Events(True)

                    NextState = enumAGDState.ePrepareTLS
                Case (NextState = enumAGDState.ePrepareTLS)

                    If Not m_SubTest Then
                        ' If the thread lock is not acquired, NextState stays unchanged and the
                        ' next Run call tries again.
                        If m_oTLS.ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.eAcquire) Then
                            m_oTLS.SetWavelength(m_TLSwavelength, False)
                            m_oTLS.SetPowerLevel(m_TLSpower)
                            m_oTLS.SetOutputPath(m_TLSPowerSelect)
                            m_oTLS.SetOutput("ON", CShort(m_TLSturnOnAttempts))
                            m_oTLS.AttenuationAuto = False
                            m_oTLS.ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.eRelease)
                            StoreState = enumAGDState.ePreS_FindInitialPhase
                            NextState = enumAGDState.eAvgGrp_TakeSweep
                        End If
                    Else
                        StoreState = enumAGDState.ePreS_FindInitialPhase
                        NextState = enumAGDState.eAvgGrp_TakeSweep
                    End If
                Case (NextState = enumAGDState.eAvgGrp_TakeSweep)
                    ' take sweep using averaging group
                    m_oPNA.DoSingleSweep(m_PNA_Channel, False)
                    NextState = enumAGDState.eAvgGrp_WaitSweepComplete

                Case (NextState = enumAGDState.eAvgGrp_WaitSweepComplete)
                    ' Until the sweep completes, NextState stays here and each call polls again.
                    If m_oPNA.SweepComplete(New instAg880x.enumPNAChannel() {m_PNA_Channel}) Then
                        NextState = StoreState
                    End If
                Case (NextState = enumAGDState.ePreS_FindInitialPhase)
                    m_InitialPhase = m_oPNA.GetMean(m_PNA_Channel, AgilentPNA835x.NADataFormat.naDataFormat_Phase)
                    ' A mean log magnitude below -80 marks low power on the data of the port being
                    ' measured.
                    If m_oPNA.GetMean(m_PNA_Channel, AgilentPNA835x.NADataFormat.naDataFormat_LogMag) < -80.0# Then
                        If m_Port = enumTestPort.ePort1 Then
                            NewData_P1.bLowPowerWarning = True
                        Else
                            NewData_P2.bLowPowerWarning = True
                        End If
                    End If

                    ' The phase offset is set from the measured phase less 45 degrees; the next
                    ' sweep's mean becomes the stage-1 reference phase.
                    m_InitialPhaseOffset = m_InitialPhase - 45.0#
                    m_oPNA.SetPhaseOffset(m_PNA_Channel, CSng(m_InitialPhaseOffset))
                    StoreState = enumAGDState.ePreS_FindBeginningPhaseOffset
                    NextState = enumAGDState.eAvgGrp_TakeSweep
                Case (NextState = enumAGDState.ePreS_FindBeginningPhaseOffset)
                    m_BeginningPhaseOffset = m_oPNA.GetMean(m_PNA_Channel, AgilentPNA835x.NADataFormat.naDataFormat_Phase)
                    m_LoopCnt = 0
                    m_CurrentFreqOffset = 0.0#
                    m_PreviousFreqOffset = 0.0#
                    NextState = enumAGDState.eStg1_SetModFreq
                Case (NextState = enumAGDState.eStg1_SetModFreq)
                    m_PreviousFreqOffset = m_CurrentFreqOffset
                    ' Offsets double from 5: 5, 10, 20 and so on. 5·2^25 = 167,772,160 still
                    ' passes the 200,000,000 limit, 5·2^26 = 335,544,320 does not, so the loop
                    ' falls back to the previous offset.
                    m_CurrentFreqOffset = m_InitOffsetFreq * Math.Pow(m_BaseNum, m_LoopCnt)
                    ' Past the limit, the previous offset is reused and a sweep is taken there
                    ' before the slope is computed.
                    If m_CurrentFreqOffset > (m_MaxModFreqLim / 10) Then
                        m_CurrentFreqOffset = m_PreviousFreqOffset
                        StoreState = enumAGDState.eStg1_CalcAGD
                    Else
                        StoreState = enumAGDState.eStg1_CheckPhase
                    End If
                    m_oPNA.SetCWFrequency(m_PNA_Channel, m_StartModFreq + m_CurrentFreqOffset)
                    NextState = enumAGDState.eAvgGrp_TakeSweep
                Case (NextState = enumAGDState.eStg1_CheckPhase)
                    m_CurrentPhase = m_oPNA.GetMean(m_PNA_Channel, AgilentPNA835x.NADataFormat.naDataFormat_Phase)

                    m_DeltaPhase = Math.Abs(m_BeginningPhaseOffset - m_CurrentPhase)
                    ' When the phase has moved more than 90 degrees, the previous offset is
                    ' restored and remeasured so the slope uses a reading within the margin.
                    If m_DeltaPhase > m_PhaseMargin Then
                        m_CurrentFreqOffset = m_PreviousFreqOffset
                        m_oPNA.SetCWFrequency(m_PNA_Channel, m_StartModFreq + m_CurrentFreqOffset)
                        StoreState = enumAGDState.eStg1_CalcAGD
                        NextState = enumAGDState.eAvgGrp_TakeSweep
                    Else
                        m_LoopCnt = m_LoopCnt + 1
                        NextState = enumAGDState.eStg1_SetModFreq
                    End If
                Case (NextState = enumAGDState.eStg1_CalcAGD)
                    m_CurrentPhase = m_oPNA.GetMean(m_PNA_Channel, AgilentPNA835x.NADataFormat.naDataFormat_Phase)

                    ' This difference is kept signed; stage 2 later compares it against 135
                    ' degrees.
                    m_DeltaPhase = m_BeginningPhaseOffset - m_CurrentPhase
                    ' Degrees per unit of frequency. For example, 72 degrees at an offset of
                    ' 1,000,000 gives a slope of 7.2e-5; dividing by 360 gives a stage-1 delay of
                    ' 2e-7 in cycles per unit.
                    m_Slope = Math.Abs(m_DeltaPhase) / m_CurrentFreqOffset
                    m_Stg1_GD = m_Slope / 360.0#
                    ' Resets the phase offset and frequency so stage 2 takes a new reference at
                    ' the start frequency.
                    m_oPNA.SetPhaseOffset(m_PNA_Channel, 0)
                    m_oPNA.SetCWFrequency(m_PNA_Channel, m_StartModFreq)
                    StoreState = enumAGDState.eStg2_GetInitialPhase
                    NextState = enumAGDState.eAvgGrp_TakeSweep
                Case (NextState = enumAGDState.eStg2_GetInitialPhase)
                    m_InitialPhase = m_oPNA.GetMean(m_PNA_Channel, AgilentPNA835x.NADataFormat.naDataFormat_Phase)
                    m_InitialPhaseOffset = m_InitialPhase - 45.0#
                    m_oPNA.SetPhaseOffset(m_PNA_Channel, CSng(m_InitialPhaseOffset))
                    StoreState = enumAGDState.eStg2_GetBeginningPhaseOffset
                    NextState = enumAGDState.eAvgGrp_TakeSweep
                Case (NextState = enumAGDState.eStg2_GetBeginningPhaseOffset)
                    m_BeginningPhaseOffset = m_oPNA.GetMean(m_PNA_Channel, AgilentPNA835x.NADataFormat.naDataFormat_Phase)
                    ' m_CurrentFreqOffset is not reset here, so the first stage-2 step adds to the
                    ' offset left by stage 1.
                    m_LoopCnt = 0
                    m_CurrentTotalNumCycles = 0
                    m_CurrentPhase = 0.0#
                    ' Uses the signed stage-1 difference. At 135 or more, the cycle loop is
                    ' skipped and the end phase is read at the previous offset with the previous
                    ' cycle count.
                    If m_DeltaPhase < 135.0# Then
                        NextState = enumAGDState.eStg2_LoopSetModFreq
                    Else
                        m_CurrentFreqOffset = m_PreviousFreqOffset
                        m_CurrentTotalNumCycles = m_PreviousTotalNumCycles
                        m_oPNA.SetCWFrequency(m_PNA_Channel, m_StartModFreq + m_CurrentFreqOffset)
                        StoreState = enumAGDState.eStg2_GetEndPhase
                        NextState = enumAGDState.eAvgGrp_TakeSweep
                    End If
                Case (NextState = enumAGDState.eStg2_LoopSetModFreq)
                    m_PreviousTotalNumCycles = m_CurrentTotalNumCycles
                    ' CInt rounds 1.25^n, so the steps are 1, 1, 2, 2, 2, 3 for n = 0 to 5, and
                    ' the running totals are 1, 2, 4, 6, 8, 11.
                    m_NumCycles = CInt(Math.Pow(1.25, m_LoopCnt))
                    m_CurrentTotalNumCycles = m_CurrentTotalNumCycles + m_NumCycles
                    m_PreviousFreqOffset = m_CurrentFreqOffset

                    ' 360 times the cycle count divided by the slope is the offset that should add
                    ' that many whole cycles. With slope 7.2e-5 and one cycle, the offset grows by
                    ' 5,000,000.
                    m_CurrentFreqOffset = m_CurrentFreqOffset + (360.0# * m_NumCycles / m_Slope)
                    m_oPNA.SetCWFrequency(m_PNA_Channel, m_StartModFreq + m_CurrentFreqOffset)

                    ' Past the limit, the last good offset and cycle count are restored and the
                    ' end phase is read there.
                    If m_CurrentFreqOffset > m_MaxModFreqLim Then
                        m_CurrentFreqOffset = m_PreviousFreqOffset
                        m_CurrentTotalNumCycles = m_PreviousTotalNumCycles
                        m_oPNA.SetCWFrequency(m_PNA_Channel, m_StartModFreq + m_CurrentFreqOffset)
                        StoreState = enumAGDState.eStg2_GetEndPhase
                    Else
                        StoreState = enumAGDState.eStg2_LoopGetCurrentPhase
                    End If
                    NextState = enumAGDState.eAvgGrp_TakeSweep
                Case (NextState = enumAGDState.eStg2_LoopGetCurrentPhase)

                    m_CurrentPhase = m_oPNA.GetMean(m_PNA_Channel, AgilentPNA835x.NADataFormat.naDataFormat_Phase)
                    m_DeltaPhase = Math.Abs(m_BeginningPhaseOffset - m_CurrentPhase)
                    ' Whole cycles plus the residual phase, over the offset. For example, 2 cycles
                    ' and 30 degrees give (720 + 30) / offset; this refined slope sizes the next
                    ' step.
                    m_Slope = ((m_CurrentTotalNumCycles * 360.0#) + m_DeltaPhase) / m_CurrentFreqOffset
                    m_Stg2_GD = m_Slope / 360.0#
                    m_LoopCnt = m_LoopCnt + 1
                    NextState = enumAGDState.eStg2_LoopSetModFreq
                Case (NextState = enumAGDState.eStg2_GetEndPhase)
                    m_EndPhase = m_oPNA.GetMean(m_PNA_Channel, AgilentPNA835x.NADataFormat.naDataFormat_Phase)
                    ' Adds the end phase to the initial phase offset; the final sweep's mean then
                    ' enters the last difference together with m_EndPhase.
                    m_oPNA.SetPhaseOffset(m_PNA_Channel, CSng(m_EndPhase + m_InitialPhaseOffset))
                    StoreState = enumAGDState.eStg2_CalcAGD
                    NextState = enumAGDState.eAvgGrp_TakeSweep
                Case (NextState = enumAGDState.eStg2_CalcAGD)

                    m_CurrentPhase = m_oPNA.GetMean(m_PNA_Channel, AgilentPNA835x.NADataFormat.naDataFormat_Phase)
                    m_DeltaPhase = Math.Abs(m_BeginningPhaseOffset - m_CurrentPhase - m_EndPhase)
                    ' The final slope combines the counted whole cycles with the last residual
                    ' phase; dividing by 360 gives the delay in the same units as stage 1.
                    m_Slope = ((m_CurrentTotalNumCycles * 360) + m_DeltaPhase) / m_CurrentFreqOffset
                    m_AbsoluteGroupDelay = m_Slope / 360.0#

                    ' The result is always written to the port-1 data, whichever port was
                    ' measured.
                    NewData_P1.AbsoluteGroupDelay.bValid = True
                    NewData_P1.AbsoluteGroupDelay.dData = m_AbsoluteGroupDelay

                    Return True
                Case Else
                    Dim sInvalidState As String = NextState.ToString()
                    NextState = enumAGDState.eInit
                    Throw New ODA_Exception(1400, _
                                            "AbsoluteGroupDelay Engine entered invalid state (" & sInvalidState & ")")
            End Select

        Catch ex_VISA As ODA_VISAException
            ' NextState is left unchanged on these two numbers, so the interrupted state runs
            ' again on the next call.
            If ex_VISA.Number = 1000 Or ex_VISA.Number = 1001 Then
                ' instrument timeouts are ignored
            Else
                Throw (New ODA_VISAException(ex_VISA.Number, ex_VISA.Message))
            End If
        Catch ex_ODA As ODA_Exception
            ' Re-raised as a new exception that keeps the number and message.
            Throw (New ODA_Exception(ex_ODA.Number, ex_ODA.Message))
        Catch ex As Exception
            Throw (New ODA_Exception(UN_ERROR, ex.Message))
        Finally
            ' Runs after every call, including calls that never acquired the lock, so the light
            ' source is never left held by this test.
            If Not m_oTLS Is Nothing Then
                m_oTLS.ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.eRelease)
            End If
        End Try
    End Function
    ''' <summary>
    ''' Releases the light-source lock, then drops every instrument and measurement reference, so
    ''' the object cannot run again after this.
    ''' </summary>
    Public Overrides Sub Dispose()
        Try
            If Not m_DemoMode Then

            End If
        Catch ex_VISA As ODA_VISAException
        Finally
            If Not m_oTLS Is Nothing Then
                m_oTLS.ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.eRelease)
            End If
            ' make sure all references are destroyed on exit.
            m_oMeas = Nothing
            m_oNorm = Nothing
            m_oTLS = Nothing
            m_oPNA = Nothing
            GC.SuppressFinalize(Me)
        End Try
    End Sub
#End Region

End Class
