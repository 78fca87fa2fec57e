' Wraps a network analyzer automation object so the rest of the program can drive it through
' channel and measurement numbers, and can run without hardware: nearly every member first checks
' m_bIOEnabled and, when it is off, does nothing or returns a fixed value. Init must run before
' anything that touches m_oIODriver, because only SetupDriver creates that object; Init then
' presets, clears windows and turns channel events off. Each channel's sweep-completion state
' lives in m_OPC_Channel, which the sweep methods mark pending and which OnChannelEvent, or the
' timeout in SweepComplete, marks complete again. Gain-stage switch points are cached in fields,
' persisted in a local-machine registry key, and used by GainStage_FindGainStageForValue to
' classify power values. Optical readings halve the log-magnitude value and can unwrap phase, and
' Dispose turns events off and drops the driver references.
Imports AgilentPNA835x
Imports Microsoft.Win32

Friend Class instAg880x
	Implements System.IDisposable

	'local variable(s) to hold property value(s)
	Private m_bIOEnabled As Boolean
	''' <summary>
	''' Declared WithEvents so OnHardwareEvent and OnChannelEvent are wired to whatever object is
	''' stored here, including one assigned through the IODriver property. It stays Nothing until
	''' SetupDriver runs, so methods that use it without a guard need Init to have succeeded first.
	''' </summary>
	Private WithEvents m_oIODriver As AgilentPNA835x.Application
	Private m_lTimeout As Integer
	Private m_sAddress As String
	Private m_sDeviceType As String
	Private m_sDeviceName As String
	Private m_bHasBeenSetup As Boolean
	''' <summary>
	''' Points at the measurement that GetOpticalPowerAndPhase last read, seen through its
	''' array-transfer interface; Dispose clears it.
	''' </summary>
	Private m_oIArrayTransfer As AgilentPNA835x.IArrayTransfer
	''' <summary>
	''' Read only in SetupDriver, where True selects controller GPIB mode and False selects
	''' talker/listener, so a change takes effect only when the driver is next created.
	''' </summary>
	Private m_RunningDCOM As Boolean
	Private m_Visible As Boolean
	''' <summary>
	''' Sweep record for one channel: bOPC True means no sweep is pending, while the start time and
	''' sweep time let SweepComplete stop waiting after the sweep time plus two seconds.
	''' </summary>
	Private Structure structOPC
		Dim bOPC As Boolean
		Dim dtStartTime As Date
		Dim dSweepTime As Double
	End Structure
	Private m_OPCCounter As Long
	''' <summary>
	''' Holds elements 0 to 20 and is indexed directly by channel number, both from the enum values
	''' and from event channel numbers, so those numbers must stay within that range.
	''' </summary>
	Private m_OPC_Channel(20) As structOPC
	Private m_IDN As String
	''' <summary>
	''' Set True by GetInstModel when the identity string contains "835"; the shown code does not
	''' set it back to False.
	''' </summary>
	Private m_NoR As Boolean
	''' <summary>
	''' Records whether trigger-active and trigger-aborted messages are enabled, so that a repeated
	''' Channel_Events(True) does not send them again.
	''' </summary>
	Private m_ChannelEvents As Boolean

	''' <summary>
	''' Switch-point caches where 0 (Nothing for a Double) means "not loaded yet", so a stored value
	''' of exactly 0 is read from the registry again on every get.
	''' </summary>
	Dim m_GainStageSwitchPointLow_A As Double
	Dim m_GainStageSwitchPointHigh_A As Double
	Dim m_GainStageSwitchPointLow_B As Double
	Dim m_GainStageSwitchPointHigh_B As Double
	''' <summary>
	''' Single-precision receive buffers that are reused between GetOpticalPowerAndPhase calls and
	''' are reallocated only when the point count changes.
	''' </summary>
	Dim m_axTempGain() As Single
	Dim m_axTempPhase() As Single

	''' <summary>
	''' Local-machine registry path for the switch points: the getters open it read-only and the
	''' setters open or create it.
	''' </summary>
	Private keyString As String = "Software\Agilent Technologies\Agilent 86038A - Optical Dispersion Analyzer"
	''' <summary>
	''' A single shared field that every switch-point getter and setter reassigns.
	''' </summary>
	Private regKey As RegistryKey

	Public Enum enumPNAChannel
		eChannel1 = 1
		eChannel2 = 2
		eChannel3 = 3
		eChannel4 = 4
	End Enum
	Public Enum enumPNASrcPort
		ePORT1 = 1
		ePORT2 = 2
	End Enum
	Public Enum enumPNASource
		eA = 0
		eB = 1
	End Enum
	Public Enum enumPNAReference
		eR = 0
		eR1 = 1
		eR2 = 2
	End Enum
	Public Enum enumPNAWindow
		eWindow1 = 1
		eWindow2 = 2
		eWindow3 = 3
		eWindow4 = 4
	End Enum
	Public Enum enumChannelConfiguration
		eAGD = 0
		eGainOnly = 1
		ePhaseOnly = 2
		eGainPhase = 3
	End Enum
	Public Enum enumDACChannel
		eDAC1 = &H1
		eDAC2 = &H2
	End Enum
	Public Enum enumGainStageChannels
		eA = 0
		eR1 = 1
		eR2 = 2
		eB = 3
	End Enum
	Public Enum enumPwrUnit
		edBe = 1
		edBo = 2
	End Enum
	Public Enum enumTriggerSignal
		eTrig_Signal_Source_Auto = NATriggerSignal.naTriggerInternal
		eTrig_Signal_Source_Hold = NATriggerSignal.NA_TRIGGER_HOLD
	End Enum
	Public Enum enumTriggerType
		eTrigger_Disabled = NATriggerType.naTriggerTypeGlobal
	End Enum

	''' <summary>
	''' Error number carried by most ODA_PNAException throws here; SetupDriver uses 1100 instead.
	''' </summary>
	Private Const UN_ERROR As Integer = 1468
	''' <summary>
	''' Raised by OnHardwareEvent with the event ID and the driver's message text for that ID.
	''' </summary>
	Public Event PNA_Error(ByVal eventID As Integer, ByVal sMsg As String)

#Region " IODriver members "
	Public Property DeviceName() As String
		Get
			Return m_sDeviceName
		End Get
		Set(ByVal Value As String)
			m_sDeviceName = Value
		End Set
	End Property
	Public Property DeviceType() As String
		Get
			Return m_sDeviceType
		End Get
		Set(ByVal Value As String)
			m_sDeviceType = Value
		End Set
	End Property
	Public Property address() As String
		Get
			Return m_sAddress
		End Get
		Set(ByVal Value As String)
			m_sAddress = Value
		End Set
	End Property
	Public Property HasBeenSetup() As Boolean
		Get
			Return m_bHasBeenSetup
		End Get
		Set(ByVal Value As Boolean)
			m_bHasBeenSetup = Value
		End Set
	End Property
	Public Property IOEnabled() As Boolean
		Get
			Return m_bIOEnabled
		End Get
		Set(ByVal Value As Boolean)
			m_bIOEnabled = Value
		End Set
	End Property
	''' <summary>
	''' The setter puts any object into the WithEvents field and so rewires the handlers; because it
	''' leaves m_bHasBeenSetup unchanged, a later Init still replaces the object with a new one.
	''' </summary>
	Public Property IODriver() As Object
		Get
			Return m_oIODriver
		End Get
		Set(ByVal Value As Object)
			m_oIODriver = Value
		End Set
	End Property
	''' <summary>
	''' Integer view of a Long field; DoPreset and ClearAllWindows reset it to 0.
	''' </summary>
	Public Property OPCCounter() As Integer
		Get
			OPCCounter = m_OPCCounter
		End Get
		Set(ByVal Value As Integer)
			m_OPCCounter = Value
		End Set
	End Property
	''' <summary>
	''' Reads and writes the driver directly without checking m_bIOEnabled, so it works only after
	''' the driver has been created.
	''' </summary>
	Public Property TriggerType() As AgilentPNA835x.NATriggerType
		Get
			TriggerType = m_oIODriver.TriggerType
		End Get
		Set(ByVal Value As AgilentPNA835x.NATriggerType)
			m_oIODriver.TriggerType = Value
		End Set
	End Property
	Public Property TriggerSignal() As AgilentPNA835x.NATriggerSignal
		Get
			TriggerSignal = m_oIODriver.TriggerSignal
		End Get
		Set(ByVal Value As AgilentPNA835x.NATriggerSignal)
			m_oIODriver.TriggerSignal = Value
		End Set
	End Property
	Public Property timeout() As Integer
		Get
			Return m_lTimeout
		End Get
		Set(ByVal Value As Integer)
			m_lTimeout = Value
		End Set
	End Property

	Public Property RunningDCOM() As Boolean
		Get
			Return m_RunningDCOM
		End Get
		Set(ByVal Value As Boolean)
			m_RunningDCOM = Value
		End Set
	End Property

#End Region

#Region " PNA Properties "

#Region " Instrument Properties "
	''' <summary>
	''' The value is always stored, but it reaches the driver only when IO is enabled and setup is
	''' done; SetupDriver applies the stored value when it creates the driver, so setting this
	''' before Init still takes effect.
	''' </summary>
	Public Property Visible() As Boolean
		Get
			Return m_Visible
		End Get
		Set(ByVal Value As Boolean)
			m_Visible = Value
			If m_bIOEnabled Then
				If m_bHasBeenSetup Then m_oIODriver.Visible = m_Visible
			End If
		End Set
	End Property

	''' <summary>
	''' When IO is disabled the getter reports True and the setter forces Value to True.
	''' </summary>
	Public Property GainStageAutoMode() As Boolean
		Get
			Dim sResult As String

			If m_bIOEnabled Then
				If sResult = "ON" Or Val(sResult) = 1 Then GainStageAutoMode = True _
				Else GainStageAutoMode = False
			Else
				GainStageAutoMode = True
			End If
		End Get
		Set(ByVal Value As Boolean)
			Dim sMode As String = "OFF"
			If m_bIOEnabled Then
				If Value Then sMode = "ON"
			Else
				Value = True
			End If
		End Set
	End Property

	''' <summary>
	''' Text form of the gain-stage bit mask that GainStageAdvanced and GainStageAdvanced_Set2Port
	''' read with CInt and write back with ToString.
	''' </summary>
	Public Property GainStage() As String
		Get
			Dim sResults As String = vbNullString

			Return sResults
		End Get
		Set(ByVal Value As String)

		End Set
	End Property

	''' <summary>
	''' Lazy load: while the cache is 0, the getter reads the named value and converts it with Val,
	''' and a result of 0 or any exception falls back to -17. For example, a stored "-20" is cached
	''' as -20, and after that only the key is reopened. eSource picks either the A or the B value.
	''' </summary>
	Public Property GainStageSwitchPointLow(Optional ByVal eSource As enumPNASource = enumPNASource.eA) As Double
		Get
			' The key is opened read-only, so reading needs no rights to create it. A missing key
			' is Nothing, and the read below then falls back to the default.
			regKey = Registry.LocalMachine.OpenSubKey(keyString)
			Select Case eSource
				Case enumPNASource.eA
					If m_GainStageSwitchPointLow_A = Nothing Then
						Try
							m_GainStageSwitchPointLow_A = Val(regKey?.GetValue("SwitchPointLow_A"))
							If m_GainStageSwitchPointLow_A = Nothing Then m_GainStageSwitchPointLow_A = -17
						Catch Ex As Exception
							Console.WriteLine(Ex.ToString)
							m_GainStageSwitchPointLow_A = -17
						End Try
					End If
					GainStageSwitchPointLow = m_GainStageSwitchPointLow_A
				Case enumPNASource.eB
					If m_GainStageSwitchPointLow_B = Nothing Then
						Try
							m_GainStageSwitchPointLow_B = Val(regKey?.GetValue("SwitchPointLow_B"))
							If m_GainStageSwitchPointLow_B = Nothing Then m_GainStageSwitchPointLow_B = -17
						Catch Ex As Exception
							Console.WriteLine(Ex.ToString)
							m_GainStageSwitchPointLow_B = -17
						End Try
					End If
					GainStageSwitchPointLow = m_GainStageSwitchPointLow_B

			End Select
			' Uses the null-conditional form because OpenSubKey returns Nothing when the key is
			' absent.
			regKey?.Close()
		End Get
		Set(ByVal Value As Double)
			' CreateSubKey opens the key or creates it; if that fails, the cache keeps its old
			' value and the exception is only logged, and if it succeeds the cache updates before
			' the registry write.
			Try
				regKey = Registry.LocalMachine.CreateSubKey(keyString)
				Select Case eSource
					Case enumPNASource.eA
						m_GainStageSwitchPointLow_A = Value
						regKey.SetValue("SwitchPointLow_A", Value)
					Case enumPNASource.eB
						m_GainStageSwitchPointLow_B = Value
						regKey.SetValue("SwitchPointLow_B", Value)
				End Select
			Catch Ex As Exception
				Console.WriteLine(Ex.ToString)
			End Try
		End Set
	End Property
	''' <summary>
	''' Same lazy load as GainStageSwitchPointLow but with a default of -36;
	''' GainStage_FindGainStageForValue expects this threshold to lie below the low one, which the
	''' defaults of -36 and -17 satisfy.
	''' </summary>
	Public Property GainStageSwitchPointHigh(Optional ByVal eSource As enumPNASource = enumPNASource.eA) As Double
		Get
			regKey = Registry.LocalMachine.OpenSubKey(keyString)
			Select Case eSource
				Case enumPNASource.eA
					If m_GainStageSwitchPointHigh_A = Nothing Then
						Try
							m_GainStageSwitchPointHigh_A = Val(regKey?.GetValue("SwitchPointHigh_A"))
							If m_GainStageSwitchPointHigh_A = Nothing Then m_GainStageSwitchPointHigh_A = -36
						Catch Ex As Exception
							Console.WriteLine(Ex.ToString)
							m_GainStageSwitchPointHigh_A = -36
						End Try
					End If
					GainStageSwitchPointHigh = m_GainStageSwitchPointHigh_A
				Case enumPNASource.eB
					If m_GainStageSwitchPointHigh_B = Nothing Then
						Try
							m_GainStageSwitchPointHigh_B = Val(regKey?.GetValue("SwitchPointHigh_B"))
							If m_GainStageSwitchPointHigh_B = Nothing Then m_GainStageSwitchPointHigh_B = -36
						Catch Ex As Exception
							Console.WriteLine(Ex.ToString)
							m_GainStageSwitchPointHigh_B = -36
						End Try
					End If
					GainStageSwitchPointHigh = m_GainStageSwitchPointHigh_B
			End Select
			regKey?.Close()
		End Get
		Set(ByVal Value As Double)
			Try
				regKey = Registry.LocalMachine.CreateSubKey(keyString)
				Select Case eSource
					Case enumPNASource.eA
						m_GainStageSwitchPointHigh_A = Value
						regKey.SetValue("SwitchPointHigh_A", Value)
					Case enumPNASource.eB
						m_GainStageSwitchPointHigh_B = Value
						regKey.SetValue("SwitchPointHigh_B", Value)
				End Select
			Catch Ex As Exception
				Console.WriteLine(Ex.ToString)
			End Try
		End Set
	End Property

	''' <summary>
	''' The mask uses two bits per channel: A in bits 0-1, R1 in bits 2-3, R2 in bits 4-5. The
	''' getter isolates a channel's bits and divides them down, so mask 71 (&amp;H47) gives A = 71
	''' And 3 = 3 and R1 = (71 And 12)/4 = 1. With IO disabled it returns 0.
	''' </summary>
	Public Property GainStageAdvanced(ByVal egsChannel As enumGainStageChannels) As Integer
		Get
			Dim iOldMask As Integer

			If m_bIOEnabled Then
				iOldMask = CInt(GainStage)
				Select Case egsChannel
					Case enumGainStageChannels.eA
						GainStageAdvanced = iOldMask And &H3
					Case enumGainStageChannels.eR1
						GainStageAdvanced = (iOldMask And &HC) / &H4
					Case enumGainStageChannels.eR2
						GainStageAdvanced = (iOldMask And &H30) / &H10
					Case enumGainStageChannels.eB
						GainStageAdvanced = (iOldMask And &HC4) / &H40
				End Select
			End If

		End Get
		Set(ByVal Value As Integer)
			' Clamps the value to 0..3 and turns 2 into 1, so only 0, 1 or 3 is ever written. For
			' example, 5 becomes 3, -1 becomes 0 and 2 becomes 1.
			If Value > &H3 Then
				Value = &H3
			End If
			If Value < 0 Then
				Value = 0
			End If
			If Value = &H2 Then
				Value = &H1
			End If
			Dim iOldGS As Integer

			iOldGS = CInt(GainStage)

			' Clears the channel's two bits and then ORs in the shifted value, with B going into
			' bits 6-7. For example, an old mask of &HFF with eR1 and value 1 gives (&HFF And
			' &HF3) Or 4 = &HF7.
			Select Case egsChannel
				Case enumGainStageChannels.eA
					iOldGS = (iOldGS And &HFC) Or Value
				Case enumGainStageChannels.eR1
					iOldGS = (iOldGS And &HF3) Or (Value * &H4)
				Case enumGainStageChannels.eR2
					iOldGS = (iOldGS And &HCF) Or (Value * &H10)
				Case enumGainStageChannels.eB
					iOldGS = (iOldGS And &H3F) Or (Value * &H40)
			End Select

			GainStage = iOldGS.ToString

		End Set
	End Property
	''' <summary>
	''' Keeps the old bits where IdentityMask has 1s and ORs in Value, with no clamping. For
	''' example, old &amp;HF7 with mask &amp;HFC and value 1 gives &amp;HF4 Or 1 = &amp;HF5.
	''' </summary>
	Public WriteOnly Property GainStageAdvanced(ByVal IdentityMask As Integer) As Integer
		Set(ByVal Value As Integer)
			Dim iOld As Integer = CInt(GainStage)

			iOld = iOld And IdentityMask
			iOld = iOld Or Value

			GainStage = iOld.ToString

		End Set
	End Property
#End Region

#End Region

	''' <summary>
	''' Does not create the driver; that happens in Init. Passing EnablePNA False makes every
	''' guarded member a no-op, and setting the switch-point caches to Nothing (0) forces them to
	''' load from the registry on first read.
	''' </summary>
	Public Sub New(Optional ByVal EnablePNA As Boolean = True)
		m_oIODriver = Nothing
		m_sDeviceName = "Network Analyzer"
		m_sDeviceType = Me.GetType.Name
		m_sAddress = "COM"
		m_lTimeout = 5000
		m_bIOEnabled = EnablePNA
		m_bHasBeenSetup = False
		m_GainStageSwitchPointHigh_A = Nothing
		m_GainStageSwitchPointLow_A = Nothing
		m_GainStageSwitchPointHigh_B = Nothing
		m_GainStageSwitchPointLow_B = Nothing
	End Sub

	''' <summary>
	''' Not guarded by m_bIOEnabled: it disallows all events and then quits the application, so the
	''' driver must exist.
	''' </summary>
	Public Sub DoForcedShutdown()
		m_oIODriver.DisallowAllEvents()
		m_oIODriver.Quit()
	End Sub

	''' <summary>
	''' Aborts only when the channel number is no greater than the number of channels, and any
	''' exception is swallowed.
	''' </summary>
	Public Sub Abort(ByVal Channel As enumPNAChannel, Optional ByVal bWait As Boolean = True)
		Try
			If m_bIOEnabled Then
				If m_oIODriver.Channels.Count >= Channel Then
					m_oIODriver.Channel(Channel).Abort(bWait)
				End If
			End If
		Catch ex As Exception

		End Try
	End Sub

	''' <summary>
	''' Marks every channel slot as complete and clears the channel-event flag before presetting.
	''' SweepComplete therefore stops waiting on sweeps begun before the preset, and the next
	''' Channel_Events(True) sends its messages again.
	''' </summary>
	Public Sub DoPreset()
		Dim i As Integer
		Try
			For i = 0 To m_OPC_Channel.GetUpperBound(0)
				m_OPC_Channel(i).bOPC = True
			Next
			m_ChannelEvents = False
			m_OPCCounter = Nothing
			If m_bIOEnabled Then
				m_oIODriver.Preset()
			End If
		Catch Ex As Exception
			Throw New ODA_PNAException(UN_ERROR, Ex.ToString)
		End Try
	End Sub

	Public Sub ClearAllWindows()
		Try
			If m_bIOEnabled Then
				m_oIODriver.Reset()
				m_OPCCounter = 0
			End If
		Catch Ex As Exception
			Throw New ODA_PNAException(UN_ERROR, Ex.ToString)
		End Try
	End Sub

	''' <summary>
	''' Returns False as soon as a listed channel is pending and still within its sweep time plus
	''' two seconds; a channel past that limit is forced complete and logged. For example, with a
	''' 1.5 s sweep started 3 s ago, 3 &lt; 3.5 gives False, and at 4 s the channel is forced
	''' complete. An empty list, or IO disabled, gives True.
	''' </summary>
	Public Function SweepComplete(ByVal ParamArray Channel() As enumPNAChannel) As Boolean
		Dim i As Integer

		If m_bIOEnabled Then
			SweepComplete = False
			For i = 0 To Channel.GetUpperBound(0)
				If Not m_OPC_Channel(Channel(i)).bOPC Then
					Dim tspDuration As TimeSpan = Now.Subtract(m_OPC_Channel(Channel(i)).dtStartTime)
					If tspDuration.TotalSeconds < (m_OPC_Channel(Channel(i)).dSweepTime + 2) Then
						Exit Function
					Else
						m_OPC_Channel(Channel(i)).bOPC = True
						Console.WriteLine("Forced OPC Timeout!")
					End If
				End If
			Next
			SweepComplete = True
		Else
			SweepComplete = True
		End If
	End Function

	''' <summary>
	''' Runs once per setup cycle: it creates the application, applies Visible and the GPIB mode,
	''' then reads the identity string. The setup flag is set only after all of that succeeds, and
	''' errors are rethrown with number 1100 and the message only.
	''' </summary>
	Private Sub SetupDriver()

		Try
			If m_bIOEnabled Then
				If Not m_bHasBeenSetup Then
					m_oIODriver = New ApplicationClass
					m_oIODriver.Visible = m_Visible
					If m_RunningDCOM Then
						m_oIODriver.GPIBMode = NAGPIBMode.NA_CONTROLLER
					Else
						m_oIODriver.GPIBMode = NAGPIBMode.NA_TALKER_LISTENER
					End If
					GetInstModel()
					m_bHasBeenSetup = True
				End If
			End If
		Catch ex As Exception
			Throw (New ODA_PNAException(1100, ex.Message))
		End Try
	End Sub

	''' <summary>
	''' Calls Dispose and logs any exception instead of throwing it.
	''' </summary>
	Public Sub CleanUp()
		Try
			Me.Dispose()
		Catch Ex As Exception
			Console.WriteLine(Ex.ToString)
		End Try
	End Sub
	''' <summary>
	''' Caches the identity string and returns it; with IO disabled it returns Nothing, the default
	''' for a String.
	''' </summary>
	Public Function GetInstModel() As String
		Try
			If m_bIOEnabled Then
				m_IDN = m_oIODriver.IDString
				GetInstModel = m_IDN
				If InStr(m_IDN.ToUpper, "835") > 0 Then
					m_NoR = True
				End If
			End If
		Catch Ex As Exception
			Throw (New ODA_PNAException(UN_ERROR, Ex.ToString))
		End Try
	End Function
	''' <summary>
	''' Runs the steps in a fixed order: create the driver, preset, clear windows, then turn channel
	''' trigger messages off. Any failure turns IO off, so later calls become no-ops; a following
	''' Init also does nothing until IOEnabled is set True again. ODA_PNAException keeps its number,
	''' and other errors get UN_ERROR.
	''' </summary>
	Public Sub Init()
		Try
			If m_bIOEnabled Then
				SetupDriver()
				DoPreset()
				ClearAllWindows()
				Channel_Events(False)
			End If
		Catch ex As ODA_PNAException
			m_bIOEnabled = False
			Throw (New ODA_PNAException(ex.Number, ex.Message))
		Catch ex As Exception
			m_bIOEnabled = False
			Throw (New ODA_PNAException(UN_ERROR, ex.ToString))
		End Try
	End Sub

	Public Sub AllowAllEvents(ByVal Enable As Boolean)
		If m_bIOEnabled Then
			Try
				If Enable Then
					m_oIODriver.AllowAllEvents()
				Else
					m_oIODriver.DisallowAllEvents()
				End If
			Catch Ex As Exception
				Throw (New ODA_PNAException(UN_ERROR, Ex.ToString))
			End Try
		End If
	End Sub
	''' <summary>
	''' Enabling is skipped when the flag says the messages are already on, while disabling always
	''' sends. On error the flag is reset to False. OnChannelEvent marks a channel complete on
	''' trigger-active, so with these messages off a pending sweep is cleared by a sweep-done event
	''' or by SweepComplete's timeout.
	''' </summary>
	Public Sub Channel_Events(ByVal Enable As Boolean)
		If m_bIOEnabled Then
			Try
				If Enable Then
					If Not m_ChannelEvents Then
						m_oIODriver.AllowEventMessage(NAEventID.NA_EVENT_MEAS_TRIGGER_ACTIVE, True)
						m_oIODriver.AllowEventMessage(NAEventID.NA_EVENT_MEAS_TRIGGER_ABORTED, True)
						m_ChannelEvents = True
					End If
				Else
					m_oIODriver.AllowEventMessage(NAEventID.NA_EVENT_MEAS_TRIGGER_ACTIVE, False)
					m_oIODriver.AllowEventMessage(NAEventID.NA_EVENT_MEAS_TRIGGER_ABORTED, False)
					m_ChannelEvents = False
				End If
			Catch Ex As Exception
				m_ChannelEvents = False
				Throw (New ODA_PNAException(UN_ERROR, Ex.ToString))
			End Try
		End If
	End Sub
	''' <summary>
	''' Turns the hardware event category on or off; those events reach callers through
	''' OnHardwareEvent as PNA_Error.
	''' </summary>
	Public Sub Hardware_Events(ByVal Enable As Boolean)
		If m_bIOEnabled Then
			Try
				m_oIODriver.AllowEventCategory(NAEventCategory.NA_EVENT_HARDWARE, Enable)
			Catch Ex As Exception
				Throw (New ODA_PNAException(UN_ERROR, Ex.ToString))
			End Try
		End If
	End Sub
	''' <summary>
	''' Sends *TST? and passes when the reply contains "+0". With IO disabled it returns False,
	''' whereas GetSelfTestResult returns True in that case.
	''' </summary>
	Public Function selftest(Optional ByRef sSelftestErrMsg As Object = Nothing) As Boolean
		Try
			If m_bIOEnabled Then
				selftest = False
				If InStr(m_oIODriver.ScpiStringParser.Parse("*TST?"), "+0") <> 0 Then selftest = True
			End If
		Catch Ex As Exception
			Throw (New ODA_PNAException(UN_ERROR, Ex.ToString))
		End Try
	End Function
	Public Function GetSelfTestResult(Optional ByRef sSelftestErrMsg As Object = Nothing) As Boolean
		Try
			If m_bIOEnabled Then
				GetSelfTestResult = False
				If InStr(m_oIODriver.ScpiStringParser.Parse("*TST?"), "+0") <> 0 Then GetSelfTestResult = True
			Else
				GetSelfTestResult = True
			End If
		Catch Ex As Exception
			Throw (New ODA_PNAException(UN_ERROR, Ex.ToString))
		End Try
	End Function

	''' <summary>
	''' Trims trailing CR and LF characters from the reply; with IO disabled it returns "".
	''' </summary>
	Public Function SCPIStringParser(ByVal SCPI_Command As String) As String
		Try
			If m_bIOEnabled Then
				Return m_oIODriver.ScpiStringParser.Parse(SCPI_Command).TrimEnd(vbCr, vbCr, vbLf)
			Else
				Return ""
			End If
		Catch Ex As Exception
			Throw (New ODA_PNAException(UN_ERROR, Ex.ToString))
		End Try
	End Function

	Public Sub SetMode(ByVal Measurement As Integer, Optional ByVal eMode As NADataFormat = NADataFormat.naDataFormat_Phase)
		Try
			If m_bIOEnabled Then
				m_oIODriver.Measurements.Item(Measurement).Format = eMode
			End If
		Catch Ex As Exception
			Throw (New ODA_PNAException(UN_ERROR, Ex.ToString))
		End Try
	End Sub

	''' <summary>
	''' Switches the channel to CW sweep before writing the CW frequency.
	''' </summary>
	Public Sub SetCWFrequency(ByVal Channel As enumPNAChannel, ByVal dFrequency As Double)
		Try
			If m_bIOEnabled Then
				m_oIODriver.Channels.Item(Channel).SweepType = NASweepTypes.NA_SWEEP_CW
				m_oIODriver.Channels.Item(Channel).CWFrequency = dFrequency
			End If
		Catch Ex As Exception
			Throw (New ODA_PNAException(UN_ERROR, Ex.ToString))
		End Try
	End Sub

	Public Sub SetLinFreqMode(ByVal Channel As enumPNAChannel)
		Try
			If m_bIOEnabled Then
				m_oIODriver.Channels.Item(Channel).SweepType = NASweepTypes.NA_SWEEP_LINEAR_FREQ
			End If
		Catch Ex As Exception
			Throw (New ODA_PNAException(UN_ERROR, Ex.ToString))
		End Try

	End Sub
	''' <summary>
	''' Sets the same CW sweep type as SetCWFrequency but leaves the frequency alone.
	''' </summary>
	Public Sub SetCWTimeMode(ByVal Channel As enumPNAChannel)
		Try
			If m_bIOEnabled Then
				m_oIODriver.Channels.Item(Channel).SweepType = NASweepTypes.NA_SWEEP_CW
			End If
		Catch Ex As Exception
			Throw (New ODA_PNAException(UN_ERROR, Ex.ToString))
		End Try

	End Sub
	''' <summary>
	''' Values above 13 are clamped to 13 and lower values pass unchanged, so 15 becomes 13 and -5
	''' stays -5. Errors carry only the exception message.
	''' </summary>
	Public Sub SetPower(ByVal Channel As enumPNAChannel, ByVal SrcPort As enumPNASrcPort, ByVal fPower As Single)
		Try
			If m_bIOEnabled Then
				Dim dNewPower As Single

				If fPower > 13.0F Then
					dNewPower = 13.0F
				Else
					dNewPower = fPower
				End If
				m_oIODriver.Channel(Channel).TestPortPower(SrcPort) = dNewPower
			End If
		Catch ex As Exception
			Throw (New ODA_PNAException(UN_ERROR, ex.Message))
		End Try
	End Sub
	''' <summary>
	''' The point count is a Short, so callers are limited to 32767.
	''' </summary>
	Public Sub SetNumPoints(ByVal Channel As enumPNAChannel, ByVal iPoints As Short)
		Try
			If m_bIOEnabled Then
				m_oIODriver.Channels.Item(Channel).NumberOfPoints = iPoints
			End If
		Catch Ex As Exception
			Throw (New ODA_PNAException(UN_ERROR, Ex.ToString))
		End Try
	End Sub
	Public Sub SetIfbw(ByVal Channel As enumPNAChannel, ByVal fBandwidth As Single)
		Try
			If m_bIOEnabled Then
				m_oIODriver.Channels.Item(Channel).IFBandwidth = fBandwidth
			End If
		Catch Ex As Exception
			Throw (New ODA_PNAException(UN_ERROR, Ex.ToString))
		End Try
	End Sub
	Public Sub SetRefLevel(ByVal Measurement As Integer, ByVal iLevel As Single)
		Try
			If m_bIOEnabled Then
				m_oIODriver.Measurements.Item(Measurement).Trace.ReferenceValue = iLevel
			End If
		Catch Ex As Exception
			Throw (New ODA_PNAException(UN_ERROR, Ex.ToString))
		End Try
	End Sub
	''' <summary>
	''' Adds 360 to a running offset whenever consecutive raw points drop by more than 180, and
	''' subtracts 360 when they rise by more than 180. Comparisons use the raw previous value. The
	''' loop runs from 0 to iSize inclusive, so iSize is the last index. For example, 170, -175,
	''' -160 becomes 170, 185, 200.
	''' </summary>
	Public Sub RemovePhaseWrapping(ByRef dPhaseArray() As Double, ByVal iSize As Integer)
		Dim i As Integer
		Dim dPrev As Double = dPhaseArray(0)
		Dim dDelta As Long = 0

		For i = 0 To iSize
			If (dPhaseArray(i) - dPrev) < -180.0# Then
				dDelta = dDelta + 360
			End If
			If (dPhaseArray(i) - dPrev) > 180.0# Then
				dDelta = dDelta - 360
			End If
			dPrev = dPhaseArray(i)
			dPhaseArray(i) = dPhaseArray(i) + dDelta
		Next
	End Sub
	''' <summary>
	''' Keeps its previous point and offset in Static variables across calls, and index 0 resets
	''' them, so it must be fed one array's points in order starting at 0.
	''' </summary>
	Private Function RemovePhaseWrapping(ByVal dNewPhasePoint As Double, ByVal iIndex As Integer) As Double
		Static dPrev As Double
		Static dDelta As Long

		If iIndex = 0 Then
			dPrev = dNewPhasePoint
			dDelta = Nothing
		End If
		If (dNewPhasePoint - dPrev) < -180.0# Then
			dDelta = dDelta + 360
		End If
		If (dNewPhasePoint - dPrev) > 180.0# Then
			dDelta = dDelta - 360
		End If
		RemovePhaseWrapping = dNewPhasePoint + dDelta
		dPrev = dNewPhasePoint
	End Function
	Public Sub SetPhaseOffset(ByVal Measurement As Integer, ByVal fOffset As Single)
		Try
			If m_bIOEnabled Then
				m_oIODriver.Measurements.Item(Measurement).PhaseOffset = fOffset
			End If
		Catch Ex As Exception
			Throw (New ODA_PNAException(UN_ERROR, Ex.ToString))
		End Try
	End Sub
	Public Sub SetStats(ByVal Measurement As Integer, ByVal bState As Boolean)
		Try
			If m_bIOEnabled Then
				m_oIODriver.Measurements.Item(Measurement).ShowStatistics = bState
			End If
		Catch Ex As Exception
			Throw (New ODA_PNAException(UN_ERROR, Ex.ToString))
		End Try
	End Sub
	Public Sub AutoScale(ByVal Measurement As Integer)
		Try
			If m_bIOEnabled Then
				m_oIODriver.Measurements.Item(Measurement).Trace.AutoScale()
			End If
		Catch Ex As Exception
			Throw (New ODA_PNAException(UN_ERROR, Ex.ToString))
		End Try
	End Sub
	Public Sub SetSweepTime(ByVal Channel As enumPNAChannel, ByVal fTime As Single)
		Try
			If m_bIOEnabled Then
				m_oIODriver.Channels.Item(Channel).SweepTime = fTime
			End If
		Catch Ex As Exception
			Throw (New ODA_PNAException(UN_ERROR, Ex.ToString))
		End Try
	End Sub
	''' <summary>
	''' Writes a sweep time of 0; SetAR and SetBR call this after creating a measurement.
	''' </summary>
	Public Sub SetSweepAuto(ByVal Channel As enumPNAChannel)
		Try
			If m_bIOEnabled Then
				m_oIODriver.Channels.Item(Channel).SweepTime = 0
			End If
		Catch Ex As Exception
			Throw (New ODA_PNAException(UN_ERROR, Ex.ToString))
		End Try
	End Sub
	Public Sub SetVeloFactor(ByVal iFactor As Double)
		Try
			If m_bIOEnabled Then
				m_oIODriver.VelocityFactor = iFactor
			End If
		Catch Ex As Exception
			Throw (New ODA_PNAException(UN_ERROR, Ex.ToString))
		End Try
	End Sub
	Public Sub SetElecDelay(ByVal Measurement As Integer, ByVal dEDelay As Double)
		Try
			If m_bIOEnabled Then
				m_oIODriver.Measurements.Item(Measurement).ElectricalDelay = dEDelay
			End If
		Catch Ex As Exception
			Throw (New ODA_PNAException(UN_ERROR, Ex.ToString))
		End Try
	End Sub
	''' <summary>
	''' Builds A/R, A/R1 or A/R2 from Reference. If creating plain A/R throws, it retries once with
	''' A/R1, and other failures are rethrown with the parameter text appended. It returns the
	''' measurement count after creation, or 0 with IO disabled.
	''' </summary>
	Public Function SetAR(ByVal Channel As enumPNAChannel, ByVal Reference As enumPNAReference, ByVal SrcPort As enumPNASrcPort, Optional ByVal WindowNumber As enumPNAWindow = enumPNAWindow.eWindow1) As Integer
		Dim sMeas As String
		Try
			If m_bIOEnabled Then
				Select Case Reference
					Case enumPNAReference.eR
						sMeas = "A/R"
					Case enumPNAReference.eR1
						sMeas = "A/R1"
					Case enumPNAReference.eR2
						sMeas = "A/R2"
				End Select
				Try
					m_oIODriver.CreateMeasurement(Channel, sMeas, SrcPort, WindowNumber)
				Catch ex As Exception
					If sMeas = "A/R" Then
						sMeas = "A/R1"
						m_oIODriver.CreateMeasurement(Channel, sMeas, SrcPort, WindowNumber)
					Else
						Throw New Exception(ex.Message, ex.InnerException)
					End If
				End Try
				SetSweepAuto(Channel)
				Return m_oIODriver.Measurements.Count
			End If
		Catch Ex As Exception
			Throw (New ODA_PNAException(UN_ERROR, Ex.Message & vbCrLf & sMeas))
		End Try
	End Function
	''' <summary>
	''' Same flow as SetAR for the B receiver, but the final error text carries ToString and not the
	''' parameter name.
	''' </summary>
	Public Function SetBR(ByVal Channel As enumPNAChannel, ByVal Reference As enumPNAReference, ByVal SrcPort As enumPNASrcPort, Optional ByVal WindowNumber As enumPNAWindow = enumPNAWindow.eWindow1) As Integer
		Dim sMeas As String
		Try
			If m_bIOEnabled Then
				Select Case Reference
					Case enumPNAReference.eR
						sMeas = "B/R"
					Case enumPNAReference.eR1
						sMeas = "B/R1"
					Case enumPNAReference.eR2
						sMeas = "B/R2"
				End Select
				Try
					m_oIODriver.CreateMeasurement(Channel, sMeas, SrcPort, WindowNumber)
				Catch ex As Exception
					If sMeas = "B/R" Then
						sMeas = "B/R1"
						m_oIODriver.CreateMeasurement(Channel, sMeas, SrcPort, WindowNumber)
					Else
						Throw New Exception(ex.Message, ex.InnerException)
					End If
				End Try
				SetSweepAuto(Channel)
				Return m_oIODriver.Measurements.Count
			End If
		Catch Ex As Exception
			Throw (New ODA_PNAException(UN_ERROR, Ex.ToString))
		End Try
	End Function
	''' <summary>
	''' Picks A/R1 or B/R1 from Source and changes the existing measurement to it on the new source
	''' port.
	''' </summary>
	Public Sub ChangeMeasurement(ByVal Measurement As Integer, ByVal Source As enumPNASource, ByVal Reference As enumPNAReference, ByVal NewSrcPort As enumPNASrcPort)
		Dim sMeas As String
		Try
			If m_bIOEnabled Then
				Select Case Source
					Case enumPNASource.eA
						sMeas = "A/R1"
					Case enumPNASource.eB
						sMeas = "B/R1"
				End Select
				m_oIODriver.Measurements.Item(Measurement).ChangeParameter(sMeas, NewSrcPort)
			End If
		Catch Ex As Exception
			Throw (New ODA_PNAException(UN_ERROR, Ex.ToString))
		End Try
	End Sub
	''' <summary>
	''' Marks the channel pending before starting the sweep, then records the start time and sweep
	''' time. A blocking sweep is marked complete at once, while a non-blocking one waits for
	''' OnChannelEvent or the SweepComplete timeout.
	''' </summary>
	Public Sub DoSingleSweep(ByVal Channel As enumPNAChannel, Optional ByRef Block As Boolean = True)
		Try
			If m_bIOEnabled Then
				m_OPC_Channel(Channel).bOPC = Nothing
				m_oIODriver.Channels.Item(Channel).Single(Block)
				m_OPC_Channel(Channel).dtStartTime = Now
				m_OPC_Channel(Channel).dSweepTime = m_oIODriver.Channels.Item(Channel).SweepTime
				If Block Then
					m_OPC_Channel(Channel).bOPC = True
				End If
			End If
		Catch Ex As Exception
			Throw (New ODA_PNAException(UN_ERROR, Ex.ToString))
		End Try
	End Sub
	''' <summary>
	''' Like SetHold and SetContinuous below, this has no m_bIOEnabled guard and no error wrapping.
	''' </summary>
	Public Sub DoManualTrigger(Optional ByVal bWait As Boolean = True, Optional ByVal dTimeout As Double = -1)
		m_oIODriver.ManualTrigger(bWait, dTimeout)
	End Sub
	Public Sub SetHold(ByVal Channel As enumPNAChannel, Optional ByVal bWait As Boolean = False)
		m_oIODriver.Channels.Item(Channel).Hold(bWait)
	End Sub
	Public Sub SetContinuous(ByVal Channel As enumPNAChannel)
		m_oIODriver.Channels.Item(Channel).Continuous()
	End Sub
	Public Sub SetAvgFactor(ByVal Channel As enumPNAChannel, ByVal iFactor As Short)
		Try
			If m_bIOEnabled Then
				m_oIODriver.Channels.Item(Channel).AveragingFactor = iFactor
			End If
		Catch Ex As Exception
			Throw (New ODA_PNAException(UN_ERROR, Ex.ToString))
		End Try
	End Sub
	''' <summary>
	''' Enabling starts continuous sweeping and marks the channel pending with timing for
	''' SweepComplete. Disabling holds the channel, waiting for the hold, and marks it complete. The
	''' driver must exist.
	''' </summary>
	Public Sub DoSweepOnTrigger(ByVal Channel As enumPNAChannel, Optional ByRef Enable As Boolean = True)
		If Enable Then
			m_OPC_Channel(Channel).bOPC = Nothing
			m_oIODriver.Channel(Channel).Continuous()
			m_OPC_Channel(Channel).dtStartTime = Now
			m_OPC_Channel(Channel).dSweepTime = m_oIODriver.Channel(Channel).SweepTime
		Else
			m_oIODriver.Channel(Channel).Hold(True)
			m_OPC_Channel(Channel).bOPC = True
		End If
	End Sub
	''' <summary>
	''' A blocking group sweep is marked complete before the call and a non-blocking one is marked
	''' pending, with the timing recorded after the call.
	''' </summary>
	Public Sub DoGroupSweep(ByVal Channel As enumPNAChannel, ByVal iSize As Short, Optional ByVal Block As Boolean = True)
		Try
			If m_bIOEnabled Then
				If Block Then
					m_OPC_Channel(Channel).bOPC = True
				Else
					m_OPC_Channel(Channel).bOPC = Nothing
				End If
				m_oIODriver.Channel(Channel).NumberOfGroups(iSize, Block)
				m_OPC_Channel(Channel).dtStartTime = Now
				m_OPC_Channel(Channel).dSweepTime = m_oIODriver.Channel(Channel).SweepTime
			End If
		Catch ex As Exception
			Throw (New ODA_PNAException(UN_ERROR, ex.ToString))
		End Try
	End Sub
	Public Sub SetAveraging(ByVal Channel As enumPNAChannel, ByVal bState As Boolean)
		Try
			If m_bIOEnabled Then
				m_oIODriver.Channels.Item(Channel).Averaging = bState
			End If
		Catch Ex As Exception
			Throw (New ODA_PNAException(UN_ERROR, Ex.ToString))
		End Try
	End Sub
	Public Sub SetCoupling(ByVal Channel As enumPNAChannel, ByVal NAState As NAStates)
		Try
			If m_bIOEnabled Then
				m_oIODriver.Channels.Item(Channel).CouplePorts = NAState
			End If
		Catch Ex As Exception
			Throw (New ODA_PNAException(UN_ERROR, Ex.ToString))
		End Try
	End Sub
	''' <summary>
	''' Not wrapped in Try, so driver errors reach the caller as they are, not as ODA_PNAException.
	''' </summary>
	Public Sub SetDAC(ByVal DACChannel As enumDACChannel, ByVal dVoltage As Double)
		Dim DACAux As HWAuxIO

		If m_bIOEnabled Then
			DACAux = m_oIODriver.GetAuxIO()

			DACAux.OutputVoltage(DACChannel) = dVoltage
		End If
	End Sub

	Public Sub SetDACMode(ByVal DACChannel As enumDACChannel, ByVal dNewMode As NAOutputVoltageMode)
		Try
			If m_bIOEnabled Then

				Dim DACAux As HWAuxIO

				DACAux = m_oIODriver.GetAuxIO()

				DACAux.OutputVoltageMode(DACChannel) = dNewMode
			End If
		Catch ex As Exception
			Console.WriteLine(ex.ToString)
			Throw New ODA_PNAException(UN_ERROR, ex.ToString)
		End Try
	End Sub

	''' <summary>
	''' The query form returns the raw reply untrimmed, unlike the one-argument overload. The write
	''' form returns "", and with IO disabled the result is Nothing.
	''' </summary>
	Public Function SCPIStringParser(ByVal sSCPI As String, ByVal bQuery As Boolean) As String
		If m_bIOEnabled Then
			If bQuery Then
				Return m_oIODriver.ScpiStringParser.Parse(sSCPI)
			Else
				m_oIODriver.ScpiStringParser.Parse(sSCPI)
				Return ""
			End If
		End If
	End Function
	Public Sub SetDualChannelDisplay(ByVal sState As String)
	End Sub
	Public Sub SetIntrpolcal(ByVal Measurement As Integer, ByVal bState As Boolean)
		Try
			If m_bIOEnabled Then
				m_oIODriver.Measurements.Item(Measurement).InterpolateCorrection = bState
			End If
		Catch Ex As Exception
			Throw (New ODA_PNAException(UN_ERROR, Ex.ToString))
		End Try
	End Sub
	''' <summary>
	''' The driver fills the outputs in the order peak-to-peak, mean, standard deviation; with IO
	''' disabled the ByRef values stay as the caller passed them.
	''' </summary>
	Public Sub GetStats(ByVal Measurement As Integer, ByRef dMean As Double, ByRef dStdDev As Double, ByRef dPkToPk As Double)
		Try
			If m_bIOEnabled Then
				m_oIODriver.Measurements.Item(Measurement).GetTraceStatistics(dPkToPk, dMean, dStdDev)
			End If
		Catch Ex As Exception
			Throw (New ODA_PNAException(UN_ERROR, Ex.ToString))
		End Try

	End Sub
	''' <summary>
	''' Sets the measurement's display format before reading, and that format stays set afterward;
	''' GetPeakToPeak and GetMean do the same.
	''' </summary>
	Public Function GetStdDev(ByVal Measurement As Integer, ByVal DataFormat As NADataFormat) As Double
		Try
			If m_bIOEnabled Then
				m_oIODriver.Measurements.Item(Measurement).Format = DataFormat
				GetStdDev = m_oIODriver.Measurements.Item(Measurement).StandardDeviation
			End If
		Catch Ex As Exception
			Throw (New ODA_PNAException(UN_ERROR, Ex.ToString))
		End Try
	End Function
	Public Function GetPeakToPeak(ByVal Measurement As Integer, ByVal DataFormat As NADataFormat) As Double
		Try
			If m_bIOEnabled Then
				m_oIODriver.Measurements.Item(Measurement).Format = DataFormat
				GetPeakToPeak = m_oIODriver.Measurements.Item(Measurement).PeakToPeak
			End If
		Catch Ex As Exception
			GetPeakToPeak = Nothing
			Throw (New ODA_PNAException(UN_ERROR, Ex.ToString))
		End Try
	End Function
	''' <summary>
	''' Halves the log-magnitude mean, as GetOpticalPowerAndPhase does, and then subtracts
	''' dTLSPower. For example, a mean of -20 with dTLSPower 3 gives -10 - 3 = -13, and with IO
	''' disabled the mean of 1 gives 0.5 - dTLSPower.
	''' </summary>
	Public Function GetMeanOpticalPower(ByVal Measurement As Integer, ByVal dTLSPower As Double) As Double
		Return GetMean(Measurement, NADataFormat.naDataFormat_LogMag) / 2.0# - dTLSPower
	End Function
	Public Function GetMean(ByVal Measurement As Integer, ByVal DataFormat As NADataFormat) As Double
		Try
			If m_bIOEnabled Then
				m_oIODriver.Measurements.Item(Measurement).Format = DataFormat
				Return m_oIODriver.Measurements.Item(Measurement).Mean
			Else
				Return 1
			End If
		Catch Ex As Exception
			Throw (New ODA_PNAException(UN_ERROR, Ex.ToString))
		End Try
	End Function

	''' <summary>
	''' SetTriggerON and SetTriggerHigh both select the internal trigger; SetTriggerOFF selects hold
	''' and SetTriggerLow selects the control signal.
	''' </summary>
	Public Sub SetTriggerON()
		Try
			If m_bIOEnabled Then
				m_oIODriver.TriggerSignal = NATriggerSignal.naTriggerInternal
			End If
		Catch Ex As Exception
			Throw (New ODA_PNAException(UN_ERROR, Ex.ToString))
		End Try
	End Sub
	Public Sub SetTriggerOFF()
		Try
			If m_bIOEnabled Then
				m_oIODriver.TriggerSignal = NATriggerSignal.NA_TRIGGER_HOLD
			End If
		Catch Ex As Exception
			Throw (New ODA_PNAException(UN_ERROR, Ex.ToString))
		End Try
	End Sub
	Public Sub SetTriggerHigh()
		Try
			If m_bIOEnabled Then
				m_oIODriver.TriggerSignal = NATriggerSignal.naTriggerInternal
			End If
		Catch Ex As Exception
			Throw (New ODA_PNAException(UN_ERROR, Ex.ToString))
		End Try
	End Sub
	Public Sub SetTriggerLow()
		Try
			If m_bIOEnabled Then
				m_oIODriver.TriggerSignal = NATriggerSignal.NA_TRIGGER_CONTROL
			End If
		Catch Ex As Exception
			Throw (New ODA_PNAException(UN_ERROR, Ex.ToString))
		End Try
	End Sub
	Public Sub SetPointsOnTrigger(ByVal Channel As enumPNAChannel)
		Try
			If m_bIOEnabled Then
				m_oIODriver.Channels.Item(Channel).TriggerMode = NATriggerMode.NA_TRIGGER_ONCE_PER_POINT
			End If
		Catch Ex As Exception
			Throw (New ODA_PNAException(UN_ERROR, Ex.ToString))
		End Try
	End Sub
	Public Sub GetPhaseOffset(ByVal Measurement As Integer, ByRef dResult As Double)
		Try
			If m_bIOEnabled Then
				dResult = m_oIODriver.Measurements.Item(Measurement).PhaseOffset
			End If
		Catch Ex As Exception
			Throw (New ODA_PNAException(UN_ERROR, Ex.ToString))
		End Try
	End Sub
	''' <summary>
	''' With IO disabled it returns 0 and leaves dTime unchanged.
	''' </summary>
	Public Function GetSweepTime(ByVal Channel As enumPNAChannel, Optional ByRef dTime As Double = Nothing) As Double
		Try
			If m_bIOEnabled Then
				dTime = m_oIODriver.Channels.Item(Channel).SweepTime
				Return dTime
			End If
		Catch Ex As Exception
			Throw (New ODA_PNAException(UN_ERROR, Ex.ToString))
		End Try
	End Function
	''' <summary>
	''' Moves the marker to the trace maximum, then reads its value in the measurement's current
	''' format.
	''' </summary>
	Public Sub GetMrkrMax(ByVal Measurement As Integer, ByRef dYmax As Double, Optional ByRef MarkNum As Integer = 1)
		Try
			If m_bIOEnabled Then
				m_oIODriver.Measurements.Item(Measurement).marker(MarkNum).SearchMax()
				dYmax = m_oIODriver.Measurements.Item(Measurement).marker(MarkNum).Value(m_oIODriver.Measurements.Item(Measurement).Format)
			End If
		Catch Ex As Exception
			Throw (New ODA_PNAException(UN_ERROR, Ex.ToString))
		End Try
	End Sub
	Public Sub GetNumPoints(ByVal Channel As enumPNAChannel, ByRef iPoints As Short)
		Try
			If m_bIOEnabled Then
				iPoints = m_oIODriver.Channels.Item(Channel).NumberOfPoints
			End If
		Catch Ex As Exception
			Throw (New ODA_PNAException(UN_ERROR, Ex.ToString))
		End Try
	End Sub
	Public Sub GetStartFrequency(ByVal Channel As enumPNAChannel, ByRef dStartFreq As Double)
		Try
			If m_bIOEnabled Then
				dStartFreq = m_oIODriver.Channels.Item(Channel).StartFrequency
			End If
		Catch Ex As Exception
			Throw (New ODA_PNAException(UN_ERROR, Ex.ToString))
		End Try

	End Sub
	Public Sub GetStopFrequency(ByVal Channel As enumPNAChannel, ByRef dStopFreq As Double)
		Try
			If m_bIOEnabled Then
				dStopFreq = m_oIODriver.Channels.Item(Channel).StopFrequency
			End If
		Catch Ex As Exception
			Throw (New ODA_PNAException(UN_ERROR, Ex.ToString))
		End Try
	End Sub
	''' <summary>
	''' Always reports 255 without querying the instrument.
	''' </summary>
	Public Sub GetStatusByte(ByRef iStatusByte As Short)
		iStatusByte = 255
	End Sub
	''' <summary>
	''' Copies the returned variant array into a new Double array of the same upper bound, element
	''' by element from index 0, so a zero-based array is expected.
	''' </summary>
	Public Sub GetDataArray(ByVal Measurement As Integer, ByVal DataFormat As NADataFormat, ByRef dDataArray() As Double)
		Try
			If m_bIOEnabled Then
				Dim v As Object
				v = m_oIODriver.Measurements.Item(Measurement).getData(NADataStore.NA_MEAS_DATA_FORMATTED, DataFormat)
				Dim Arr As Array = CType(v, Array)
				ReDim dDataArray(Arr.GetUpperBound(0))
				Dim i As Integer
				For i = 0 To Arr.GetUpperBound(0)
					dDataArray(i) = CType(Arr(i), System.Double)
				Next
				v = Nothing
				Arr = Nothing
			End If
		Catch Ex As Exception
			Throw (New ODA_PNAException(UN_ERROR, Ex.ToString))
		End Try
	End Sub

	' Looks thru array of power values (1-point sweep) and finds position where 
	' switch point occurs.
	' If two or more neighboring points have different gain stages (= different
	' ranges for power), it is a switch point.
	' Returns False if no switch point exists, otherwise True
	Public Function GainStage_CheckArrayForSwitchPoints(ByVal arPower() As Single, _
	ByVal eSource As enumPNASource, Optional ByRef iGainStage As Integer = Nothing, _
	Optional ByRef iSwitchIndex As Integer = Nothing, _
	Optional ByVal ePwrUnit As enumPwrUnit = enumPwrUnit.edBe) As Boolean
		' Multiplies each value by ePwrUnit (1 or 2) before classifying it. Every point is
		' compared with the stage of the first point, and index 0 always matches itself, so the
		' first index with a different stage is returned. With the -17/-36 defaults, -10, -12, -20
		' gives stages 0, 0, 1 and returns True with index 2 and stage 1. With no change it
		' returns False, and iGainStage holds the first point's stage.
		If arPower.Length < 2 Then
			GainStage_CheckArrayForSwitchPoints = False  ' Array too short, no switch point
		Else
			Dim i As Integer
			Dim iGSLast As Integer
			Dim iGS As Integer

			iGSLast = GainStage_FindGainStageForValue(arPower(0) * ePwrUnit, eSource)
			iGainStage = iGSLast
			For i = 0 To arPower.GetUpperBound(0)
				iGS = GainStage_FindGainStageForValue(arPower(i) * ePwrUnit, eSource)
				If Not iGSLast = iGS Then
					iSwitchIndex = i : iGainStage = iGS
					GainStage_CheckArrayForSwitchPoints = True : Exit Function
				End If
			Next
		End If
	End Function
	' Double ver. of funtion
	Public Function GainStage_CheckArrayForSwitchPoints(ByVal arPower() As Double, _
	ByVal eSource As enumPNASource, Optional ByRef iGainStage As Integer = Nothing, _
	Optional ByRef iSwitchIndex As Integer = Nothing, _
	Optional ByVal ePwrUnit As enumPwrUnit = enumPwrUnit.edBe) As Boolean
		If arPower.Length < 2 Then
			GainStage_CheckArrayForSwitchPoints = False  ' Array too short, no switch point
		Else
			Dim i As Integer
			Dim iGSLast As Integer
			Dim iGS As Integer

			iGSLast = GainStage_FindGainStageForValue(arPower(0) * ePwrUnit, eSource)
			iGainStage = iGSLast
			For i = 0 To arPower.GetUpperBound(0)
				iGS = GainStage_FindGainStageForValue(arPower(i) * ePwrUnit, eSource)
				If Not iGSLast = iGS Then
					iSwitchIndex = i : iGainStage = iGS
					GainStage_CheckArrayForSwitchPoints = True : Exit Function
				End If
			Next
		End If
	End Function

	''' <summary>
	''' Clamps both inputs the way the GainStageAdvanced setter does, then rewrites only the A bits
	''' (0-1) and the B bits (6-7). For example, an old mask of 0 with iA 3 and iB 2 gives 3 Or (1 *
	''' &amp;H40) = 67.
	''' </summary>
	Public Sub GainStageAdvanced_Set2Port(ByVal iA As Integer, ByVal iB As Integer)
		If m_bIOEnabled Then
			Dim iState As Integer
			If iA > &H3 Then
				iA = &H3
			End If
			If iA < 0 Then
				iA = 0
			End If
			If iA = &H2 Then
				iA = &H1
			End If
			If iB > &H3 Then
				iB = &H3
			End If
			If iB < 0 Then
				iB = 0
			End If
			If iB = &H2 Then
				iB = &H1
			End If
			iState = CInt(GainStage)
			iState = (iState And &HFC) Or iA
			iState = (iState And &H3F) Or (iB * &H40)
			GainStage = iState.ToString
		End If
	End Sub

	' Finds GainStage (optical mode only) for a given value (dB) - valid for 1 port only!
	' Modified 27.10.2006 for eSource (new measurements for 2 diodes)
	Public Function GainStage_FindGainStageForValue(ByVal dValue As Double, ByVal eSource As enumPNASource) As Integer
		Dim iRet As Integer
		Try
			' Values above the low threshold give stage 0, values in (high, low] give 1, and the
			' rest give 3. With the defaults, -10 gives 0, -17 and -30 give 1, and -36 gives 3.
			' Each comparison reads the property again, reopening the registry key, and any
			' exception yields 0.
			If dValue > CDbl(GainStageSwitchPointLow(eSource)) Then
				iRet = 0
			ElseIf ((CDbl(GainStageSwitchPointLow(eSource)) >= dValue) And (dValue > GainStageSwitchPointHigh(eSource))) Then
				iRet = 1
			Else
				iRet = 3
			End If
		Catch Ex As Exception
			iRet = 0
		End Try
		Return iRet
	End Function

	''' <summary>
	''' Sizes both outputs from the measurement's channel point count and reuses the Single buffers.
	''' It reads phase and log magnitude straight into them by passing their first elements, then
	''' halves the gain, so a raw -60 becomes -30. bLowPowerWarning is only ever set True here, when
	''' a raw value is below -80, so callers must clear it themselves.
	''' </summary>
	Public Sub GetOpticalPowerAndPhase(ByVal Measurement As Integer, ByRef adGain() As Double, ByRef adPhase() As Double, Optional ByRef bLowPowerWarning As Boolean = Nothing, Optional ByRef bGainStageSwitch As Boolean = Nothing, Optional ByRef iGainStage As Integer = Nothing, Optional ByRef bDoPhaseUnwrap As Boolean = Nothing)
		Dim bDoPhaseUnwrapping As Boolean = True
		Try
			If m_bIOEnabled Then

				Dim iNumPts As Integer, i As Integer

				m_oIArrayTransfer = m_oIODriver.Measurements.Item(Measurement)
				iNumPts = m_oIODriver.Channel(m_oIODriver.Measurements.Item(Measurement).channelNumber).NumberOfPoints
				ReDim adGain(iNumPts - 1), adPhase(iNumPts - 1)

				If Not IsNothing(m_axTempGain) Then
					If m_axTempGain.Length = iNumPts Then
						Array.Clear(m_axTempGain, 0, m_axTempGain.Length)
					Else
						ReDim m_axTempGain(iNumPts - 1)
					End If
				Else
					ReDim m_axTempGain(iNumPts - 1)
				End If
				If Not IsNothing(m_axTempPhase) Then
					If m_axTempPhase.Length = iNumPts Then
						Array.Clear(m_axTempPhase, 0, m_axTempPhase.Length)
					Else
						ReDim m_axTempPhase(iNumPts - 1)
					End If
				Else
					ReDim m_axTempPhase(iNumPts - 1)
				End If

				m_oIArrayTransfer.getScalar(NADataStore.NA_MEAS_DATA_FORMATTED, NADataFormat.naDataFormat_Phase, iNumPts, m_axTempPhase(0))
				m_oIArrayTransfer.getScalar(NADataStore.NA_MEAS_DATA_FORMATTED, NADataFormat.naDataFormat_LogMag, iNumPts, m_axTempGain(0))

				bGainStageSwitch = False
				For i = 0 To adPhase.GetUpperBound(0)
					If m_axTempGain(i) < -80 Then
						bLowPowerWarning = True
					End If
					adGain(i) = m_axTempGain(i) / 2
					' Unwrapping happens only when the caller passes True; the optional default is
					' False, which leaves the raw phase.
					If bDoPhaseUnwrap = bDoPhaseUnwrapping Then
						adPhase(i) = RemovePhaseWrapping(m_axTempPhase(i), i)
					Else
						adPhase(i) = m_axTempPhase(i)
					End If
				Next

			End If
		Catch Ex As Exception
			Throw (New ODA_PNAException(UN_ERROR, Ex.ToString))
		End Try
	End Sub

	''' <summary>
	''' The aperture is written only when enabling smoothing, and its default is 0.035.
	''' </summary>
	Public Sub SetSmoothing(ByVal Measurement As Integer, ByVal bEnable As Boolean, Optional ByVal dPercent As Double = 0.035)
		Try
			If m_bIOEnabled Then
				m_oIODriver.Measurements.Item(Measurement).Smoothing = bEnable
				If bEnable Then m_oIODriver.Measurements.Item(Measurement).SmoothingAperture = dPercent
			End If
		Catch Ex As Exception
			Throw (New ODA_PNAException(UN_ERROR, Ex.ToString))
		End Try
	End Sub
	Public Sub SetStartFrequency(ByVal Channel As enumPNAChannel, ByVal dStartFreq As Double)
		Try
			If m_bIOEnabled Then
				m_oIODriver.Channels.Item(Channel).StartFrequency = dStartFreq
			End If
		Catch Ex As Exception
			Throw (New ODA_PNAException(UN_ERROR, Ex.ToString))
		End Try
	End Sub
	Public Sub SetStopFrequency(ByVal Channel As enumPNAChannel, ByVal dStopFreq As Double)
		Try
			If m_bIOEnabled Then
				m_oIODriver.Channels.Item(Channel).StopFrequency = dStopFreq
			End If
		Catch Ex As Exception
			Throw (New ODA_PNAException(UN_ERROR, Ex.ToString))
		End Try
	End Sub
	Public Sub SetScale(ByVal Measurement As Integer, ByVal fValue As Single)
		Try
			If m_bIOEnabled Then
				m_oIODriver.Measurements.Item(Measurement).Trace.YScale = fValue
			End If
		Catch Ex As Exception
			Throw (New ODA_PNAException(UN_ERROR, Ex.ToString))
		End Try
	End Sub
	Public Sub GetRFPower(ByVal Channel As enumPNAChannel, ByVal SrcPort As enumPNASrcPort, ByRef dPower As Double)
		Try
			If m_bIOEnabled Then
				dPower = m_oIODriver.Channels.Item(Channel).TestPortPower(SrcPort)
			End If
		Catch Ex As Exception
			Throw (New ODA_PNAException(UN_ERROR, Ex.ToString))
		End Try
	End Sub

	''' <summary>
	''' Converts the event ID, looks up its text in the driver and passes both on through PNA_Error.
	''' </summary>
	Private Sub OnHardwareEvent(ByVal eventID As Object) Handles m_oIODriver.OnHardwareEvent
		Dim id As Integer
		Dim Msg As String

		id = CType(eventID, Integer)

		Msg = m_oIODriver.MessageText(id)
		RaiseEvent PNA_Error(id, Msg)
	End Sub
	Private Sub OnChannelEvent(ByVal eventID As Object, ByVal channelNumber As Object) Handles m_oIODriver.OnChannelEvent
		Dim id As Integer
		Dim iChannel As Integer

		id = CType(eventID, Integer)
		iChannel = CType(channelNumber, Integer)
		' Trigger-active and sweep-done both mark the channel complete for SweepComplete, an abort
		' is only logged, and any other ID is logged with its message text.
		If id = NAEventID.NA_EVENT_MEAS_TRIGGER_ACTIVE Then
			m_OPC_Channel(iChannel).bOPC = True
		ElseIf id = NAEventID.NA_EVENT_MEAS_SWEEP_DONE Then
			m_OPC_Channel(iChannel).bOPC = True
		ElseIf id = NAEventID.NA_EVENT_MEAS_TRIGGER_ABORTED Then
			Console.WriteLine(Now.ToString & " - PNA Trigger Aborted!")
		Else
			Console.WriteLine("Unhandled PNA channel event - " & id.ToString & ": " & m_oIODriver.MessageText(id))
		End If
	End Sub

#Region " IDisposable Support "
	''' <summary>
	''' Turns channel messages off and hides the application only when a driver exists, and does not
	''' quit it as DoForcedShutdown does. The Finally block resets the setup flag and drops both
	''' references even if that fails, so a later Init with IO still enabled creates a new driver.
	''' </summary>
	Public Sub Dispose() Implements IDisposable.Dispose
		Try
			If Not IsNothing(m_oIODriver) Then
				Channel_Events(False)
				m_oIODriver.Visible = False
			End If
		Catch ex As Exception
			Console.WriteLine(ex.ToString)
		Finally
			m_bHasBeenSetup = False
			m_oIODriver = Nothing
			m_oIArrayTransfer = Nothing
			GC.SuppressFinalize(Me)
		End Try
	End Sub
#End Region
End Class
