Option Explicit On

Imports System.Math
Imports Agilent.RALVITRA.Solnono.InstrumentObjects
Imports Agilent.RALVITRA.Solnono.InstrumentObjects.ODACommon
Imports Agilent.RALVITRA.Solnono.Diagnostics
Imports System.Runtime.CompilerServices

''' <summary>
''' Handles running the PDA test (AKA Noise Floor test).
''' </summary>
''' <remarks>
''' We take two different measurements here
''' (1) A full-length sweep on a scalar channel with the Modulation bias on
''' (2) 5nm sweeps across the range being tested, gain stages are set manually on this
''' </remarks>
Partial Friend Class PDATestThatUsesGainSwitchFixes
    Inherits tstObject


#Region " Variable Declarations "

    ''' <summary>
    ''' The backing field is overwritten on every read, so this getter always returns this fixed
    ''' name.
    ''' </summary>
    Public Overrides ReadOnly Property TestName() As String
        Get
            m_TestName = "Normalization - Phase Dynamic Accuracy"
            Return m_TestName
        End Get
    End Property

    Private m_oPNA As instAg880x
    Private m_oTLS As instAg816x
    Private m_oMeas As ODAMeasure
    Private m_oNorm As ODANormal
    Private m_otstGainStages As tstGainStages


    Private NextState As enumPDAState


    'Defined by default config
    Private m_PNA_ModBias As Double
    Private m_PNA_PowerLevel As Double
    Private m_PNA_NumPoints As Integer
    Private m_PNA_IFBandwidth As Double
    Private m_PNA_ModFreq As Double
    Private m_PNA_AverageFactor As Integer
    Private m_PNA_PhaseMargin As Double
    Private m_PNA_SweepTime As Double
    Private m_PNA_NoiseChannel As instAg880x.enumPNAChannel
    Private m_PNA_PDAChannel As instAg880x.enumPNAChannel

    Private m_PNA_NoiseMeasRef1 As Integer
    Private m_PNA_PDAMeasRef1 As Integer
    Private m_PNA_NoiseMeasRef2 As Integer
    Private m_PNA_PDAMeasRef2 As Integer


    Private m_TLS_WaveLength As Double
    Private m_TLS_StartWavelength As Double
    Private m_TLS_StopWavelength As Double
    Private m_TLS_PowerLevel As Double
    Private m_TLSPowerSelect As instAg816x.eOutputPath
    Private m_TLSWavelengthOffset As Double
    Private m_NoiseXAxis() As Double


    Private Const UN_ERROR As Integer = 1465
    ''' <summary>
    ''' Passed as the step argument to the laser's maximum-power search over the start/stop
    ''' window.
    ''' </summary>
    Private Const MAX_NOISE_STEP As Integer = 40

    Private Const GAIN_SWITCH_SETTLE_TIME As Double = 15 'seconds
    Private m_oGSTrackerPort1 As GainSwitchTracker
    Private m_oGSTrackerPort2 As GainSwitchTracker

    Private m_AttenOffset As Double

    Private m_Normalize As Boolean
    Private m_Port1Enabled As Boolean
    Private m_Port2Enabled As Boolean

    Private m_SmoothFIR As New SmoothFIR.Filter
    ''' <summary>
    ''' Nine taps, symmetric about the centre and summing to 1.0, so a flat trace keeps its
    ''' level after filtering.
    ''' </summary>
    Private m_adKernel() As Double = {0.0052877776245762, -0.109206085410735, _
        0.0802602681749639, 0.309133709105235, 0.429048661011918, _
        0.309133709105235, 0.0802602681749639, -0.109206085410735, _
        0.0052877776245762}

    Private m_DemoMode As Boolean
    Private m_Repeat As Boolean
    Private m_RunCount As Integer
    Private m_Port As tstObject.enumTestPort
    Private m_TestName As String
    Private m_TestType As enumTestType
    Private m_EstimatedTestTime As Double

#End Region

#Region "   GainSwitchTracker"

    ''' <summary>
    ''' Tracks one port's receiver gain stage through the sequence 3, 1, 0. It predicts from
    ''' recent gain values when the next reading will cross the switch point for the current
    ''' stage.
    ''' </summary>
    Private Class GainSwitchTracker
        Private Const MAX_ENTRIES As Integer = 4

        ''' <summary>
        ''' Stage order is fixed. MoveNext never goes past the last entry (stage 0), which is
        ''' terminal.
        ''' </summary>
        Private ReadOnly m_GainStages() As Integer = {3, 1, 0}
        Private m_GSIndex As Integer
        ''' <summary>
        ''' Holds at most MAX_ENTRIES recent gain values and forms the window for the slope
        ''' estimate.
        ''' </summary>
        Private m_GainValueList As New Queue(MAX_ENTRIES)

        Private m_SwitchPoints() As Double
        Private m_initialPhaseOffset As Double
        Private m_LastGainValue As Double

        Public Sub New()
            m_GSIndex = 0
        End Sub

        'SwitchPoints should be in terms of gain value,
        'not wavelength: the analyzer's switch points, in the
        'electrical dB that GainStage_FindGainStageForValue compares.
        Public Sub Init(ByVal ParamArray SwitchPoints() As Double)
            m_GSIndex = 0
            m_GainValueList.Clear()
            SetSwitchPoints(SwitchPoints)
        End Sub

        ''' <summary>
        ''' Hardware stage value (3, 1 or 0), not the index.
        ''' </summary>
        Public ReadOnly Property Current() As Integer
            Get
                Return m_GainStages(m_GSIndex)
            End Get
        End Property

        ''' <summary>
        ''' Returns the last stored value times two, e.g. 1.5 gives 3.0.
        ''' </summary>
        Public ReadOnly Property LastGainValueElectrical() As Double
            Get
                Return m_LastGainValue * 2
            End Get
        End Property

        Public WriteOnly Property InitialPhaseOffset() As Double
            Set(ByVal value As Double)
                m_initialPhaseOffset = value
            End Set
        End Property

        ''' <summary>
        ''' History is cleared so deltas recorded at the old stage never feed the prediction for
        ''' the new one.
        ''' </summary>
        Public Sub MoveNext()
            m_GSIndex += 1
            If m_GSIndex >= m_GainStages.Length Then
                m_GSIndex = m_GainStages.Length - 1
            End If
            m_GainValueList.Clear()
        End Sub

        Private Sub SetSwitchPoints(ByVal ParamArray SwitchPoints() As Double)
            ' Entry i is the switch point for stage index i, so Init needs at least two points
            ' (stages 3 and 1). With fewer, IsSwitchNeeded indexes past the array once a value
            ' is queued. Each point is halved, e.g. 10 is stored as 5.
            ReDim m_SwitchPoints(SwitchPoints.Length - 1)
            For i As Integer = 0 To SwitchPoints.Length - 1
                m_SwitchPoints(i) = SwitchPoints(i) / 2
            Next i
        End Sub

        'Should be in optical gain units, as GetOpticalPowerAndPhase
        'returns them (half the electrical dB); the switch points are
        'halved to match.
        'NOTE:  MUST BE OPTICAL GAIN VALUES
        Public Sub AddGainValue(ByVal dVal As Double)

            'Remove the oldest entry
            'if we are about to exceed capacity
            If m_GainValueList.Count >= MAX_ENTRIES Then
                ' Dropping the oldest first keeps the window at four values.
                m_GainValueList.Dequeue()
            End If

            m_GainValueList.Enqueue(dVal)
            m_LastGainValue = dVal

        End Sub

        ''' <summary>
        ''' The summed consecutive deltas telescope to (last - first) / (n - 1). For example, 2,
        ''' 3, 5, 6 gives (6 - 2) / 3 = 1.333.
        ''' </summary>
        Private Function GetAverageGainDelta() As Double

            Dim dTotalGainDelta As Double = 0
            Dim dGainDelta As Double
            Dim iNumValues As Integer
            Dim adGv() As Double

            iNumValues = m_GainValueList.Count

            'not needed for 1 or less data points
            If iNumValues <= 1 Then
                ' One value or none gives no slope, so the prediction falls back to the last
                ' value alone.
                Return 0
            End If

            ReDim adGv(iNumValues - 1)
            m_GainValueList.CopyTo(adGv, 0)

            For i As Integer = 1 To iNumValues - 1

                dGainDelta = adGv(i) - adGv(i - 1)
                dTotalGainDelta += dGainDelta

            Next i

            ' Divides by the number of intervals (n - 1), not the number of values.
            dTotalGainDelta /= iNumValues - 1

            Return dTotalGainDelta

        End Function

        ''' <summary>
        ''' Returns False at the last stage or right after Init/MoveNext empties the queue.
        ''' Otherwise the predicted value is compared with the halved switch point. For example,
        ''' Init(10) stores 5, and last 4.5 plus average delta 0.7 gives 5.2 &gt; 5, so True.
        ''' </summary>
        Public Function IsSwitchNeeded() As Boolean

            Dim dGainSwitchPoint As Double
            Dim dAverageGainDelta As Double

            'Just ignore gain stage 0, it always works well
            If m_GSIndex >= (m_GainStages.Length - 1) Then
                Return False
            ElseIf m_GainValueList.Count = 0 Then
                Return False
            End If

            'Get switch point
            dGainSwitchPoint = m_SwitchPoints(m_GSIndex)

            'get average delta between last X gain values
            dAverageGainDelta = GetAverageGainDelta()

            'Add average delta to last gain value to predict near-future gain value
            Return ((m_LastGainValue + dAverageGainDelta) > dGainSwitchPoint)


        End Function

        'Take old phase and offset it
        'as indicated by the phase difference
        'between the old and new gain stages.
        Public Function GetNewPhaseOffset(ByVal PhaseAtOldGainStage As Double, _
                                          ByVal PhaseAtNewGainStage As Double) _
                                          As Double
            ' Visual Basic Mod on Double keeps the dividend's sign, so the result lies in
            ' (-360, 360). For example, 350 + (30 - 10) gives 10, while 10 + (-30) stays -20.
            Return (m_initialPhaseOffset + (PhaseAtNewGainStage - PhaseAtOldGainStage)) Mod 360

        End Function

    End Class

#End Region   'GainSwitchTracker

#Region "   Public Properties"

    Public Overrides Property DemoMode() As Boolean
        Get
            Return m_DemoMode
        End Get

        Set(ByVal Value As Boolean)
            m_DemoMode = Value
        End Set

    End Property 'DemoMode

    Public Overrides ReadOnly Property EstimatedTestTime() As System.TimeSpan
        Get
            Return TimeSpan.FromSeconds(m_EstimatedTestTime)
        End Get

    End Property 'EstimatedTestTime

    ''' <summary>
    ''' The getter returns the default (eAllPorts) and the setter discards its value. Port
    ''' selection comes from PortMode in Setup.
    ''' </summary>
    Public Overrides Property Port() As enumTestPort
        Get
        End Get

        Set(ByVal Value As enumTestPort)
        End Set
    End Property 'Port

    Public Overrides Property Repeat() As Boolean
        Get
            Return m_Repeat
        End Get

        Set(ByVal Value As Boolean)
            m_Repeat = Value
        End Set

    End Property 'Repeat

    Public Overrides Property RunCount() As Integer
        Get
            Return m_RunCount
        End Get

        Set(ByVal Value As Integer)
            m_RunCount = Value
        End Set

    End Property 'RunCount

    Public Overrides Property TestType() As enumTestType
        Get
            Return m_TestType
        End Get

        Set(ByVal Value As enumTestType)
            m_TestType = Value
        End Set

    End Property 'TestType

#End Region

#Region "   Private Methods"

    ''' <summary>
    ''' Builds two receiver bit fields. Port 1's stage occupies the low two bits of iAdvGainVal,
    ''' and port 2's is shifted up by 2^6. For example, stages 3 and 1 give 3 Or 64 = 67. A
    ''' disabled port sets its bits in GainStage instead: 60 Or 192 = 252 when port 2 is off.
    ''' Both trackers must exist, so this cannot run after a SimulateData construction.
    ''' </summary>
    Private Sub SetGainStageBits()
        'varialbe to store desired GainStage
        Dim GainStage As Integer = 0
        Dim iAdvGainVal As Integer = 0

        'Calculate the Gain Stage Values
        GainStage = 60

        If m_Port1Enabled Then
            iAdvGainVal = iAdvGainVal Or _
                        CInt(m_oGSTrackerPort1.Current)
        Else
            GainStage = GainStage Or 3
        End If

        If m_Port2Enabled Then
            iAdvGainVal = iAdvGainVal Or _
                        CLng(m_oGSTrackerPort2.Current * 2 ^ 6)
        Else
            GainStage = GainStage Or 192
        End If

        'Send to the optical receiver
        m_oPNA.GainStageAdvanced(GainStage) = iAdvGainVal


    End Sub

    Private Function FindTLSMaxPower() As Double

        ' After Setup m_Normalize is always True, so the laser is queried. Otherwise the power
        ' chosen in Setup is returned unchanged.
        If m_Normalize Then
            m_TLS_PowerLevel = m_oTLS.GetMaxPowerForRange(m_TLS_StartWavelength, _
                            m_TLS_StopWavelength, MAX_NOISE_STEP)
        End If

        Return m_TLS_PowerLevel

    End Function

    ''' <summary>
    ''' Order matters. The setup trigger is set first, then both channels are configured and
    ''' swept once. Channel events and the data-taking trigger are switched on only after those
    ''' setup sweeps.
    ''' </summary>
    Private Sub PNA_SendSettings()
        Dim i As Integer

        'Clear display and status bytes
        m_oPNA.ClearAllWindows()
        'Sets the trigger signal before setting up the measurements
        m_oPNA.TriggerSignal = AgilentPNA835x.NATriggerSignal.naTriggerManual

        'Use port-I on scalar for phase analysis
        'to prevent smoothing bugs.

        'Set filter mode (while preventing errors involved in the switch)
        If m_Port1Enabled Then
            ' The returned references are kept for the smoothing and statistics calls below.
            ' Noise traces go to window 1 and PDA traces to window 2, all sourced from port 1.
            m_PNA_NoiseMeasRef1 = m_oPNA.SetAR(m_PNA_NoiseChannel, _
             instAg880x.enumPNAReference.eR, instAg880x.enumPNASrcPort.ePORT1, _
             instAg880x.enumPNAWindow.eWindow1)
            m_PNA_PDAMeasRef1 = m_oPNA.SetAR(m_PNA_PDAChannel, _
                instAg880x.enumPNAReference.eR, instAg880x.enumPNASrcPort.ePORT1, _
                instAg880x.enumPNAWindow.eWindow2)
        End If

        If m_Port2Enabled Then
            'Do the same for B/R
            m_PNA_NoiseMeasRef2 = m_oPNA.SetBR(m_PNA_NoiseChannel, _
             instAg880x.enumPNAReference.eR, instAg880x.enumPNASrcPort.ePORT1, _
             instAg880x.enumPNAWindow.eWindow1)
            m_PNA_PDAMeasRef2 = m_oPNA.SetBR(m_PNA_PDAChannel, _
                instAg880x.enumPNAReference.eR, instAg880x.enumPNASrcPort.ePORT1, _
                instAg880x.enumPNAWindow.eWindow2)
        End If

        'set DAC1 to the laser modulation bias in volts
        m_oPNA.SetDAC(instAg880x.enumDACChannel.eDAC1, m_PNA_ModBias)

        'Set points to a low number for setting up the measurement
        m_oPNA.SetNumPoints(m_PNA_NoiseChannel, 201)

        m_oPNA.SetPower(m_PNA_NoiseChannel, instAg880x.enumPNASrcPort.ePORT1, _
                        m_PNA_PowerLevel)

        'Set the IF bandwidth to tuned level to remove the amout of dwell time
        'at each step
        m_oPNA.SetIfbw(m_PNA_NoiseChannel, 70)

        'Too high an average factor (say, 5000)
        'can lead to all zeroes in the data.
        m_oPNA.SetAvgFactor(m_PNA_NoiseChannel, CShort(m_PNA_AverageFactor))

        'CW source to the modulation frequency
        m_oPNA.SetCWFrequency(m_PNA_NoiseChannel, m_PNA_ModFreq)

        m_oPNA.SetSweepAuto(m_PNA_NoiseChannel)

        'Turn on smoothing for the scalar sweeps
        If m_Port1Enabled Then
            m_oPNA.SetSmoothing(m_PNA_NoiseMeasRef1, False, 0.035)
            m_oPNA.SetStats(m_PNA_NoiseMeasRef1, True)
        End If

        If m_Port2Enabled Then
            m_oPNA.SetSmoothing(m_PNA_NoiseMeasRef2, False, 0.035)
            m_oPNA.SetStats(m_PNA_NoiseMeasRef2, True)
        End If


        'Do a quick scalar sweep to get the frequency vs. bias parameter
        m_oPNA.DoSingleSweep(m_PNA_NoiseChannel, True)

        ' The 201-point noise sweep has 200 intervals, so each step is sweep time / 200. This
        ' array holds 193 points: a 2 s sweep gives a 0.01 s step ending at 1.92 s.
        ReDim m_NoiseXAxis(192)
        Dim dNoiseScale As Double
        ' Read after the sweep so the value reflects the automatic sweep time.
        dNoiseScale = m_oPNA.GetSweepTime(m_PNA_NoiseChannel, 0) / 200
        For i = 0 To m_NoiseXAxis.GetUpperBound(0)
            m_NoiseXAxis(i) = dNoiseScale * i
        Next i

        'Set up trace for frequency vs. power in degrees, use port-I for phase analysis
        'to prevent smoothing bugs

        'Set power levels (in dBm) for source-1 input
        m_oPNA.SetNumPoints(m_PNA_PDAChannel, CShort(m_PNA_NumPoints))

        m_oPNA.SetPower(m_PNA_PDAChannel, instAg880x.enumPNASrcPort.ePORT1, _
                        m_PNA_PowerLevel)

        m_oPNA.SetIfbw(m_PNA_PDAChannel, m_PNA_IFBandwidth)

        'Too high an average factor tells the PNA to capture
        'data until it gets that many sweeps.  This is why
        'large averagins can take up to 5 minutes.
        m_oPNA.SetAvgFactor(m_PNA_PDAChannel, CShort(m_PNA_AverageFactor))

        'CW source to the modulation frequency
        m_oPNA.SetCWFrequency(m_PNA_PDAChannel, m_PNA_ModFreq)

        m_oPNA.SetSweepAuto(m_PNA_PDAChannel)


        'Turn on smoothing for the scalar sweeps
        If m_Port1Enabled Then
            m_oPNA.SetSmoothing(m_PNA_PDAMeasRef1, False, 0.035)
            m_oPNA.SetStats(m_PNA_PDAMeasRef1, True)
        End If

        If m_Port2Enabled Then
            m_oPNA.SetSmoothing(m_PNA_PDAMeasRef2, False, 0.035)
            m_oPNA.SetStats(m_PNA_PDAMeasRef2, True)
        End If

        'Do a quick scalar sweep to get the frequency vs. bias parameter
        m_oPNA.DoSingleSweep(m_PNA_PDAChannel, True)


        m_oPNA.Channel_Events(True)
        'Set the trigger type for taking data
        m_oPNA.TriggerType = AgilentPNA835x.NATriggerType.naTriggerTypeGlobal

        'Set the trigger signal for taking data
        m_oPNA.TriggerSignal = AgilentPNA835x.NATriggerSignal.naTriggerInternal


    End Sub

#End Region

#Region "   Constructor/Destructor"

    ''' <summary>
    ''' With SimulateData the instruments, gain-stage test and trackers stay Nothing. Setup and
    ''' SetGainStageBits dereference them, so they cannot be used in that mode.
    ''' </summary>
    Public Sub New(ByRef oMeas As ODAMeasure, ByRef oNorm As ODANormal, _
                   ByRef oPNA As instAg880x, ByRef oTLS As instAg816x, _
                   Optional ByVal SimulateData As Boolean = False)

        MyBase.New()

        m_oMeas = oMeas
        m_oNorm = oNorm
        'Do not set up instruments if not necessary
        If Not SimulateData Then
            m_oPNA = oPNA
            m_oTLS = oTLS
            m_otstGainStages = New tstGainStages(m_oMeas, m_oNorm, _
                m_oPNA, m_oTLS, SimulateData)

            m_oGSTrackerPort1 = New GainSwitchTracker
            m_oGSTrackerPort2 = New GainSwitchTracker
        End If

    End Sub

    ''' <summary>
    ''' In demo mode everything inside the Try is skipped, but Finally still releases the laser
    ''' lock and drops every reference. Only ODA_VISAException is swallowed; other errors
    ''' propagate after Finally.
    ''' </summary>
    Public Overrides Sub Dispose()

        Try
            'No need to try to dispose of these
            'and hide their errors if they weren't even created
            If m_DemoMode Then
                Exit Try
            End If

            'Always clean up gain stage object
            If m_otstGainStages IsNot Nothing Then
                m_otstGainStages.Dispose()
            End If

            'Wipe out object arrays of data IF abort entered.
            If Abort Then
                'Clean up operations.  Wrap each in a separate try block
                'to ensure that all results are picked up.  The individual results
                'are undefined if the test was aborted.

                Try
                    ' Each port is cleared in its own Try so a failure on port 1 does not
                    ' leave port 2's partial results in place.
                    If m_Port1Enabled Then
                        m_oNorm.Results.Port1.PDA.Enabled = False
                        If m_oNorm.Results.Port1.PDA.PDAArray IsNot Nothing Then
                            m_oNorm.Results.Port1.PDA.PDAArray = Nothing
                        End If
                    End If
                Catch
                End Try

                Try
                    If m_Port2Enabled Then
                        m_oNorm.Results.Port2.PDA.Enabled = False
                        If m_oNorm.Results.Port2.PDA.PDAArray IsNot Nothing Then
                            m_oNorm.Results.Port2.PDA.PDAArray = Nothing
                        End If
                    End If
                Catch
                End Try

            End If

        Catch ex As ODA_VISAException
        Finally
            If Not m_oTLS Is Nothing Then
                ' The lock is released under this type's name, so the acquiring call must use
                ' the same key.
                m_oTLS.ThreadProtection(Me.GetType().Name, _
                    instAg816x.eThreadProtection.eRelease)
            End If

            m_oNorm = Nothing
            m_oMeas = Nothing
            m_oTLS = Nothing
            m_oPNA = Nothing
            m_otstGainStages = Nothing
            GC.SuppressFinalize(Me)
        End Try

    End Sub 'Dispose

#End Region

#Region "   Public Methods"

    Public Overrides Sub Setup(ByVal Normalize As Boolean, _
                    ByRef CheckStatusMsg As Boolean)

        Dim oSettings As ODASettings = m_oMeas.Settings

        ' Set True regardless of the Normalize argument.
        m_Normalize = True

        'Setup default parameters  (Ulitimately these
        'should live in the ODAMeasure object)
        m_PNA_ModFreq = oSettings.Resolution.RFModulationFrequency
        m_PNA_PowerLevel = oSettings.Sensitivity.RFPower
        m_PNA_NumPoints = 51
        m_PNA_IFBandwidth = 10
        m_PNA_AverageFactor = 1


        'set to channels
        m_PNA_NoiseChannel = instAg880x.enumPNAChannel.eChannel1
        m_PNA_PDAChannel = instAg880x.enumPNAChannel.eChannel2


        'set to modulation bias
        m_PNA_ModBias = m_oNorm.ModBiasVoltage.RawDataValue

        ' The offset is applied only when MWM is both enabled and detected. Otherwise the
        ' field keeps its earlier value, which is 0 on first use.
        If oSettings.MWMParams.Enabled And _
                    oSettings.MWMParams.Detected Then
            m_TLSWavelengthOffset = m_oNorm.WavelengthOffset.RawDataValue
        End If

        'set TLS to middle of center-scan range and 0.1 on either side
        m_TLS_WaveLength = (m_oNorm.Results.XStart + m_oNorm.Results.XStop) _
                            / 2 + m_TLSWavelengthOffset
        'Operation truncates, this fixes it instead
        m_TLS_WaveLength = Math.Round(m_TLS_WaveLength, 9)
        m_TLS_StartWavelength = m_TLS_WaveLength - 0.1   '0.1 nm
        m_TLS_StopWavelength = m_TLS_WaveLength + 0.1   '0.1 nm

        'Set TLS power level as high in the TLS range as possible
        If oSettings.TLSParams.TLSPowerSelect = ODATLS.eTLSPowerSelect.eHigh Then
            m_TLS_PowerLevel = oSettings.TLSParams.TLSHighPower
        Else
            m_TLS_PowerLevel = oSettings.TLSParams.TLSLowSSEPower
        End If

        m_TLSPowerSelect = oSettings.TLSParams.TLSPowerSelect

        ' The port flags are only ever set True here, so a port enabled by an earlier Setup
        ' stays enabled. Any mode other than a single port enables both.
        Select Case m_oNorm.MeasSettingsCopy.PortMode
            Case ePortsEnabled.ePort1
                m_Port1Enabled = True
                m_oNorm.Results.Port1.PDA.Enabled = m_Port1Enabled
            Case ePortsEnabled.ePort2
                m_Port2Enabled = True
                m_oNorm.Results.Port2.PDA.Enabled = m_Port2Enabled
            Case Else
                m_Port1Enabled = True
                m_Port2Enabled = True
                m_oNorm.Results.Port1.PDA.Enabled = m_Port1Enabled
                m_oNorm.Results.Port2.PDA.Enabled = m_Port2Enabled
        End Select

        oSettings = Nothing

        m_otstGainStages.Port = m_oNorm.MeasSettingsCopy.PortMode
        m_otstGainStages.Setup(m_Normalize, CheckStatusMsg)
        ' The gain-stage subtest is forced to run once per run of this test.
        m_otstGainStages.Repeat = False

    End Sub 'Setup

    Public Overrides Sub Initiate()

        ' Counts every Initiate call, including demo runs.
        m_RunCount += 1

        If m_DemoMode Then
            NextState = enumPDAState.eDemoMode
        Else
            NextState = enumPDAState.eInit
        End If

    End Sub

#End Region

#Region "   Private Types and Variables"

    ''' <summary>
    ''' eDemoMode is 100, and the rest follow in declaration order: eInit = 101 through
    ''' eWaitForPNAToSettle = 113. Inserting a member renumbers all later ones.
    ''' </summary>
    Private Enum enumPDAState As Integer
        eDemoMode = 100

        eInit
        eInitiateGainStages
        eRunGainStages
        eInitTLS
        eInitPNA
        eFindPhaseOffset
        eInitGainSwitchTracker
        eInitData
        eSetAttenAndModFreq

        eAttenDelay
        ePDATakePNASweep
        eNoiseTakePNASweep
        eWaitForPNAToSettle

    End Enum

#End Region

End Class 'PDATestThatUsesGainSwitchFixes
