''' <summary>
''' Runs a phase dynamic accuracy normalization as a state machine that the caller drives by calling
''' Run repeatedly, after Setup and then Initiate. Setup copies the PNA and laser settings from the
''' measurement and normalization objects and chooses the ports, and Initiate picks the starting
''' state. Run tunes the tunable laser, builds noise and PDA measurements on two PNA channels, and
''' zeroes their phase. It then steps the laser attenuation from its upper limit down to its lower
''' limit one unit at a time. At each step it stores FIR-smoothed mean gain and phase for each
''' enabled port, plus noise sigmas for the 40 lowest attenuations. Static locals hold the loop
''' position between calls, and each use of the laser is bracketed by ThreadProtection acquire and
''' release.
''' </summary>
Friend Class tstPDA
	Inherits tstObject

	''' <summary>
	''' Left Nothing, like m_oTLS, when the constructor is given SimulateData True.
	''' </summary>
	Private m_oPNA As instAg880x
	Private m_oTLS As instAg816x
	''' <summary>
	''' m_oMeas supplies the settings read in Setup; m_oNorm supplies bias, wavelength span and port
	''' mode, and receives the PDA results.
	''' </summary>
	Private m_oMeas As InstrumentObjects.ODAMeasure
	Private m_oNorm As InstrumentObjects.ODANormal

	''' <summary>
	''' Current step of Run; set by Initiate and advanced inside Run.
	''' </summary>
	Private NextState As enumPDAState
	''' <summary>
	''' Values start at 100; in eDemoMode, Run returns True at once without touching the
	''' instruments.
	''' </summary>
	Private Enum enumPDAState
		eDemoMode = 100
		eInit
		eInitTLS
		eInitPNA
		eFindPhaseOffset
		eInitData
		eSetAttenAndModFreq
		eAttenDelay
		ePDATakePNASweep
		eNoiseTakePNASweep
	End Enum

	''' <summary>
	''' Filled in Setup. The noise channel reuses the power, averaging and frequency, but
	''' PNA_SendSettings gives it its own 201 points and an IF bandwidth of 70.
	''' </summary>
	Private m_PNA_ModBias As Double
	Private m_PNA_PowerLevel As Double
	Private m_PNA_NumPoints As Integer
	Private m_PNA_IFBandwidth As Double
	Private m_PNA_ModFreq As Double
	Private m_PNA_AverageFactor As Integer
	Private m_PNA_PhaseMargin As Double
	Private m_PNA_SweepTime As Double
	Private m_PNA_NoiseChannel As Engine.instAg880x.enumPNAChannel
	Private m_PNA_PDAChannel As Engine.instAg880x.enumPNAChannel
	''' <summary>
	''' Measurement numbers returned by SetAR (port 1) and SetBR (port 2); they are used later to
	''' set phase offsets and to read traces.
	''' </summary>
	Private m_PNA_NoiseMeasRef1 As Integer
	Private m_PNA_PDAMeasRef1 As Integer
	Private m_PNA_NoiseMeasRef2 As Integer
	Private m_PNA_PDAMeasRef2 As Integer

	''' <summary>
	''' The centre of the normalization result span plus any wavelength-meter offset; start and stop
	''' bracket it by 0.1 for the maximum-power query.
	''' </summary>
	Private m_TLS_WaveLength As Double
	Private m_TLS_StartWavelength As Double
	Private m_TLS_StopWavelength As Double
	Private m_TLS_PowerLevel As Double
	Private m_TLSPowerSelect As instAg816x.eOutputPath
	''' <summary>
	''' Stays 0 unless Setup finds the wavelength meter both enabled and detected.
	''' </summary>
	Private m_TLSWavelengthOffset As Double

	''' <summary>
	''' Time axis for the noise traces: 193 points spaced at the noise sweep time divided by 200. It
	''' is the x input of the straight-line fit removed before each standard deviation.
	''' </summary>
	Private m_NoiseXAxis As Double()

	''' <summary>
	''' Setup sets this True, which makes FindTLSMaxPower ask the laser for its maximum power.
	''' </summary>
	Private m_Normalize As Boolean
	''' <summary>
	''' Chosen from the normalization port mode; each flag gates its own measurements, phase
	''' offsets, result table and abort cleanup.
	''' </summary>
	Private m_Port1Enabled As Boolean
	Private m_Port2Enabled As Boolean

	Private m_SmoothFIR As New SmoothFIR.Filter
	''' <summary>
	''' Symmetric 9-tap kernel whose taps sum to 1, so smoothing leaves a constant trace unchanged
	''' and the mean gain and phase keep their level. Its 9 taps have 193 full-overlap positions
	''' over 201 points (201 − 9 + 1), which is the length of m_NoiseXAxis.
	''' </summary>
	Private m_adKernel As Double() = {0.0052877776245762, -0.109206085410735, 0.0802602681749639, 0.309133709105235, 0.429048661011918, 0.309133709105235, 0.0802602681749639, -0.109206085410735, 0.0052877776245762}
	' +------------------------------------------------------------------------------+
	' |  Mod Frequencies			| Metrabyte Reference															   |
	' +------------------------------------------------------------------------------+
	' |  50Hz						| AGMTB035 (50Hz Extrenal Modulation)				     		 |
	' |  100Hz						| AGMTB064 (100Hz Extrenal Modulation)				   	 |
	' |  200Hz						| AGMTB065 (200Hz Extrenal Modulation)				   	 |
	' |  500Hz						| AGMTB066 (500Hz Extrenal Modulation)				   	 |
	' |  1000Hz					| AGMTB009 (1kHz Extrenal Modulation)				   		 |
	' |  2000Hz					| AGMTB067 (2000Hz Extrenal Modulation Bucket)	 |
	' +------------------------------------------------------------------------------+

	Private ad_ModulationFrequencies As Double() = {50, 100, 200, 500, 1000, 2000}
	''' <summary>
	''' Names the slots of the six-value table above; Setup replaces that table with a single entry,
	''' the configured RF modulation frequency.
	''' </summary>
	Private Enum enumModulationFrequency
		e50 = 0
		e100 = 1
		e200 = 2
		e500 = 3
		e1000 = 4
		e2000 = 5
	End Enum

	''' <summary>
	''' Error number given to any non-VISA exception that Run wraps.
	''' </summary>
	Private Const UN_ERROR As Integer = 1465
	''' <summary>
	''' Only element indexes below this value, the 40 lowest attenuations, get a noise sweep; the
	''' other indexes get NaN sigmas.
	''' </summary>
	Private Const MAX_NOISE_STEP As Integer = 40
	'****************************************************************************************************************************
	'	Derived Public Properties
	'****************************************************************************************************************************

	Private m_DemoMode As Boolean
	''' <summary>
	''' Read by Initiate to start in eDemoMode, and by Dispose to skip result cleanup.
	''' </summary>
	Public Overrides Property DemoMode() As Boolean
		Get
			Return m_DemoMode
		End Get
		Set(ByVal Value As Boolean)
			m_DemoMode = Value
		End Set
	End Property

	Private m_Repeat As Boolean
	Public Overrides Property Repeat() As Boolean
		Get
			Return m_Repeat
		End Get
		Set(ByVal Value As Boolean)
			m_Repeat = Value
		End Set
	End Property

	Private m_RunCount As Integer
	''' <summary>
	''' Incremented by each Initiate call.
	''' </summary>
	Public Overrides Property RunCount() As Integer
		Get
			Return m_RunCount
		End Get
		Set(ByVal Value As Integer)
			m_RunCount = Value
		End Set
	End Property

	Private m_Port As enumTestPort
	Public Overrides Property Port() As enumTestPort
		Get
		End Get
		Set(ByVal Value As enumTestPort)
		End Set
	End Property

	Private m_TestName As String
	Public Overrides ReadOnly Property TestName() As String
		Get
			' Assigned on every read; nothing else writes this field.
			m_TestName = "Normalization - Phase Dynamic Accuracy"
			Return m_TestName
		End Get
	End Property

	Private m_TestType As InstrumentObjects.ODACommon.enumTestType
	Public Overrides Property TestType() As InstrumentObjects.ODACommon.enumTestType
		Get
			Return m_TestType
		End Get
		Set(ByVal Value As InstrumentObjects.ODACommon.enumTestType)
			m_TestType = Value
		End Set
	End Property

	Private m_EstimatedTestTime As Double
	''' <summary>
	''' Run sets the seconds value to 420 in eInitData, so this reads 7 minutes after that step and
	''' zero before it.
	''' </summary>
	Public Overrides ReadOnly Property EstimatedTestTime() As TimeSpan
		Get
			Return TimeSpan.FromSeconds(m_EstimatedTestTime)
		End Get
	End Property

	' ****************************************************************************************************************************
	'   Setup settings part
	' ****************************************************************************************************************************
	Public Overrides Sub Setup(ByVal Normalize As Boolean, ByRef CheckStatusMsg As Boolean)
		' Must run before Initiate and Run. It fills the PNA and laser settings, reduces the
		' frequency table to one entry, and sets the port flags that every later step checks.
		Dim ODASettings As InstrumentObjects.ODASettings

		ODASettings = m_oMeas.Settings

		m_Normalize = True

		m_PNA_ModFreq = ODASettings.Resolution.RFModulationFrequency
		m_PNA_PowerLevel = ODASettings.Sensitivity.RFPower
		m_PNA_NumPoints = 51
		m_PNA_IFBandwidth = 10
		m_PNA_AverageFactor = 1
		m_PNA_NoiseChannel = instAg880x.enumPNAChannel.eChannel1
		m_PNA_PDAChannel = instAg880x.enumPNAChannel.eChannel2
		m_PNA_ModBias = m_oNorm.ModBiasVoltage.RawDataValue

		' With one element the upper bound is 0, so eInitData sizes each PDA table for a single
		' modulation frequency, and the outer frequency loop in ePDATakePNASweep runs once.
		ReDim ad_ModulationFrequencies(0)
		ad_ModulationFrequencies(0) = m_PNA_ModFreq

		' And evaluates both sides. The offset is updated only when the meter is both enabled and
		' detected; otherwise it keeps its earlier value, which is 0 on first use.
		If ODASettings.MWMParams.Enabled And ODASettings.MWMParams.Detected Then
			m_TLSWavelengthOffset = m_oNorm.WavelengthOffset.RawDataValue
		End If
		' Worked example: XStart 1540 and XStop 1560 give a centre of 1550, plus the offset. After
		' rounding to 9 decimals, the ±0.1 bounds give a window of 1549.9 to 1550.1 for
		' GetMaxPowerForRange.
		m_TLS_WaveLength = (CType(m_oNorm.Results, InstrumentObjects.ODABaseResults).XStart + CType(m_oNorm.Results, InstrumentObjects.ODABaseResults).XStop) / 2 + m_TLSWavelengthOffset
		m_TLS_WaveLength = Math.Round(m_TLS_WaveLength, 9)
		m_TLS_StartWavelength = m_TLS_WaveLength - 0.1
		m_TLS_StopWavelength = m_TLS_WaveLength + 0.1
		' FindTLSMaxPower replaces this level while m_Normalize is True; the selector is still
		' passed to the laser as the output path.
		If ODASettings.TLSParams.TLSPowerSelect = InstrumentObjects.ODATLS.eTLSPowerSelect.eHigh Then
			m_TLS_PowerLevel = ODASettings.TLSParams.TLSHighPower
		Else
			m_TLS_PowerLevel = ODASettings.TLSParams.TLSLowSSEPower
		End If
		m_TLSPowerSelect = ODASettings.TLSParams.TLSPowerSelect

		' Port 1 or port 2 mode enables only that port, and any other mode enables both. Flags are
		' only ever set True here, and the matching results table is marked enabled, which Dispose
		' relies on when it clears results after an abort.
		Select Case m_oNorm.MeasSettingsCopy.PortMode
			Case InstrumentObjects.ODACommon.ePortsEnabled.ePort1
				m_Port1Enabled = True
				m_oNorm.Results.Port1.PDA.Enabled = m_Port1Enabled
			Case InstrumentObjects.ODACommon.ePortsEnabled.ePort2
				m_Port2Enabled = True
				m_oNorm.Results.Port2.PDA.Enabled = m_Port2Enabled
			Case Else
				'' by default turn on 1st and 2nd port if the port mode is not selected to port 1 or port 2.
				m_Port1Enabled = True
				m_Port2Enabled = True
				m_oNorm.Results.Port1.PDA.Enabled = m_Port1Enabled
				m_oNorm.Results.Port2.PDA.Enabled = m_Port2Enabled
		End Select

		ODASettings = Nothing
	End Sub

	' ****************************************************************************************************************************
	'   Initiate part
	' ****************************************************************************************************************************
	Public Overrides Sub Initiate()
		' Only the run count and the starting state change here; the Static loop variables in Run
		' are reset by the eInit and eInitData states.
		m_RunCount = m_RunCount + 1

		If m_DemoMode Then
			NextState = enumPDAState.eDemoMode
		Else
			NextState = enumPDAState.eInit
		End If
	End Sub

	' ****************************************************************************************************************************
	'  run part
	' ****************************************************************************************************************************
	Public Overrides Function Run(ByRef NewData_P1 As structUpdateData, ByRef NewData_P2 As structUpdateData, ByRef CheckStatusMsg As Boolean, Optional ByRef SleepInterval As Integer = 10) As Boolean
		' Static locals keep their values between Run calls on this instance, which is how the
		' sweep flag, attenuation and indexes carry over from one step to the next. bSweepStarted
		' is shared by the laser state and both sweep states, and is set back to False whenever
		' one of them finishes, so the next state starts its own operation on entry.
		Static bSweepStarted As Boolean
		Static m_attenStep As Double
		Static m_startAtten As Double
		Static m_stopAtten As Double
		Static m_modFreqIndex As Integer
		Static m_PDAMeasCount As Integer
		Static m_NoisePointCount As Integer

		Dim Current As Double()
		Dim Phase As Double()
		Dim SmoothedCurrent As Double()
		Dim SmoothedPhase As Double()
		Dim Current2 As Double()
		Dim Phase2 As Double()
		Dim SmoothedCurrent2 As Double()
		Dim SmoothedPhase2 As Double()
		Dim PhaseOffset As Double
		Dim PDASweepTime As Double
		Dim NoiseSweepTime As Double
		Dim ODAPdaTable As InstrumentObjects.ODAPdaTable
		Dim ODAPdaTable2 As InstrumentObjects.ODAPdaTable
		Dim ODAPdaDataElement As InstrumentObjects.ODAPdaDataElement

		'Current is used as GAIN here, as it is the real data returned by GetOpticalPowerAndPhase()
		'Phase is used as PHASE here, as it is the real data returned by GetOpticalPowerAndPhase()
		Try
			' Cleared on every call and set True only in eInitData, so the caller sees the
			' estimate flag for one call per run.
			NewData_P1.bTimeEstimateReady = False
			' Each call does one short step and returns False until the last point is stored,
			' except that eDemoMode returns True at once.
			Select Case NextState
				Case enumPDAState.eDemoMode
					Run = True
				Case enumPDAState.eInit
					bSweepStarted = False
					NextState = enumPDAState.eInitTLS
				Case enumPDAState.eInitTLS
					' If the lock is not obtained, the state is unchanged and the next call tries
					' again.
					If m_oTLS.ThreadProtection(Me.GetType().Name, instAg816x.eThreadProtection.eAcquire) Then
						' The first pass configures the laser and starts the wavelength change;
						' later passes poll for its completion.
						If Not bSweepStarted Then
							bSweepStarted = True

							m_oTLS.SetOutputPath(m_TLSPowerSelect)
							m_oTLS.AttenuationAuto = False
							' Set after the output path is chosen and automatic attenuation is
							' switched off, using the level from FindTLSMaxPower.
							m_oTLS.Power = FindTLSMaxPower()
							m_oTLS.OutputState = True

							' The attenuation limits define the loop: element indexes run from
							' stopAtten − startAtten down to 0. For example, limits 0 and 60 give
							' 61 points.
							m_startAtten = m_oTLS.AttenuationLimit(instAg816x.enumMinMax.eMin)
							m_stopAtten = m_oTLS.AttenuationLimit(instAg816x.enumMinMax.eMax)
							' The phase offsets found later are therefore measured with
							' attenuation 0.
							m_oTLS.Attenuation() = 0
							m_oTLS.AttenuationAuto = False

							'Setting TLS wavelength to Wavelength of max point of the power spectrum
							m_oTLS.SetWavelength(m_TLS_WaveLength, True)
						Else
							' Bit &H20 of the laser status byte is polled until it is set; only
							' then is the lock released and the PNA configured.
							If (m_oTLS.Reg_STB() And &H20) = &H20 Then
								bSweepStarted = False
								m_oTLS.GetWavelength()
								m_oTLS.ThreadProtection(Me.GetType().Name, instAg816x.eThreadProtection.eRelease)
								NextState = enumPDAState.eInitPNA

							End If
						End If
					End If
				Case enumPDAState.eInitPNA
					'Note:  The PNA needs to be set here in order to find the phase offsets
					'	    we need to find the phase offsets first in order to size our arrays.
					PNA_SendSettings()
					NextState = enumPDAState.eFindPhaseOffset
				Case enumPDAState.eFindPhaseOffset
					If m_Port1Enabled Then
						' The mean phase of each measurement's current trace becomes its phase
						' offset, so later phase readings are relative to this moment. This needs
						' the measurement numbers created in PNA_SendSettings.
						PhaseOffset = m_oPNA.GetMean(m_PNA_NoiseMeasRef1, AgilentPNA835x.NADataFormat.naDataFormat_Phase)
						m_oPNA.SetPhaseOffset(m_PNA_NoiseMeasRef1, PhaseOffset)
						PhaseOffset = m_oPNA.GetMean(m_PNA_PDAMeasRef1, AgilentPNA835x.NADataFormat.naDataFormat_Phase)
						m_oPNA.SetPhaseOffset(m_PNA_PDAMeasRef1, PhaseOffset)
					End If

					If m_Port2Enabled Then
						PhaseOffset = m_oPNA.GetMean(m_PNA_NoiseMeasRef2, AgilentPNA835x.NADataFormat.naDataFormat_Phase)
						m_oPNA.SetPhaseOffset(m_PNA_NoiseMeasRef2, PhaseOffset)
						PhaseOffset = m_oPNA.GetMean(m_PNA_PDAMeasRef2, AgilentPNA835x.NADataFormat.naDataFormat_Phase)
						m_oPNA.SetPhaseOffset(m_PNA_PDAMeasRef2, PhaseOffset)
					End If

					NextState = enumPDAState.eInitData
				Case enumPDAState.eInitData

					If m_Port1Enabled Then
						' The first argument is the frequency table's upper bound (0 after Setup),
						' and the second is the attenuation span, which the loop uses as the
						' highest element index.
						m_oNorm.Results.Port1.PDA.ReDimArray(ad_ModulationFrequencies.GetUpperBound(0), m_stopAtten - m_startAtten)
						For m_modFreqIndex = 0 To m_oNorm.Results.Port1.PDA.PDAArray.GetUpperBound(0)
							m_oNorm.Results.Port1.PDA.PDAArray(m_modFreqIndex).ModulationFrequency = m_PNA_ModFreq
						Next
						' When both ports are on, port 2 overwrites this count; both tables are
						' sized from the same values.
						m_PDAMeasCount = m_oNorm.Results.Port1.PDA.PDAArray.GetUpperBound(0)
					End If
					If m_Port2Enabled Then
						m_oNorm.Results.Port2.PDA.ReDimArray(ad_ModulationFrequencies.GetUpperBound(0), m_stopAtten - m_startAtten)
						For m_modFreqIndex = 0 To m_oNorm.Results.Port2.PDA.PDAArray.GetUpperBound(0)
							m_oNorm.Results.Port2.PDA.PDAArray(m_modFreqIndex).ModulationFrequency = m_PNA_ModFreq
						Next
						m_PDAMeasCount = m_oNorm.Results.Port2.PDA.PDAArray.GetUpperBound(0)
					End If

					m_oPNA.GetSweepTime(m_PNA_PDAChannel, PDASweepTime)
					m_oPNA.GetSweepTime(m_PNA_NoiseChannel, NoiseSweepTime)

					' Fixed at 420 seconds regardless of the sweep times read just above.
					m_EstimatedTestTime = 420
					NewData_P1.bTimeEstimateReady = True
					' Attenuation starts at its maximum and the element index at stopAtten - startAtten;
					' both count down by 1 per point to index 0. So PDAElements(i) holds the reading
					' taken at attenuation startAtten + i.
					m_attenStep = m_stopAtten
					m_modFreqIndex = 0
					m_NoisePointCount = m_stopAtten - m_startAtten
					NextState = enumPDAState.eSetAttenAndModFreq
				Case enumPDAState.eSetAttenAndModFreq
					If m_oTLS.ThreadProtection(Me.GetType().Name, instAg816x.eThreadProtection.eAcquire) Then
						' Rounded because the step counts down in whole units from the Double
						' upper limit.
						m_oTLS.Attenuation() = Math.Round(m_attenStep)
						' Asks the caller to wait 500 before the next call after an attenuation
						' change; other states leave the passed value as it is.
						SleepInterval = 500
						' With limits 0 and 60, indexes 60 to 40 skip the noise sweep and keep NaN
						' sigmas, while indexes 39 to 0 get both sweeps.
						If m_NoisePointCount < MAX_NOISE_STEP Then
							NextState = enumPDAState.eNoiseTakePNASweep
						Else
							If m_Port1Enabled Then
								m_oNorm.Results.Port1.PDA.PDAArray(m_modFreqIndex).PDAElements(m_NoisePointCount).SigmaGain = Double.NaN
								m_oNorm.Results.Port1.PDA.PDAArray(m_modFreqIndex).PDAElements(m_NoisePointCount).SigmaGD = Double.NaN
							End If
							If m_Port2Enabled Then
								m_oNorm.Results.Port2.PDA.PDAArray(m_modFreqIndex).PDAElements(m_NoisePointCount).SigmaGain = Double.NaN
								m_oNorm.Results.Port2.PDA.PDAArray(m_modFreqIndex).PDAElements(m_NoisePointCount).SigmaGD = Double.NaN
							End If

							NextState = enumPDAState.ePDATakePNASweep
						End If
						m_oTLS.ThreadProtection(Me.GetType().Name, instAg816x.eThreadProtection.eRelease)
					Else
						' Lock busy: the same state is tried again on the next call.
						NextState = enumPDAState.eSetAttenAndModFreq
					End If

				Case enumPDAState.eNoiseTakePNASweep

					If m_oTLS.ThreadProtection(Me.GetType().Name, instAg816x.eThreadProtection.eAcquire) Then
						If Not bSweepStarted Then
							bSweepStarted = True
							' Starts one sweep on the noise channel; later calls poll
							' SweepComplete until it is done.
							m_oPNA.DoGroupSweep(m_PNA_NoiseChannel, 1, False)
						Else
							If m_oPNA.SweepComplete(New Engine.instAg880x.enumPNAChannel() {m_PNA_NoiseChannel}) Then
								bSweepStarted = False
								m_oTLS.ThreadProtection(Me.GetType().Name, instAg816x.eThreadProtection.eRelease)
								If m_Port1Enabled Then
									ODAPdaDataElement = m_oNorm.Results.Port1.PDA.PDAArray(m_modFreqIndex).PDAElements(m_NoisePointCount)
									m_oPNA.AutoScale(m_PNA_NoiseMeasRef1)
									m_oPNA.GetOpticalPowerAndPhase(m_PNA_NoiseMeasRef1, Current, Phase, False, False, 0, False)
									m_SmoothFIR.Smooth(Current, m_adKernel, SmoothedCurrent)
									m_SmoothFIR.Smooth(Phase, m_adKernel, SmoothedPhase)
									' Sigma is the standard deviation of the smoothed trace after
									' a straight-line fit against the time axis is subtracted, so
									' a steady drift across the sweep does not count as noise.
									ODAPdaDataElement.SigmaGain = glbUtilities.StdDev(glbUtilities.SubtractLinearCurveFit(m_NoiseXAxis, SmoothedCurrent), 0)
									ODAPdaDataElement.SigmaGD = glbUtilities.StdDev(glbUtilities.SubtractLinearCurveFit(m_NoiseXAxis, SmoothedPhase), 0)
									ODAPdaDataElement = Nothing
								End If

								If m_Port2Enabled Then
									ODAPdaDataElement = m_oNorm.Results.Port2.PDA.PDAArray(m_modFreqIndex).PDAElements(m_NoisePointCount)
									m_oPNA.AutoScale(m_PNA_NoiseMeasRef2)
									m_oPNA.GetOpticalPowerAndPhase(m_PNA_NoiseMeasRef2, Current2, Phase2, False, False, 0, False)
									m_SmoothFIR.Smooth(Current2, m_adKernel, SmoothedCurrent2)
									m_SmoothFIR.Smooth(Phase2, m_adKernel, SmoothedPhase2)
									ODAPdaDataElement.SigmaGain = glbUtilities.StdDev(glbUtilities.SubtractLinearCurveFit(m_NoiseXAxis, SmoothedCurrent2), 0)
									ODAPdaDataElement.SigmaGD = glbUtilities.StdDev(glbUtilities.SubtractLinearCurveFit(m_NoiseXAxis, SmoothedPhase2), 0)
									ODAPdaDataElement = Nothing
								End If

								NextState = enumPDAState.ePDATakePNASweep
							End If
						End If
					End If
				' Same start-then-poll pattern as the noise state, on the PDA channel with 51
				' points and an IF bandwidth of 10.
				Case enumPDAState.ePDATakePNASweep
					If m_oTLS.ThreadProtection(Me.GetType().Name, instAg816x.eThreadProtection.eAcquire) Then
						If Not bSweepStarted Then
							bSweepStarted = True
							m_oPNA.DoGroupSweep(m_PNA_PDAChannel, 1, False)
						Else
							If m_oPNA.SweepComplete(New Engine.instAg880x.enumPNAChannel() {m_PNA_PDAChannel}) Then
								bSweepStarted = False
								'get data from the PNA
								If m_Port1Enabled Then
									ODAPdaTable = m_oNorm.Results.Port1.PDA
									m_oPNA.AutoScale(m_PNA_PDAMeasRef1)
									m_oPNA.GetOpticalPowerAndPhase(m_PNA_PDAMeasRef1, Current, Phase, False, False, 0, False)
									m_SmoothFIR.Smooth(Current, m_adKernel, SmoothedCurrent)
									m_SmoothFIR.Smooth(Phase, m_adKernel, SmoothedPhase)
									' Gain and Phase are the means of the smoothed traces, stored
									' in the element for the current attenuation.
									ODAPdaTable.PDAArray(m_modFreqIndex).PDAElements(m_NoisePointCount).Gain = glbUtilities.Mean(SmoothedCurrent)
									ODAPdaTable.PDAArray(m_modFreqIndex).PDAElements(m_NoisePointCount).Phase = glbUtilities.Mean(SmoothedPhase)
									ODAPdaTable = Nothing
								End If

								If m_Port2Enabled Then
									ODAPdaTable2 = m_oNorm.Results.Port2.PDA
									m_oPNA.AutoScale(m_PNA_PDAMeasRef2)
									m_oPNA.GetOpticalPowerAndPhase(m_PNA_PDAMeasRef2, Current2, Phase2, False, False, 0, False)
									m_SmoothFIR.Smooth(Current2, m_adKernel, SmoothedCurrent2)
									m_SmoothFIR.Smooth(Phase2, m_adKernel, SmoothedPhase2)
									ODAPdaTable2.PDAArray(m_modFreqIndex).PDAElements(m_NoisePointCount).Gain = glbUtilities.Mean(SmoothedCurrent2)
									ODAPdaTable2.PDAArray(m_modFreqIndex).PDAElements(m_NoisePointCount).Phase = glbUtilities.Mean(SmoothedPhase2)
									ODAPdaTable2 = Nothing
								End If

								''' Now Determining which frequency we're working on.  We can't go to
								''' the next frequency, until we're done with all of the attenuations,
								''' So we'll step through all of the attenuations, that are on a specific
								''' frequency first.  Then once that is done, we'll move to the next 
								''' frequency.

								m_NoisePointCount = m_NoisePointCount - 1
								' Past index 0, the attenuation loop for this frequency is
								' finished. After the last frequency, the laser is returned to the
								' lower attenuation limit, automatic attenuation and power -5, and
								' Run returns True.
								If m_NoisePointCount < 0 Then
									m_NoisePointCount = m_stopAtten - m_startAtten
									m_modFreqIndex = m_modFreqIndex + 1
									If m_modFreqIndex > m_PDAMeasCount Then
										m_oTLS.Attenuation() = m_startAtten
										m_oTLS.AttenuationAuto = True
										m_oTLS.Power = -5
										Run = True
									Else
										NextState = enumPDAState.eSetAttenAndModFreq
									End If
								Else
									m_attenStep = m_attenStep - 1
									NextState = enumPDAState.eSetAttenAndModFreq
								End If
								' Released in every completion branch, including the final one.
								m_oTLS.ThreadProtection(Me.GetType().Name, instAg816x.eThreadProtection.eRelease)
							End If
						End If
					End If
			End Select

		Catch exVISA As ODA_VISAException
			' VISA errors keep their number and message; every other exception becomes
			' ODA_Exception number 1465 carrying the full exception text.
			Throw New ODA_VISAException(exVISA.Number, exVISA.Message)
		Catch ex As Exception
			Throw New ODA_Exception(UN_ERROR, ex.ToString)
		Finally
			' The trace arrays are dropped on every exit, whether normal or thrown.
			Current = Nothing
			Phase = Nothing
			SmoothedCurrent = Nothing
			SmoothedPhase = Nothing
			Current2 = Nothing
			Phase2 = Nothing
			SmoothedCurrent2 = Nothing
			SmoothedPhase2 = Nothing
		End Try
	End Function

	''' <summary>
	''' Only after an abort outside demo mode are the PDA results disabled and their arrays dropped.
	''' Each port has its own Try, so a failure on port 1 still lets port 2 be cleared. The laser
	''' lock is released in Finally even if cleanup fails, and all instrument and data references
	''' are then dropped.
	''' </summary>
	Public Overrides Sub Dispose()
		Try
			If Not m_DemoMode Then
				If Abort Then
					Try
						If (m_Port1Enabled) Then
							m_oNorm.Results.Port1.PDA.Enabled = False
							If (Not IsNothing(m_oNorm.Results.Port1.PDA.PDAArray)) Then
								m_oNorm.Results.Port1.PDA.PDAArray = Nothing
							End If
						End If
					Catch
					End Try
					Try
						If (m_Port2Enabled) Then
							m_oNorm.Results.Port2.PDA.Enabled = False
							If (Not IsNothing(m_oNorm.Results.Port2.PDA.PDAArray)) Then
								m_oNorm.Results.Port2.PDA.PDAArray = Nothing
							End If
						End If
					Catch
					End Try
				End If
			End If
		Catch VisaExceptionState As ODA_VISAException
		Finally
			' m_oTLS is Nothing when the test was built with SimulateData.
			If (Not IsNothing(m_oTLS)) Then
				m_oTLS.ThreadProtection(Me.GetType().Name, instAg816x.eThreadProtection.eRelease)
			End If
			m_oNorm = Nothing
			m_oMeas = Nothing
			m_oTLS = Nothing
			m_oPNA = Nothing
			GC.SuppressFinalize(Me)
		End Try
	End Sub

	''' <summary>
	''' Called in eInitTLS after SetOutputPath. With m_Normalize True it overwrites m_TLS_PowerLevel
	''' with the laser's maximum over the ±0.1 window; otherwise it returns the level chosen in
	''' Setup.
	''' </summary>
	Private Function FindTLSMaxPower() As Double
		If m_Normalize Then
			m_TLS_PowerLevel = m_oTLS.GetMaxPowerForRange(m_TLS_StartWavelength, m_TLS_StopWavelength, 40)
		End If
		FindTLSMaxPower = m_TLS_PowerLevel
	End Function

	''' <summary>
	''' Rebuilds the PNA configuration: windows are cleared and triggering is manual while
	''' configuring. Each enabled port then gets a noise measurement in window 1 and a PDA
	''' measurement in window 2. Each channel is swept once right after its setup, before
	''' eFindPhaseOffset reads the mean phases.
	''' </summary>
	Private Sub PNA_SendSettings()
		Dim md As Double
		Dim i As Integer

		m_oPNA.ClearAllWindows() '...Clear all of the windows, so that there are no extra windows. 

		m_oPNA.TriggerSignal() = AgilentPNA835x.NATriggerSignal.naTriggerManual
		If m_Port1Enabled Then
			m_PNA_NoiseMeasRef1 = m_oPNA.SetAR(m_PNA_NoiseChannel, Engine.instAg880x.enumPNAReference.eR, Engine.instAg880x.enumPNASrcPort.ePORT1, instAg880x.enumPNAWindow.eWindow1)
			m_PNA_PDAMeasRef1 = m_oPNA.SetAR(m_PNA_PDAChannel, Engine.instAg880x.enumPNAReference.eR, Engine.instAg880x.enumPNASrcPort.ePORT1, instAg880x.enumPNAWindow.eWindow2)
		End If

		If m_Port2Enabled Then
			m_PNA_NoiseMeasRef2 = m_oPNA.SetBR(m_PNA_NoiseChannel, Engine.instAg880x.enumPNAReference.eR, Engine.instAg880x.enumPNASrcPort.ePORT1, instAg880x.enumPNAWindow.eWindow1)
			m_PNA_PDAMeasRef2 = m_oPNA.SetBR(m_PNA_PDAChannel, Engine.instAg880x.enumPNAReference.eR, Engine.instAg880x.enumPNASrcPort.ePORT1, instAg880x.enumPNAWindow.eWindow2)
		End If

		' The modulation bias from the normalization data goes to DAC channel 1.
		m_oPNA.SetDAC(Engine.instAg880x.enumDACChannel.eDAC1, m_PNA_ModBias)
	
		'***** PNA Setup Subsystem *********************************************************************************************

		m_oPNA.SetNumPoints(m_PNA_NoiseChannel, 201)
		' Noise channel: 201 points at an IF bandwidth of 70, with the modulation frequency as the
		' CW frequency, PNA smoothing off and trace statistics on.
		m_oPNA.SetPower(m_PNA_NoiseChannel, Engine.instAg880x.enumPNASrcPort.ePORT1, m_PNA_PowerLevel)
		m_oPNA.SetIfbw(m_PNA_NoiseChannel, 70)
		m_oPNA.SetAvgFactor(m_PNA_NoiseChannel, m_PNA_AverageFactor)
		m_oPNA.SetCWFrequency(m_PNA_NoiseChannel, m_PNA_ModFreq)
		m_oPNA.SetSweepAuto(m_PNA_NoiseChannel)

		If m_Port1Enabled Then
			m_oPNA.SetSmoothing(m_PNA_NoiseMeasRef1, False, 0.035)
			m_oPNA.SetStats(m_PNA_NoiseMeasRef1, True)
		End If
		If m_Port2Enabled Then
			m_oPNA.SetSmoothing(m_PNA_NoiseMeasRef2, False, 0.035)
			m_oPNA.SetStats(m_PNA_NoiseMeasRef2, True)
		End If

		m_oPNA.DoSingleSweep(m_PNA_NoiseChannel, True)
		'note:	The Xaxis data should be generated based on the time times the actual number of points
		'		in which we have to do the calculation.
		ReDim m_NoiseXAxis(192)
		' 200 intervals across 201 points. For example, a noise sweep time of 2 gives a spacing of
		' 0.01 and an axis from 0 to 1.92.
		md = m_oPNA.GetSweepTime(m_PNA_NoiseChannel, 0) / 200

		For i = 0 To m_NoiseXAxis.GetUpperBound(0)
			m_NoiseXAxis(i) = md * i
		Next

		'note: Using the IFBW of 10.
		m_oPNA.SetNumPoints(m_PNA_PDAChannel, m_PNA_NumPoints)
		m_oPNA.SetPower(m_PNA_PDAChannel, Engine.instAg880x.enumPNASrcPort.ePORT1, m_PNA_PowerLevel)
		m_oPNA.SetIfbw(m_PNA_PDAChannel, m_PNA_IFBandwidth)
		m_oPNA.SetAvgFactor(m_PNA_PDAChannel, m_PNA_AverageFactor)
		m_oPNA.SetCWFrequency(m_PNA_PDAChannel, m_PNA_ModFreq)
		m_oPNA.SetSweepAuto(m_PNA_PDAChannel)

		If m_Port1Enabled Then
			m_oPNA.SetSmoothing(m_PNA_PDAMeasRef1, False, 0.035)
			m_oPNA.SetStats(m_PNA_PDAMeasRef1, True)
		End If
		If m_Port2Enabled Then
			m_oPNA.SetSmoothing(m_PNA_PDAMeasRef2, False, 0.035)
			m_oPNA.SetStats(m_PNA_PDAMeasRef2, True)
		End If
		m_oPNA.DoSingleSweep(m_PNA_PDAChannel, True)
		'***********************************************************************************************************************
		'	Resetting the OPC Register
		m_oPNA.Channel_Events(True)
		' Switches from the manual trigger used during setup back to global internal triggering
		' for the group sweeps started in Run.
		m_oPNA.TriggerType() = AgilentPNA835x.NATriggerType.naTriggerTypeGlobal
		m_oPNA.TriggerSignal() = AgilentPNA835x.NATriggerSignal.naTriggerInternal
	End Sub

	''' <summary>
	''' The measurement and normalization objects are always stored, the instruments only when
	''' SimulateData is False; the ByRef arguments are only read.
	''' </summary>
	Public Sub New(ByRef oMeas As InstrumentObjects.ODAMeasure, ByRef oNorm As InstrumentObjects.ODANormal, ByRef oPNA As instAg880x, ByRef oTLS As instAg816x, Optional ByVal SimulateData As Boolean = False)
		MyBase.New()

		m_oMeas = oMeas
		m_oNorm = oNorm

		If Not SimulateData Then
			m_oPNA = oPNA
			m_oTLS = oTLS
		End If
	End Sub
End Class
