Option Explicit On

Imports InstrumentObjects.ODA_VISA
Imports System.Threading
Imports System.Reflection
Imports Microsoft.VisualBasic
Imports System.Text
<System.Runtime.Remoting.Contexts.Synchronization()> _
Friend Class instAg816x

    Private gbNoHpib As Boolean     'set to true to disable hpib and only provide GUI
    Private gbIsSingleOutput As Boolean 'true if we want to run with only a single output (BLR)
    Private TLS_Channel As Short    'support tunable laser source (not used in this rev)
    Private m_ModuleIDN As String 'master module IDN string... (set at setup) 81640A, 81480A, 81680A...


    ''' <summary>
    ''' eStatus has the value 21.
    ''' </summary>
    Public Enum eLZ_Auto
        ePerform = 20
        eStatus
    End Enum

    Public Enum enumMinMax
        eMin
        eMax
    End Enum

    Public Enum enumAmplitudeModulationSource
        eINT = 0    'internal
        eINT2       'internal
        eAEXT       'analog external
        eDEXT       'digital external
        eWVLL       'wavelength
        eBACK       'current back plane
    End Enum

    Public Enum eOutputPath
        eHigh = 0
        eLowSSE
        eBHR
        eBLR
    End Enum

    Public Enum eThreadProtection
        eAcquire = 0
        eRelease
        eRead
        ePreset
    End Enum
    '-----------------------------------------------
    'DLL Imports to support wavelength logger auto zero status
    '-----------------------------------------------

    'micro lambda API function calls

    Public Const MLL_SWP_OFFSET As Double = 0.25

    'Layer 2 needs to provide methods and properties for accessing instrument device specific functions

    'layer 2 internal variables, you should at a minimum implement these
    'four variables + any device specific internal variables
    Private m_frmDriverPanel As Form
    Private m_oIODriver As ioVISA
    Private m_sDeviceName As String
    Private m_sDeviceType As String
    Private m_sAddress As String
    Private m_VBIB_Address As Integer
    Private m_lTimeout As Integer
    Private m_bIOEnabled, m_bHasBeenSetup As Boolean

    'Tunable Laser Source Layer 2 internal variables
    Private m_Power As Single
    Private m_Attenuation As Double
    Private m_AmplitudeModulation As Double
    Private m_AmplitudeModulationSource As enumAmplitudeModulationSource
    Private m_OutputState As Boolean
    Private m_Busy As Boolean
    Private m_Lock As Boolean
    Private m_Password As Integer

    'other module firmware variables used for error control and state storage
    Private m_Detected As Boolean
    Private m_Max_Wavelength As Double
    Private m_Min_Wavelength As Double
    Private m_Max_Power_High As Double
    Private m_Min_Power_High As Double
    Private m_Max_Power_LowSSE As Double
    Private m_Min_Power_LowSSE As Double
    Private m_Reg_STB, m_Reg_ESE As Short

    'internal variables to support the online/offline operation of the laser module
    Private Shared m_ThreadProtection As Boolean  'true if another object has acquired thread protection
    Private Shared m_ProtectionOwner As String 'sObject ID of the protection owner (it's index into a collection string)

    Private m_LZ_Delta As Double
    Private m_LZ_LastTemp As Double
    Private m_LZ_CurrentTemp As Double
    Private m_LZ_Window As Double
    Private m_LZ_TimeRemaining As Double

    Public Property Detected() As Boolean
        Get
            Return m_Detected
        End Get
        Set(ByVal Value As Boolean)

        End Set
    End Property

    Public ReadOnly Property Busy()
        Get
            Return m_Busy
        End Get
    End Property

    ''' <summary>
    ''' Serial-polls the status byte, and any nonzero value clears Busy. Demo mode returns &amp;HA0,
    ''' which is nonzero, so Busy clears on the first poll.
    ''' </summary>
    Public ReadOnly Property Reg_STB() As Short
        Get
            If m_bIOEnabled Then
                m_oIODriver.SerialPoll(m_Reg_STB)
            Else
                m_Reg_STB = &HA0S
            End If

            Reg_STB = m_Reg_STB

            If m_Reg_STB <> 0 Then
                m_Busy = False
            End If
        End Get
    End Property

    'min wavelength
    Public ReadOnly Property Min_Wavelength() As Double
        Get
            Return m_Min_Wavelength
        End Get
    End Property
    'max wavelength
    Public ReadOnly Property Max_Wavelength() As Double
        Get
            Return m_Max_Wavelength
        End Get
    End Property

    'max high power
    Public ReadOnly Property Max_Power_High() As Double
        Get
            Return m_Max_Power_High
        End Get
    End Property
    'min high power
    Public ReadOnly Property Min_Power_High() As Double
        Get
            Return m_Min_Power_High
        End Get
    End Property
    'max low sse power
    Public ReadOnly Property Max_Power_LowSSE() As Double
        Get
            Return m_Max_Power_LowSSE
        End Get
    End Property
    'min low sse power
    Public ReadOnly Property Min_Power_LowSSE() As Double
        Get
            Return m_Min_Power_LowSSE
        End Get
    End Property

    Public Property Reg_ESE() As Short
        Get
            Try
                If m_bIOEnabled Then
                    m_Reg_ESE = m_oIODriver.ESE
                Else
                    m_Reg_ESE = &H81S
                End If

                Reg_ESE = m_Reg_ESE
                ' Reading ESE always clears Busy, in demo mode too, where &H81 is returned. The
                ' setter does nothing in demo mode.
                m_Busy = False
            Catch ex As ODA_VISAException
                ' The rewrap keeps the VISA number and message. Other exceptions become a plain
                ' Exception whose message is the full text of the original.
                Throw New ODA_VISAException(ex.Number, ex.Message)
            Catch sysEx As System.Exception
                Throw New System.Exception(sysEx.ToString)
            End Try
        End Get
        Set(ByVal value As Short)
            Try
                If m_bIOEnabled Then
                    m_oIODriver.ESE = value
                End If
            Catch ex As ODA_VISAException
                Throw New ODA_VISAException(ex.Number, ex.Message)
            Catch sysEx As System.Exception
                Throw New System.Exception(sysEx.ToString)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Each read sends a query. Demo mode returns the cached value, which is 0 unless an earlier
    ''' live read set it.
    ''' </summary>
    Friend ReadOnly Property LZ_CurrentTemp() As Double
        Get
            Dim sRes As String
            Try
                If m_bIOEnabled Then
                    m_oIODriver.WriteIO("WAV:CORR:ZERO:TEMP:ACT?")
                    m_oIODriver.ReadIO(sRes, 40)
                    m_LZ_CurrentTemp = Val(sRes.Trim)
                    LZ_CurrentTemp = m_LZ_CurrentTemp
                Else
                    LZ_CurrentTemp = m_LZ_CurrentTemp
                End If
            Catch ex As System.Exception
                Throw ex
            End Try
        End Get
    End Property

    Friend ReadOnly Property LZ_LastTemp() As Double
        Get
            Dim sRes As String
            Try
                If m_bIOEnabled Then
                    m_oIODriver.WriteIO("WAV:CORR:ZERO:TEMP:LAST?")
                    m_oIODriver.ReadIO(sRes, 40)
                    m_LZ_LastTemp = Val(sRes.Trim)
                    LZ_LastTemp = m_LZ_LastTemp
                Else
                    LZ_LastTemp = m_LZ_LastTemp
                End If
            Catch ex As System.Exception
                Throw ex
            End Try
        End Get
    End Property

    Friend ReadOnly Property LZ_Delta() As Double
        Get
            Dim sRes As String
            If m_bIOEnabled Then
                m_oIODriver.WriteIO("WAV:CORR:ZERO:TEMP:DIFF?")
                m_oIODriver.ReadIO(sRes, 40)
                m_LZ_Delta = Val(sRes.Trim)
                LZ_Delta = m_LZ_Delta
            Else
                LZ_Delta = m_LZ_Delta
            End If
        End Get
    End Property

    Public ReadOnly Property LZ_Window() As Double
        Get
            Return m_LZ_Window
        End Get
    End Property

    Public ReadOnly Property LZ_TimeRemaining() As Double
        Get
            Return m_LZ_TimeRemaining
        End Get
    End Property

    Public Property Password() As Integer
        Get
            Return m_Password
        End Get
        Set(ByVal Value As Integer)
            m_Password = Value
        End Set
    End Property

    Public Property Lock() As Boolean
        Get
            Try
                Dim sRes As String
                If m_bIOEnabled Then
                    m_oIODriver.WriteIO("Lock?")
                    m_oIODriver.ReadIO(sRes, 5)
                    ' Only a reply of 1 counts as locked. Demo mode returns the cached value,
                    ' which starts as True.
                    If Val(sRes) = 1 Then
                        m_Lock = True
                    Else
                        m_Lock = False
                    End If
                End If
                Lock = m_Lock
            Catch ex As ODA_VISAException
                Throw New ODA_VISAException(ex.Number, ex.Message)
            Catch ex As Exception
                Throw ex
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Dim sRcv As String

            sRcv = Space(50)
            Try
                If m_bIOEnabled Then
                    If Value Then
                        ' *OPC? makes the instrument answer once the command completes, so reading
                        ' the reply blocks until then.
                        m_oIODriver.WriteIO("Lock 1," & m_Password.ToString & ";*OPC?")
                    Else
                        m_oIODriver.WriteIO("Lock 0," & m_Password.ToString & ";*OPC?")
                    End If
                    ' Check that instrument finished command
                    m_oIODriver.ReadIO(sRcv, sRcv.Length)
                End If
                m_Lock = Value
            Catch ex As System.Exception
                Throw ex
            End Try
        End Set
    End Property

    Public WriteOnly Property AmplitudeModulationSource() As enumAmplitudeModulationSource
        Set(ByVal Value As enumAmplitudeModulationSource)
            Dim sRes As String
            Dim sParam As String

            If m_bIOEnabled Then
                Select Case Value
                    Case enumAmplitudeModulationSource.eAEXT : sParam = "AEXT"
                    Case enumAmplitudeModulationSource.eDEXT : sParam = "DEXT"
                    Case enumAmplitudeModulationSource.eBACK : sParam = "BACK"
                    Case enumAmplitudeModulationSource.eINT2 : sParam = "INT2"
                    Case enumAmplitudeModulationSource.eWVLL : sParam = "WVLL"
                    Case enumAmplitudeModulationSource.eINT : sParam = "INT"
                    Case Else
                        ' An unlisted value sends INT, yet the value passed in is still cached.
                        sParam = "INT" 'default to internal source
                End Select

                m_oIODriver.WriteIO(":SOUR:AM:SOUR " & sParam & ";*OPC?")
                m_oIODriver.ReadIO(sRes, 20)
            End If

            m_AmplitudeModulationSource = Value
        End Set
    End Property

    Public Property AmplitudeModulation() As Double
        Get
            Dim sRes As String

            If m_bIOEnabled Then
                m_oIODriver.WriteIO(":SOUR:AM:FREQ?")
                m_oIODriver.ReadIO(sRes, 40)
                m_AmplitudeModulation = Val(sRes)
                AmplitudeModulation = m_AmplitudeModulation
            Else
                ' Demo mode returns 0 whatever value was set.
                AmplitudeModulation = 0
            End If
        End Get
        Set(ByVal Value As Double)
            Dim sRes As String

            If m_bIOEnabled Then
                m_oIODriver.WriteIO(":SOUR:AM:FREQ " & Value.ToString & "HZ;*OPC?")
                m_oIODriver.ReadIO(sRes, 20)
            End If

            m_AmplitudeModulation = Value
        End Set
    End Property

    'attenuation setting of selected laser channel (0-7)
    Public Property Attenuation() As Double
        Get
            Dim sAttenuation As String = ""

            If m_bIOEnabled Then
                m_oIODriver.WriteIO(":SOUR:POW:ATT?")
                m_oIODriver.ReadIO(sAttenuation, 40)
                ' Keeps characters 2 through 8 of the reply and drops the first. A reply shorter
                ' than 8 characters throws ArgumentOutOfRangeException.
                sAttenuation = sAttenuation.Substring(1, 7)
                m_Attenuation = Math.Round(Val(sAttenuation), 3)
                Attenuation = m_Attenuation
            Else
                ' Demo mode returns 0.
                m_Attenuation = 0
            End If

        End Get
        Set(ByVal Value As Double)
            Dim sRes As String

            If m_bIOEnabled Then
                ' The command carries the value rounded to 3 decimals, while the unrounded value
                ' is cached.
                m_oIODriver.WriteIO(":SOUR:POW:ATT " & Math.Round(Value, 3).ToString & ";*OPC?")
                m_oIODriver.ReadIO(sRes, 20)
            End If

            m_Attenuation = Value
        End Set
    End Property

    Public Property AttenuationAuto() As Boolean
        Get
            Dim sRes As String

            If m_bIOEnabled Then
                m_oIODriver.WriteIO(":SOUR:POW:ATT:AUTO?")
                m_oIODriver.ReadIO(sRes, 40)
                sRes = sRes.ToUpper
                ' Any "1" or "TRUE" in the upper-cased reply counts as on.
                If sRes.IndexOf("TRUE") <> -1 Or sRes.IndexOf("1") <> -1 Then
                    AttenuationAuto = True
                Else
                    AttenuationAuto = False
                End If
            Else
                AttenuationAuto = False
            End If
        End Get
        Set(ByVal Value As Boolean)
            Dim sRes As String
            Dim sParam As String

            If Value Then
                sParam = "1"
            Else
                sParam = "0"
            End If

            ' The setter caches nothing, so demo-mode reads always return False.
            If m_bIOEnabled Then
                m_oIODriver.WriteIO(":SOUR:POW:ATT:AUTO " & sParam & ";*OPC?")
                m_oIODriver.ReadIO(sRes, 20)
            End If
        End Set
    End Property
    'default parameterized property
    Default Public ReadOnly Property AttenuationLimit(ByVal eMinMax As enumMinMax) As Double
        'MIN/MAX
        Get
            Dim sParam As String
            Dim sRes As String

            ' The default property allows inst(enumMinMax.eMin). Any value other than eMin queries
            ' MAX.
            If m_bIOEnabled Then
                Select Case eMinMax
                    Case enumMinMax.eMin
                        sParam = "MIN"
                    Case Else
                        sParam = "MAX"
                End Select
                m_oIODriver.WriteIO(":SOUR:POW:ATT? " & sParam)
                m_oIODriver.ReadIO(sRes, 40)
                AttenuationLimit = Val(sRes)
            Else
                AttenuationLimit = 0
            End If
        End Get
    End Property

    Public ReadOnly Property StatusOperationCondition() As Double
        Get
            Dim sRes As String

            If m_bIOEnabled Then
                m_oIODriver.WriteIO("stat0:oper:cond?")
                m_oIODriver.ReadIO(sRes, 40)
                StatusOperationCondition = Val(sRes)
            Else
                StatusOperationCondition = 0
            End If
        End Get
    End Property


    'power level of selected laser channel (0-7)
    Public Property Power() As Single
        Get
            Dim sRes As String
            Dim iPowerState As Short

            Try
                If m_bIOEnabled Then
                    m_oIODriver.WriteIO(":SOURce:POWer?")
                    m_oIODriver.ReadIO(sRes, 80)
                    m_Power = Val(sRes)
                    Power = m_Power
                Else
                    Power = m_Power
                End If
            Catch ex As Exception
                Throw ex
            End Try
        End Get
        Set(ByVal Value As Single)
            Dim sRes As String

            Try
                ' The value is cached before the write, so the demo getter sees it even if the
                ' write throws.
                m_Power = Value
                If m_bIOEnabled Then
                    ' Value.ToString uses the current culture, so the decimal separator in the
                    ' command follows the machine's regional settings.
                    m_oIODriver.WriteIO(":SOURce:POWer " & Value.ToString & " DBM;*OPC?")
                    m_oIODriver.ReadIO(sRes, 20)
                End If
            Catch ex As Exception
                Throw ex
            End Try
        End Set
    End Property

    Public Property DeviceName() As String '...your device name, use engineering name since it cannot change
        Get
            DeviceName = m_sDeviceName
        End Get
        Set(ByVal Value As String)
            m_sDeviceName = Value
        End Set
    End Property

    Public Property DeviceType() As String 'insert your device type here - used for settings file (INI file)
        Get
            DeviceType = m_sDeviceType 'do not change
        End Get
        Set(ByVal Value As String)
            m_sDeviceType = Value 'do not change
        End Set
    End Property

    Public ReadOnly Property Address() As String
        Get
            Address = m_sAddress   '...the instrument Hpib address, used for settings file (INI file)
        End Get
    End Property

    Public Property HasBeenSetup() As Boolean
        Get
            HasBeenSetup = m_bHasBeenSetup  'do not change
        End Get

        'files and instruments when setup must be queried to determine if setup is required
        'the layer 2 User interface, sets this false when changing instruments of when closing files
        'when setup is requested this variable is cleared
        Set(ByVal Value As Boolean)
            m_bHasBeenSetup = Value  'do not change
        End Set
    End Property

    Public ReadOnly Property IOEnabled() As Boolean
        Get
            IOEnabled = m_bIOEnabled    'false if communication is not enabled (demo mode)
        End Get
    End Property

    Public ReadOnly Property IODriver()
        Get
            Return m_oIODriver  '...the internal io driver object - make it private to this layer
        End Get
    End Property

    Public ReadOnly Property iSweepState() As Short
        Get
            Dim sRes As String

            If m_bIOEnabled Then
                sRes = Space(80)
                m_oIODriver.WriteIO("SOUR:CHAN1:WAV:SWE:STATe?")
                m_oIODriver.ReadIO(sRes, 80)

                ' Demo mode returns 0. A non-numeric reply makes CShort throw
                ' InvalidCastException.
                iSweepState = CShort(sRes)
            End If
        End Get
    End Property

    Public Property Display() As Boolean
        'displayed = true/false
        Get
            Dim sRes As String
            Try
                If m_bIOEnabled Then
                    m_oIODriver.WriteIO("DISP:ENABLE?")
                    m_oIODriver.ReadIO(sRes, 10)
                    Display = Not (CSng(Val(sRes)) = 0)
                Else
                    ' In demo mode Display and OutputState share m_OutputState, so setting one
                    ' changes what the other reads back.
                    Display = m_OutputState
                End If
            Catch ex As Exception
                Throw ex
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Dim sRcv As String

            sRcv = Space(50)
            Try
                If m_bIOEnabled Then
                    If Value Then
                        m_oIODriver.WriteIO("DISP:ENABLE 1;*OPC?")
                    Else
                        m_oIODriver.WriteIO("DISP:ENABLE 0;*OPC?")
                    End If
                    ' Check that instrument finished command
                    m_oIODriver.ReadIO(sRcv, sRcv.Length)
                End If
                m_OutputState = Value
            Catch ex As Exception
                Throw ex
            End Try
        End Set
    End Property

    Public Property timeout() As Integer 'read only, you add device specific variables to store current instrument settings
        Get
            timeout = m_lTimeout    'store timeout internally
        End Get
        Set(ByVal Value As Integer)
            m_lTimeout = Value  'store timeout internally
            ' The value is stored before the driver call, so the cached timeout changes even in
            ' demo mode or when the call fails.
            Try
                If m_bIOEnabled Then
                    m_oIODriver.SetSessionTimeout(Value)    'set timeout in driver object
                End If
            Catch ex As ODA_VISAException
                Throw New ODA_VISAException(ex.Number, ex.Message)
            Catch sysEx As System.Exception
                Throw New System.Exception(sysEx.ToString)
            End Try
        End Set
    End Property

    Public Property OutputState() As Boolean
        Get
            Dim sRes As String
            Try
                If m_bIOEnabled Then
                    m_oIODriver.WriteIO("OUTPut:STATe?")
                    m_oIODriver.ReadIO(sRes, 10)
                    OutputState = Not (CSng(Val(sRes)) = 0)
                Else
                    OutputState = m_OutputState
                End If
            Catch ex As Exception
                Throw ex
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Dim sRes As String

            Try
                If m_bIOEnabled Then
                    If Value = True Then
                        m_oIODriver.WriteIO("OUTPut:STATe 1;*OPC?")
                        m_oIODriver.ReadIO(sRes, 20)
                    Else
                        m_oIODriver.WriteIO("OUTPut:STATe 0;*OPC?")
                        m_oIODriver.ReadIO(sRes, 20)
                    End If
                End If
                m_OutputState = Value
            Catch ex As Exception
                Throw ex
            End Try
        End Set
    End Property

#Region " Thread Protection "
    ''' <summary>
    ''' The state is Shared, so there is one owner at a time across all instances, guarded by a lock
    ''' on the type. Acquire succeeds when the protection is free or already held by sObjectID.
    ''' There is no count, so one release frees it however often it was acquired. Returns True only
    ''' for a successful acquire, or for eRead while held.
    ''' </summary>
    Public Function ThreadProtection(ByVal sObjectID As String, ByVal eMode As eThreadProtection) As Boolean
        SyncLock (GetType(instAg816x))
            ThreadProtection = False

            Select Case eMode
                Case eThreadProtection.eRead
                    ThreadProtection = m_ThreadProtection
                Case eThreadProtection.eAcquire
                    If m_ThreadProtection = False Or m_ProtectionOwner = sObjectID Then ' acquire thread protection
                        m_ThreadProtection = True
                        m_ProtectionOwner = sObjectID
                        ThreadProtection = True
                    End If
                Case eThreadProtection.eRelease
                    ' A release by anyone other than the owner is ignored and returns False.
                    If m_ProtectionOwner = sObjectID Then
                        m_ThreadProtection = False
                        m_ProtectionOwner = ""
                    End If
                ' ePreset lands here and clears ownership whoever the caller is.
                Case Else
                    m_ThreadProtection = False
                    m_ProtectionOwner = ""
            End Select
        End SyncLock
    End Function
#End Region

    Public Sub MLL_Enable(ByVal bEnable As Boolean)
        Dim sRes As String

        If m_bIOEnabled Then
            sRes = Space(50)
            If bEnable Then
                m_oIODriver.WriteIO("spec:pass:run 'MICROLAMBDALOGGING_ON';*OPC?")
            Else
                m_oIODriver.WriteIO("spec:pass:run 'MICROLAMBDALOGGING_OFF';*OPC?")
            End If
            m_oIODriver.ReadIO(sRes, sRes.Length)
        End If
    End Sub

    Public Sub MLL_EnableSweepSpeeds(ByVal bEnable As Boolean)
        Dim sRes As String

        If m_bIOEnabled Then
            sRes = Space(50)
            If bEnable Then
                m_oIODriver.WriteIO("spec:pass:run 'ALL_SWEEP_SPEEDS_ON';*OPC?")
            Else
                m_oIODriver.WriteIO("spec:pass:run 'ALL_SWEEP_SPEEDS_OFF';*OPC?")
            End If
            m_oIODriver.ReadIO(sRes, sRes.Length)
        End If
    End Sub

    Public Property MLL_VTrigStep() As Double
        Get
            Dim sRes As String
            If m_bIOEnabled Then
                sRes = Space(100)
                m_oIODriver.WriteIO("spec:pass:run? 'SW_VTRIG_STEP_GET'")
                m_oIODriver.ReadIO(sRes, sRes.Length)
                ' The reply is a quoted string, so the double quotes are trimmed before Val. Demo
                ' mode returns 0, and the setter sends without waiting for completion.
                MLL_VTrigStep = Val(sRes.Trim(Chr(34)))
            End If
        End Get
        Set(ByVal Value As Double)
            If m_bIOEnabled Then
                m_oIODriver.WriteIO("spec:pass:run 'SW_VTRIG_STEP_SET " & Value.ToString & "'")
            End If
        End Set
    End Property

    Public Property MLL_SampleTime() As Double
        Get
            Dim sRes As String

            If m_bIOEnabled Then
                sRes = Space(100)
                m_oIODriver.WriteIO("spec:pass:run? 'SW_SAMPLE_TIME_GET'")
                m_oIODriver.ReadIO(sRes, sRes.Length)
                MLL_SampleTime = Val(sRes.Trim(Chr(34)))
            End If
        End Get
        Set(ByVal Value As Double)
            If m_bIOEnabled Then
                m_oIODriver.WriteIO("spec:pass:run 'SW_SAMPLE_TIME_SET " & Value.ToString & "'")
            End If
        End Set
    End Property

    Public ReadOnly Property MLL_GetVTrigNum() As Integer
        Get
            Dim sRes As String

            If m_bIOEnabled Then
                sRes = Space(100)
                m_oIODriver.WriteIO("spec:pass:run? 'SW_VTRIG_NUM_GET'")
                m_oIODriver.ReadIO(sRes, sRes.Length)
                MLL_GetVTrigNum = Val(sRes.Trim(Chr(34)))
            End If
        End Get
    End Property

    Public ReadOnly Property MLL_GetSweepSpeed() As Double
        Get
            Dim sRes As String

            If m_bIOEnabled Then
                sRes = Space(100)
                m_oIODriver.WriteIO("spec:pass:run? 'SW_SPEED'")
                m_oIODriver.ReadIO(sRes, sRes.Length)
                ' The reply is in m/s, and 10^9 converts it to nm/s, e.g. 4E-08 becomes 40.
                MLL_GetSweepSpeed = Val(sRes.Trim(Chr(34))) * 1000000000
            End If
        End Get
    End Property

    Public ReadOnly Property MLL_GetSWFlag() As Integer
        Get
            Dim sRes As String

            If m_bIOEnabled Then
                sRes = Space(100)
                m_oIODriver.WriteIO("spec:pass:run? 'SW_FLAG'")
                m_oIODriver.ReadIO(sRes, sRes.Length)
                MLL_GetSWFlag = Val(sRes.Trim(Chr(34)))
            End If
        End Get
    End Property

    'this property should not be here and we do not want to place it on the GUI
    Friend Sub LZ_GetInfo(ByRef dLZ_TimeRemaining As Double, ByRef dLZ_Window As Double)
        Dim dNow As Double
        Try
            ' An OLE Automation date counts days, so multiplying by 86400 gives seconds; half a
            ' day adds 43200. This seconds value is the time base passed to LZP_Add.
            dNow = Now.ToOADate * 86400
            If m_bIOEnabled Then
                ' Each of the three properties sends its own query, evaluated left to right: last,
                ' current, difference. Example: last 25.0, current 24.5, delta 2.0 gives 1 - 0.25
                ' = 0.75. A delta of 0 yields Infinity or NaN, because Double division does not
                ' throw. In demo mode the cached window is reused.
                m_LZ_Window = 1 - ((LZ_LastTemp - LZ_CurrentTemp) / LZ_Delta)
            End If
            dLZ_Window = m_LZ_Window
            ' LZP_Add is called in demo mode as well. The remaining time comes back through its
            ' ByRef argument and is cached for LZ_TimeRemaining.
            LZP_Add(dNow, dLZ_Window, m_LZ_TimeRemaining)
            dLZ_TimeRemaining = m_LZ_TimeRemaining
        Catch exIO As ODA_VISAException
            Throw New ODA_VISAException(exIO.Number, exIO.Message)
        Catch exOda As ODA_Exception
            Throw New ODA_Exception(exOda.Number, exOda.Message)
        Catch exTh As ThreadAbortException
        Catch exAll As Exception
            ' The new exception carries the message of exAll and the inner exception of exAll, not
            ' exAll itself.
            Throw New ApplicationException(exAll.Message, exAll.InnerException)
        End Try
    End Sub

    'device clear- clears input and output buffers, must be followed by cls
    Public Sub DeviceClear()
        If m_bIOEnabled Then
            m_oIODriver.DeviceClear()
        End If
    End Sub

    'clears the device- clears error bits and queue, command does not resonse so cls; opc?
    Public Sub CLS(Optional ByVal bFlagsOnly As Boolean = False)
        Try
            If m_bIOEnabled Then
                If bFlagsOnly Then
                    m_oIODriver.ClearProgressFlags()
                Else
                    m_oIODriver.CLS()
                End If
            End If
        Catch ex As ODA_VISAException
            Throw New ODA_VISAException(ex.Number, ex.Message)
        Catch sysEx As System.Exception
            Throw New System.Exception(sysEx.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Starts the auto-zero without waiting for it. The DLL history and the remaining time are
    ''' reset first. Device clear and *CLS then empty the buffers and status, so the *OPC below is
    ''' the only completion event pending. m_Busy stays True until Reg_STB reads nonzero or Reg_ESE
    ''' is read.
    ''' </summary>
    Friend Sub LZ_PerformAuto()
        Try
            If m_bIOEnabled Then
                LZP_Clear()
                m_LZ_TimeRemaining = 0
                m_oIODriver.DeviceClear()
                m_oIODriver.CLS()
                ' *OPC without a query sets the operation-complete bit when the auto-zero ends.
                ' With the *ESE mask set in Init, that bit reaches the status byte that Reg_STB
                ' polls.
                m_oIODriver.WriteIO("WAV:CORR:ZERO:AUTO;*OPC")
                m_Busy = True
            End If
        Catch exA As Exception
            Throw exA
        End Try
    End Sub

    'detect instrument using this address, false if no detection,  May throw an error if required or no error if not present
    Public Function DetectInstrument() As Boolean
        Dim sInstList As String
        Dim Res As Boolean
        Try
            If m_bIOEnabled Then
                ' Lists the GPIB resources that begin with the address. InStr returns a position,
                ' so any nonzero result counts as found.
                sInstList = m_oIODriver.FindGPIBResources(m_sAddress & ("?*"))
                If InStr(sInstList, m_sAddress) Then
                    Res = True
                    m_Detected = True
                Else
                    Res = False
                    m_Detected = False
                End If
            Else
                ' Demo mode always reports the instrument as detected.
                Res = True
                m_Detected = True
            End If
        Catch ex As ODA_VISAException
            Res = False
            m_Detected = False
            ' The VISA status &HBFFF0011 is treated as not present and returns False without an
            ' error. Other VISA errors are rethrown.
            If ex.Number <> &HBFFF0011 Then Throw New ODA_VISAException(ex.Number, ex.Message)
        Catch sysEx As System.Exception
            Res = False
            m_Detected = False
            ' For general exceptions the status is searched for in the message text. The literal
            ' is a negative Integer, so the text searched for is its signed decimal form, not hex.
            If sysEx.Message.IndexOf(&HBFFF0011.ToString) = -1 Then Throw New System.Exception(sysEx.ToString)
        End Try
        DetectInstrument = Res
    End Function

    ''' <summary>
    ''' Calls m_oIODriver.Setup only while HasBeenSetup is False. Setting HasBeenSetup to False
    ''' makes the next Init run Setup again.
    ''' </summary>
    Private Sub SetupDriver()
        Try
            If m_bIOEnabled And Not m_bHasBeenSetup Then

                m_oIODriver.Setup()
                m_bHasBeenSetup = True
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Sub CleanUp()
        'called at exit, use to cleanup or release resources as required
        m_bIOEnabled = False
        ' When constructed with EnableTLS False, m_oIODriver is Nothing and there is nothing to release.
        If Not m_oIODriver Is Nothing Then m_oIODriver.CleanUp()
        m_bHasBeenSetup = False

    End Sub

    ''' <summary>
    ''' Reads the text after the last ",V" up to the last "(", or to the end if none follows, and
    ''' compares it as a number. Example: ",V4.52(12.34)" yields 4.52. An IDN without ",V" returns
    ''' False. Val stops at the first non-numeric character, and an empty version reads as 0.
    ''' </summary>
    Private Function VerifyFirmwareRevision(ByVal sIDN As String, ByVal dSupportedFirmware As Double) As Boolean
        '-----------------------------------------------------------------------
        ' Purpose   : Verify that instrument does not have too old firmware
        ' Inputs    : dSupportedFirmware (Double) The minimum firmware version required
        ' Returns   : True if firmware version is OK
        '-----------------------------------------------------------------------
        Dim iVersionStart As Integer
        Dim iVersionStop As Integer
        Dim iVersionWidth As Integer
        Dim sFirmware As String
        Dim bOK As Boolean
        Dim bResult As Boolean

        Try
            If m_bIOEnabled Then

                ' Initialize results
                bOK = False

                ' Find location of firmware version
                iVersionStart = sIDN.LastIndexOf(",V")

                ' If revision is referenced
                If iVersionStart > -1 Then

                    ' Mark beginning of firmware revision
                    iVersionStart = iVersionStart + 2
                    iVersionStop = sIDN.LastIndexOf("(")

                    ' If "(" is absent, or appears before the version, the version runs to the end
                    ' of the string.
                    If iVersionStop < iVersionStart Then
                        iVersionStop = sIDN.Length
                    End If

                    ' Get width of version
                    iVersionWidth = iVersionStop - iVersionStart

                    If iVersionWidth > -1 Then

                        ' Get firmware revision
                        sFirmware = sIDN.Substring(iVersionStart, iVersionWidth)
                        ' Check if instrument has new enough firmware version
                        If Val(sFirmware) >= dSupportedFirmware Then
                            bOK = True
                        End If
                    End If
                End If

                'return version result
                bResult = bOK

            Else
                'when iostate = false, ignore fw check
                bResult = True
            End If
        Catch ex As Exception
            bResult = False
            Throw ex
        End Try

        VerifyFirmwareRevision = bResult
    End Function

    Public Function VerifyMainFrameIDN(ByVal sSupportedMainFrames() As String, ByVal dSupportedFirmware As Double, Optional ByRef sFailInfo As String = "") As Boolean
        Dim bDoNotCheck As Boolean
        Dim bResult As Boolean
        Dim iMainFrameIndex As Integer
        Dim iMainFrameFound As Integer
        Dim instrID As String

        Try

            If m_bIOEnabled Then
                'get id string 
                instrID = GetMainFrameIDN()

                'convert to upper case
                instrID = instrID.ToUpper

                'if no error, dont check
                If instrID.Length < 1 Then
                    bDoNotCheck = True
                    Throw New Exception("Instrument mainframe did not respond to IDN!")
                End If

                '########### CHECK IF MAIN FRAME SUPPORTED #######
                ' Initialize parameters
                bResult = False
                ' Entries are matched as substrings of the upper-cased IDN, so they must be
                ' upper-case. An empty array reports the mainframe unsupported.
                For iMainFrameIndex = 0 To sSupportedMainFrames.GetUpperBound(0)
                    'look for main frame string in IDN
                    iMainFrameFound = instrID.IndexOf(sSupportedMainFrames(iMainFrameIndex))
                    If iMainFrameFound > -1 Then
                        bResult = True
                        Exit For
                    End If
                Next 'check next mainframe if not found

                If Not bResult Then
                    bDoNotCheck = True
                    Throw New Exception("Instrument Mainframe is not supported!")
                End If

                '########### CHECK FIRMWARE TO MAKE SURE THAT IT IS UP-TO-DATE ########
                bResult = False
                'parse format E8241A USx,Bx,Ax.xx,Vxx.xx(xx.xx.xx)
                'locate the substring ",V" if it exists then exmamine the next two characters
                'upto the character "(" and convert remaining string to a double for comparison

                bResult = VerifyFirmwareRevision(instrID, dSupportedFirmware)

                If Not bResult Then
                    bDoNotCheck = True
                    Throw New Exception("Instrument Mainframe firmware needs to be at least version " & dSupportedFirmware.ToString)
                End If

            End If
            ' In demo mode the checks are skipped and the result is True.
            sFailInfo = ""
            VerifyMainFrameIDN = True

        Catch ex As Exception
            VerifyMainFrameIDN = False
            ' bDoNotCheck marks the expected failures above, which return False with a message.
            ' Any other exception, such as an I/O error, is rethrown.
            If bDoNotCheck Then
                sFailInfo = ex.Message
            Else
                Throw ex
            End If
        End Try
    End Function

    Public Function VerifyModuleIDN(ByVal sSupportedModules() As String, ByVal dSupportedFirmware As Double, Optional ByRef sFailInfo As String = "") As Boolean
        Dim bDoNotCheck As Boolean
        Dim bResult As Boolean
        Dim iModuleIndex As Integer
        Dim iModuleFound As Integer
        Dim instrID As String

        Try

            If m_bIOEnabled Then
                'get id string 
                instrID = GetModuleIDN()

                'convert to upper case
                instrID = instrID.ToUpper

                'if no error, dont check
                If instrID.Length < 1 Then

                    bDoNotCheck = True
                    Throw New Exception("Instrument Module did not respond to IDN!")
                End If

                '########### CHECK IF MAIN FRAME SUPPORTED #######
                ' Initialize parameters
                bResult = False
                ' Entries are matched as substrings of the upper-cased IDN, so they must be
                ' upper-case to match. An empty array matches nothing and reports the module
                ' unsupported.
                For iModuleIndex = 0 To sSupportedModules.GetUpperBound(0)
                    'look for module string in IDN
                    iModuleFound = instrID.IndexOf(sSupportedModules(iModuleIndex))
                    If iModuleFound > -1 Then
                        bResult = True
                        m_ModuleIDN = instrID
                        ' The wavelength limits follow the first supported entry that matches. A
                        ' module that matches none of these three models keeps its earlier limits.
                        ' m_ModuleIDN changes only on a match, and the demo-mode limits are read
                        ' from it.
                        If m_ModuleIDN.IndexOf("81640") <> -1 Then
                            'upper wavelength module
                            m_Min_Wavelength = 1510
                            m_Max_Wavelength = 1640
                        ElseIf m_ModuleIDN.IndexOf("81680") <> -1 Then
                            'lower wavelength module
                            m_Min_Wavelength = 1460
                            m_Max_Wavelength = 1580
                        ElseIf m_ModuleIDN.IndexOf("81480") <> -1 Then
                            'double dense module
                            m_Min_Wavelength = 1370
                            m_Max_Wavelength = 1480
                        End If 'other modules (if any)
                        Exit For
                    End If
                Next 'check next module if not found

                If Not bResult Then
                    bDoNotCheck = True
                    Throw New Exception("Module is not supported!")
                End If

                '########### CHECK FIRMWARE TO MAKE SURE THAT IT IS UP-TO-DATE ########
                bResult = VerifyFirmwareRevision(instrID, dSupportedFirmware)

                If Not bResult Then
                    bDoNotCheck = True
                    Throw New Exception("Instrument Module firmware needs to be at least version " & dSupportedFirmware.ToString)
                End If

            End If
            sFailInfo = ""
            VerifyModuleIDN = True

        Catch ex As Exception
            VerifyModuleIDN = False
            If bDoNotCheck Then
                sFailInfo = ex.Message
            Else
                Throw ex
            End If
        End Try
    End Function

    Public Function GetWavelength() As Double
        Dim sRes As String

        If m_bIOEnabled Then
            m_oIODriver.WriteIO(":SOURce:WAVElength?")
            m_oIODriver.ReadIO(sRes, 100)
            ' The reply is in metres and is converted to nm. Demo mode returns 0.
            GetWavelength = Val(sRes) * (10 ^ 9)
        End If
    End Function

    Public Function GetMainFrameIDN() As String
        Dim sRes As String

        If m_bIOEnabled Then
            m_oIODriver.WriteIO("*IDN?")
            m_oIODriver.ReadIO(sRes, 100)
            GetMainFrameIDN = sRes
        End If
    End Function

    ''' <summary>
    ''' The default iSlot of 0 queries SLOT0. Demo mode returns Nothing.
    ''' </summary>
    Public Function GetModuleIDN(Optional ByVal iSlot As Integer = 0) As String
        Dim sRes As String

        If m_bIOEnabled Then
            m_oIODriver.WriteIO("SLOT" & iSlot.ToString & ":IDN?")
            m_oIODriver.ReadIO(sRes, 100)
            GetModuleIDN = sRes
        End If
    End Function


    Public Sub Init()
        Dim sRcv As String
        Dim iResult As Integer

        ' Allocate buffers
        sRcv = Space(100)

        Try

            If m_bIOEnabled Then
                SetupDriver()
                ' iResult counts the steps completed and is appended to any error message. For
                ' example, 3 means the failure came after *CLS, while setting the power unit.
                iResult = 1

                ' Only the shared flag is cleared; m_ProtectionOwner keeps its value. Because
                ' eAcquire accepts a clear flag, any caller can acquire afterwards.
                m_ThreadProtection = False 'each new laser clears thread protection

                ' Reset the laser
                m_oIODriver.WriteIO("*RST;*OPC?")
                ' Each *OPC? reply is read, so the next command is sent only after the previous
                ' one has completed.
                m_oIODriver.ReadIO(sRcv, sRcv.Length)
                iResult = 2

                'clear status
                m_oIODriver.WriteIO("*CLS;*OPC?")
                m_oIODriver.ReadIO(sRcv, sRcv.Length)
                iResult = 3

                'set units to dbm
                m_oIODriver.WriteIO(":SOURce:POWer:UNIT DBM;*OPC?")
                m_oIODriver.ReadIO(sRcv, sRcv.Length)
                iResult = 4

                'set status
                'bit 7-7 device dependent 2^7 = 128
                'bit 6-6 user request 2^6=64
                'bit 5-5 command error 2^5=32
                'bit 4-4 execution error 2^4=16
                'bit 3-3 device dependent 2^3 = 8
                'bit 2-2 query error 2^2 = 4
                'bit 1-1 not used
                'bit 0-0 operation complete 2^0 = 1
                m_oIODriver.WriteIO("*ESE 181")

                ' 181 = 128 + 32 + 16 + 4 + 1, which enables bits 7, 5, 4, 2 and 0 from the list
                ' above. This write and the path write below have no *OPC?, so nothing is read
                ' back for them.
                iResult = 5

                'initialize default setup, set output path to high (continuous)
                m_oIODriver.WriteIO("output:path high")
                iResult = 6

                ' Goes through the Lock setter, which sends m_Password with the unlock command and
                ' waits for *OPC?.
                Lock = False 'remove lock
                iResult = 7
            End If

        Catch ex As ODA_VISAException
            Throw New ODA_VISAException(ex.Number, ex.Message & ControlChars.CrLf & iResult.ToString)
        Catch sysEx As System.Exception
            Throw New System.Exception(sysEx.ToString & ControlChars.CrLf & iResult.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Sends *TST? without reading the reply, which is left for GetSelfTestResult to read.
    ''' </summary>
    Public Function selftest(Optional ByRef sSelftestErrMsg = Nothing) As Boolean
        If m_bIOEnabled Then
            m_oIODriver.WriteIO("*TST?")
            'we don't wait since we have to poll and time out will happen
            'We locate our InternalInstrumentStatusFunction message parsing here and return our response as to decode
        End If
    End Function

    Public Function GetSelfTestResult(Optional ByRef sSelftestErrMsg = Nothing) As Boolean 'query results of self test
        Dim sRes As String
        Dim iSelfTestStatus As Short

        If m_bIOEnabled Then

            m_oIODriver.DevicePoll(&H10, 30, Nothing, &H10)
            m_oIODriver.ReadIO(sRes, 3)
            'we can add code her to handle various error cases
            'error ID messages are different between device implementations
            'the only thing for sure is that 0 = no error so we return 
            'a true if the selftest result returned n=0.  However, we can
            'add the error meeasage and error code to our SelfTestErrorMessageFunction
            iSelfTestStatus = CType(Val(sRes), Short)
            ' Only a result of 1 reports failure. A 0, any other number, or an unparsable reply
            ' returns True.
            If iSelfTestStatus = 1 Then
                GetSelfTestResult = False
            Else
                GetSelfTestResult = True
            End If
        Else
            GetSelfTestResult = True
        End If
    End Function

    Public Function GetMaxPowerForRange(ByVal dStartWL As Double, ByVal dStopWL As Double, Optional ByVal dSweepSpeed As Double = 40) As Double
        Dim sRes As String
        Dim iLength As Integer
        sRes = Space(50)
        ' Demo mode returns 2.0 directly, without the dBm conversion applied to instrument
        ' replies.
        If Not (m_bIOEnabled) Then
            GetMaxPowerForRange = 2.0 '2 milliwatts
            Exit Function
        End If

        Try
            ' The sweep speed is set before the query and stays at dSweepSpeed after return.
            SetSweepSpeed(CSng(dSweepSpeed))
            m_oIODriver.WriteIO("wav:swe:pmax? " & dStartWL.ToString & "nm," & dStopWL.ToString & "nm")
            m_oIODriver.ReadIO(sRes, sRes.Length)
            ' Cuts the reply after the first line feed, which drops the padding from the 50-space
            ' buffer. The CR/LF left at the end is trimmed before Val.
            iLength = InStr(sRes, Chr(10))
            If iLength Then
                sRes = Strings.Left(sRes, iLength)
            End If
            ' Converts a reply in watts to dBm as 30 + 10*log10(W). Subtracting 0.005 before
            ' rounding to 2 places rounds down to the hundredth: 0.002 W is 3.0103 dBm and becomes
            ' 3.01, and 0.00201 W is 3.0320 and becomes 3.03. A zero or non-numeric reply makes
            ' Val return 0, and the result is negative infinity.
            GetMaxPowerForRange = Math.Round(30.0 + (10.0 * Math.Log10(Val(sRes.Trim(Chr(13), Chr(10))))) - 0.005, 2)
        Catch exIO As ODA_VISAException
            Throw exIO
        Catch ex As Exception
            Throw ex
        End Try

    End Function


    Public Sub GetSweepMaxPowerAndWavelengths(ByVal SwpSpeed As Double, ByRef MaxPwrHigh As Double, ByRef MaxPwrLowSSE As Double, ByRef MinWL As Double, ByRef MaxWL As Double)
        Dim sRes As String
        Dim WLMidRange As Double
        Dim NewMaxPwrHigh As Double
        ' In demo mode the limits come from m_ModuleIDN. If it matches none of the three models,
        ' MinWL and MaxWL keep the values passed in and are stored as they are. The MaxPwr outputs
        ' are left untouched; only the cached maxima are set to -5 and -10.
        If Not (m_bIOEnabled) Then
            '7/1/2009 - changed the default wavelength response to the WL mid of the module connected
            'Instead of assuming an upper wave length module, we will look for a substring "81640", "81680", "81480"
            'and set the min/max wavelengths to the appropriate values while in demo mode
            'levels will be -5 and -10 (high and low sse)
            If m_ModuleIDN.IndexOf("81640") <> -1 Then
                'upper wavelength module
                MinWL = 1510
                MaxWL = 1640
            ElseIf m_ModuleIDN.IndexOf("81680") <> -1 Then
                'lower wavelength module
                MinWL = 1460
                MaxWL = 1580
            ElseIf m_ModuleIDN.IndexOf("81480") <> -1 Then
                'double dense module
                MinWL = 1370
                MaxWL = 1480
            End If
            m_Min_Wavelength = MinWL
            m_Max_Wavelength = MaxWL
            m_Max_Power_High = -5
            m_Max_Power_LowSSE = -10
            Exit Sub
        End If

        Try
            ' Logging, all sweep speeds, continuous mode, the speed and the high path stay set
            ' after return.
            MLL_Enable(True)
            MLL_EnableSweepSpeeds(True)
            SetSweepMode("cont")
            SetSweepSpeed(CSng(SwpSpeed))
            SetOutputPath(eOutputPath.eHigh)

            m_oIODriver.WriteIO("WAV:SWE:STAR? MIN")
            m_oIODriver.ReadIO(sRes, 80)
            ' Replies are in metres, and 10^9 converts them to nm, e.g. 1.51E-06 becomes 1510. Val
            ' always reads a period as the decimal point, whatever the culture.
            MinWL = Val(sRes) * (10 ^ 9)

            m_oIODriver.WriteIO("WAV:SWE:STOP? MAX")
            m_oIODriver.ReadIO(sRes, 80)
            MaxWL = Val(sRes) * (10 ^ 9)

            WLMidRange = (MinWL + MaxWL) / 2.0

            'We need to do the subroutine just to get the right wavelengths.
            'We do need to to that.  The wavelength setting only
            'needs to be done once, however.
            Do
                ' GetMaxPowerForRange sets the sweep speed to 40 nm/s, so after this loop the
                ' speed is 40, not SwpSpeed. A reading above 20 dBm narrows the range by 0.010 nm
                ' at each end and retries. The loop ends on a reading of 20 dBm or less, or when
                ' MinWL reaches WLMidRange.
                NewMaxPwrHigh = GetMaxPowerForRange(MinWL, MaxWL, 40)
                If NewMaxPwrHigh > 20.0 Then
                    MinWL = MinWL + 0.010
                    MaxWL = MaxWL - 0.010
                    If MinWL >= WLMidRange Then
                        Exit Do
                    End If
                Else
                    ' The low-SSE maximum is measured over the same narrowed range, and the path
                    ' is then set back to high. If the loop ends at the midpoint instead,
                    ' MaxPwrHigh and MaxPwrLowSSE keep the values the caller passed in.
                    MaxPwrHigh = NewMaxPwrHigh
                    SetOutputPath(eOutputPath.eLowSSE)
                    MaxPwrLowSSE = GetMaxPowerForRange(MinWL, MaxWL, 40)
                    SetOutputPath(eOutputPath.eHigh)
                    Exit Do
                End If
            Loop

            ' The stored limits sit MLL_SWP_OFFSET plus 0.5 nm inside the sweep range, rounded to
            ' whole nm with half-to-even rounding. MinWL 1510.0 gives 1510.75, stored as 1511.
            ' MaxWL 1640.0 gives 1639.25, stored as 1639. MinWL 1509.75 gives 1510.5, stored as
            ' 1510.
            m_Min_Wavelength = Math.Round(MinWL + MLL_SWP_OFFSET + 0.5)
            m_Max_Wavelength = Math.Round(MaxWL - MLL_SWP_OFFSET - 0.5)
            m_Max_Power_High = MaxPwrHigh
            m_Max_Power_LowSSE = MaxPwrLowSSE
        Catch exIO As ODA_VISAException
            Throw exIO
        End Try

    End Sub


    Public Sub GetMinMaxWavelengths(ByRef MinWL As Double, ByRef MaxWL As Double)
        Dim sRes As String

        If Not (m_bIOEnabled) Then
            '7/1/2009 - changed the default wavelength response to the WL mid of the module connected
            'Instead of assuming an upper wave length module, we will look for a substring "81640", "81680", "81480"
            'and set the min/max wavelengths to the appropriate values while in demo mode
            If m_ModuleIDN.IndexOf("81640") <> -1 Then
                'upper wavelength module
                MinWL = 1510
                MaxWL = 1640
            ElseIf m_ModuleIDN.IndexOf("81680") <> -1 Then
                'lower wavelength module
                MinWL = 1460
                MaxWL = 1580
            ElseIf m_ModuleIDN.IndexOf("81480") <> -1 Then
                'double dense module
                MinWL = 1370
                MaxWL = 1480
            End If
            m_Min_Wavelength = MinWL
            m_Max_Wavelength = MaxWL
            Exit Sub
        End If

        Try
            m_oIODriver.WriteIO("WAV:SWE:STAR? MIN")
            m_oIODriver.ReadIO(sRes, 80)
            m_Min_Wavelength = Val(sRes) * (10 ^ 9)
            MinWL = m_Min_Wavelength

            m_oIODriver.WriteIO("WAV:SWE:STOP? MAX")
            m_oIODriver.ReadIO(sRes, 80)
            m_Max_Wavelength = Val(sRes) * (10 ^ 9)
            MaxWL = m_Max_Wavelength

        Catch ex As ODA_VISAException
            Throw ex
        End Try
    End Sub


    Public Sub SetPowerLevel(ByVal fValue As Single)
        Power = fValue
    End Sub

    Public Sub SetWavelength(ByVal fValue As Double, Optional ByVal bUseOPC As Boolean = False)
        ' Set the active laser wavelength to new settings
        Dim sCommand As String = ""

        If m_bIOEnabled Then
            ' With bUseOPC, status is cleared first and *OPC is appended, so completion shows
            ' later in the status byte instead of blocking here. Without it, the call returns
            ' without waiting for the move to complete.
            If bUseOPC Then
                m_oIODriver.CLS()
                sCommand = ";*OPC"
            End If
            m_oIODriver.WriteIO(":SOURce:WAVElength " & fValue.ToString & "NM" & sCommand)
        End If
    End Sub

    Public Sub SetDwellTime(ByVal fValue As Single)
        '-----------------------------------------------------------------------
        ' Purpose   : Sets the laser dwell time
        ' Inputs    : Dwell Time in Seconds
        '-----------------------------------------------------------------------
        If m_bIOEnabled Then
            m_oIODriver.WriteIO(":SOURce:WAVElength:SWEep:DWELl " & fValue.ToString & "S")
        End If
    End Sub

    ''' <summary>
    ''' There is no m_bIOEnabled check, so this needs a live driver.
    ''' </summary>
    Public Sub SetSweepStepWidth(ByVal fValue As Single)
        ' Sets the laser sweep width
        m_oIODriver.WriteIO(":SOURce:CHANnel:WAVElength:SWEep:STEP:WIDTh " & fValue.ToString & "NM")
    End Sub

    Public Sub SetSweepRangeAndSpeed(ByVal dStartWL As Double, ByVal dStopWL As Double, ByVal dStepWL As Double, ByVal dSpeed As Double)
        Dim sRcv As String

        If m_bIOEnabled Then
            ' Start, stop, speed and step go out in one message, with no completion wait.
            m_oIODriver.WriteIO("wav:swe:star " & dStartWL.ToString & "nm;" & _
                                    "stop " & dStopWL.ToString & "nm;" & _
                                    "spe " & dSpeed.ToString & "nm/s;" & _
                                    "step " & dStepWL.ToString & "nm")
        End If
    End Sub

    Public Sub SetSweepCycles(ByVal iValue As Short)
        '-----------------------------------------------------------------------
        ' Purpose   : Sets the laser sweep width
        ' Inputs    : Number of Sweep Cycles
        '-----------------------------------------------------------------------
        If m_bIOEnabled Then
            m_oIODriver.WriteIO(":SOURce:WAVElength:SWEep:CYCLes " & iValue.ToString)
        End If

    End Sub

    Public Sub SetActualWavelength(ByVal fValue) 'sets wavelength using first method was not used (used on micro silica project)
        '-----------------------------------------------------------------------
        ' Purpose   : Sets the wavelength
        ' Inputs    : Wavelength
        '-----------------------------------------------------------------------
        Dim dblSetting As Double
        Try
            ' Accepts nm from 1200 to 1650, converted to metres, or metres from 1.2E-06 to
            ' 1.65E-06, sent as they are. For example, 1550 becomes 1.55E-06. Anything else
            ' throws. There is no m_bIOEnabled check.
            Select Case Val(fValue)
                Case 1200 To 1650
                    dblSetting = fValue * (10 ^ -9)
                    Exit Select
                Case 0.0000012 To 0.00000165
                    dblSetting = fValue
                    Exit Select
                Case Else
                    Throw New System.Exception("Error : wavelength out of range")

            End Select
            m_oIODriver.WriteIO("WAVEACT " & dblSetting.ToString)
        Catch ex As System.Exception
            Throw ex
        End Try
    End Sub

    Public Sub SetSweepParameter(ByVal sParam As String)
        '-----------------------------------------------------------------------
        ' Purpose   : Sets the laser sweep parameters
        ' Inputs    : Sweep parameters (START|STOP|WIDT|NSTeps)
        '-----------------------------------------------------------------------
        If m_bIOEnabled Then
            m_oIODriver.WriteIO("SOURce:CHANnel:WAVElength:SWEep:PARameter " & sParam)
        End If
    End Sub

    Public Sub SetSweepSpeed(ByVal fValue As Single)
        '-----------------------------------------------------------------------
        ' Purpose   : Sets the laser sweep speed
        ' Inputs    : Sweep Speed in nm/s
        '-----------------------------------------------------------------------
        If m_bIOEnabled Then
            m_oIODriver.WriteIO("SOURce:CHANnel:WAVElength:SWEep:SPEed " & fValue.ToString & "nm/s")
        End If
    End Sub

    Public Sub SetSweepMode(ByVal sMode As String)
        If m_bIOEnabled Then
            m_oIODriver.WriteIO("SOURce:CHANnel:WAVElength:SWEep:MODE " & sMode)
        End If
    End Sub

    Public Sub SetSweepState(ByVal sState As String)
        '-----------------------------------------------------------------------
        ' Purpose   : Sets the laser sweep state
        ' Inputs    : Sweep State (ON [1]|*OFF [0])
        '-----------------------------------------------------------------------
        Dim sRcv As String

        Try
            If m_bIOEnabled Then
                m_oIODriver.WriteIO("SOURce:CHANnel:WAVElength:SWEep:STATe " & sState & ";*OPC?")

                ' Check that instrument finished command
                sRcv = Space(20)
                m_oIODriver.ReadIO(sRcv, sRcv.Length)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Decodes an IEEE 488.2 definite-length block: "#", one digit giving how many length digits
    ''' follow, the length digits, then 4 bytes per point. Each point is a big-endian unsigned
    ''' 32-bit count, scaled by 10^-4 and offset by 1000.
    ''' </summary>
    Private Sub MLL_ConvertMiniLL(ByRef dResult() As Double, ByVal iLength As Long, ByVal sResult As String)
        'Parse the results  - this code is in IEE754.tbl on MiniLL web site

        Dim bytBinary() As Byte
        Dim strBinary As String
        Dim strSeq As String
        Dim lngLen As Long
        Dim strSeq2 As String
        Dim lngLenSeq2 As Integer
        Dim i As Long
        Dim j As Long
        Dim k As Long
        Dim lngLenData As Long
        Dim sngLastPow As Double
        Dim lngNum As Double
        Dim lngRetData As Long
        Dim UniEncode As New UnicodeEncoding
        Try

            'remainder of the string minus 2 bytes is the data we want
            strBinary = sResult
            ' The header length comes from the expected byte count, not from the reply. Example:
            ' iLength 1000 means 4000 bytes, and "4000" has 4 digits, so the header "#44000" is 6
            ' characters and the data starts at character 7.
            strSeq2 = Trim(Str(iLength * 4))
            lngLenSeq2 = Len(strSeq2) + 2
            lngLenData = 4 * iLength

            strSeq = Mid$(sResult, 2, lngLenSeq2 - 1)
            sResult = Mid$(sResult, lngLenSeq2 + 1)

            ReDim bytBinary(lngLenData - 1)
            ' The reply string is taken as one character per received byte. Re-encoding from
            ' UTF-16 to Latin-1, a single-byte encoding, turns each character back into the byte
            ' that was sent. This array replaces the one allocated by the ReDim above.
            bytBinary = System.Text.Encoding.BigEndianUnicode.GetBytes(sResult)
            bytBinary = System.Text.Encoding.Convert(Encoding.BigEndianUnicode, Encoding.GetEncoding(28591), bytBinary)

            ' Any failure, such as a reply with fewer than iLength points, is swallowed by the
            ' empty Catch. Entries not yet decoded keep what they held, and MLL_GetPoints passes a
            ' zero-filled array.
            For i = 0 To (iLength - 1)
                sngLastPow = 1.0#
                lngNum = 0.0#
                j = 4 * i
                ' Example: bytes 00 53 F6 6C give 83*65536 + 246*256 + 108 = 5,502,572. Times
                ' 10^-4 plus 1000, that is 1550.2572.
                lngNum = lngNum + bytBinary(j + 3)
                For k = 1 To 3
                    sngLastPow = sngLastPow * 256.0#
                    lngNum = lngNum + bytBinary(j + 3 - k) * sngLastPow
                Next k
                dResult(i) = lngNum * 10 ^ -4 + 1000

            Next i
        Catch ex As Exception
        Finally
            Erase bytBinary

        End Try
    End Sub

    ''' <summary>
    ''' There is no m_bIOEnabled check, so this needs a live driver. y is reallocated zero-filled
    ''' for num points, so points that are not decoded read as 0.
    ''' </summary>
    Public Sub MLL_GetPoints(ByRef y() As Double, ByVal num As Long)
        'request num data points (up to 524,288) from sweep buffer.  If there are less than num
        'data points then set the rest int he array to 0
        'each value is four bytes (32 bits) with no scale factor applied (e.g. 1550270 = 1550.270nm)
        Dim sRcv As String
        ReDim y(0 To num - 1)
        ' Allocate buffers
        sRcv = Space(num * 4 + 64)
        m_oIODriver.WriteIO("spec:pass:DspReadMB? 1, 8388608, " + num.ToString)
        m_oIODriver.ReadIO(sRcv, sRcv.Length) 'wait for response
        MLL_ConvertMiniLL(y, num, sRcv)
    End Sub

    Public Sub NextSweepStep()
        '-----------------------------------------------------------------------
        ' Purpose   : Steps the laser to the next step
        ' Inputs    : none
        '-----------------------------------------------------------------------
        Try
            If m_bIOEnabled Then
                m_oIODriver.WriteIO("SOURce:CHANnel:WAVElength:SWEep:STEP:NEXT")
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Sub SetSweepStartWavelength(ByVal fValue As Single)
        '-----------------------------------------------------------------------
        ' Purpose   : Sets the laser sweep start wavelength
        ' Inputs    : Wavelength in nm
        '-----------------------------------------------------------------------
        Try
            If m_bIOEnabled Then
                m_oIODriver.WriteIO(":SOURce:WAVElength:SWEep:STARt " & fValue.ToString & "NM")
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Sub SetSweepStopWavelength(ByVal fValue As Single)
        Try
            '-----------------------------------------------------------------------
            ' Purpose   : Sets the laser sweep stop wavelength
            ' Inputs    : Wavelength in nm
            '-----------------------------------------------------------------------

            If m_bIOEnabled Then
                m_oIODriver.WriteIO(":SOURce:WAVElength:SWEep:STOP " & fValue.ToString & "NM")
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Sub SetOutput(ByVal sState As String, ByVal iNumTry As Short)
        '-----------------------------------------------------------------------
        ' Purpose   : Sets the laser output
        ' Inputs    : Output State (ON [1]|*OFF [0]) and # of tries (1-2D in hex) in stabilized output
        '-----------------------------------------------------------------------

        ' Add on number of tries for extra stability
        If sState.ToUpper = "ON" Or sState = "1" Then
            OutputState = True
        Else
            OutputState = False
        End If
    End Sub

    Public Sub SetOutputPath(ByVal eState As eOutputPath)
        Dim sMode As String
        Dim sResp As String
        Dim sErrMsg As String
        Try
            If m_bIOEnabled Then

                ' A value outside the four members leaves sMode Nothing, so the command goes out
                ' with no path argument.
                Select Case eState
                    Case eOutputPath.eHigh : sMode = "high"
                    Case eOutputPath.eLowSSE : sMode = "lows"
                    Case eOutputPath.eBHR : sMode = "bhr"
                    Case eOutputPath.eBLR : sMode = "blr"
                End Select

                m_oIODriver.WriteIO("output:path " & sMode & ";*OPC?")
                m_oIODriver.ReadIO(sResp, 20)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Sub ConfigTrigger(ByVal sMode As String)
        '-----------------------------------------------------------------------
        ' Purpose   : Sets the laser trigger configuration
        ' Inputs    : Trigger Mode (ONLY1|SWEep|CHANged)
        '-----------------------------------------------------------------------
        Try
            If m_bIOEnabled Then
                m_oIODriver.WriteIO("TRIGger:CONFig " & sMode)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Sub SetTrigger(ByVal iValue As Short)
        '-----------------------------------------------------------------------
        ' Purpose   : Generates a software trigger
        ' Inputs    : None
        '-----------------------------------------------------------------------
        Try
            If m_bIOEnabled Then
                m_oIODriver.WriteIO("TRIG " & iValue)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Sub SetTriggerResponse(ByVal sMode As String)
        '-----------------------------------------------------------------------
        ' Purpose   : Sets the trigger response
        ' Inputs    : Response Mode (STARt|STOP|STEP)
        '-----------------------------------------------------------------------
        Try
            If m_bIOEnabled Then
                m_oIODriver.WriteIO("TRIG:INP " & sMode)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Sub SetTriggerOutputResponse(ByVal sMode As String)
        '-----------------------------------------------------------------------
        ' Purpose   : Sets the trigger output response
        ' Inputs    : Response Mode (STARt|STOP|STEP)
        '-----------------------------------------------------------------------
        Try
            If m_bIOEnabled Then
                m_oIODriver.WriteIO("TRIG:OUTP " & sMode)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Sub SetTriggerOutputRearm(ByVal iValue As Short)
        '-----------------------------------------------------------------------
        ' Purpose   : Sets the trigger output period
        ' Inputs    : # steps between rearm event
        '-----------------------------------------------------------------------
        Try
            If m_bIOEnabled Then
                m_oIODriver.WriteIO("TRIGger2:OUTPut:REARM " & iValue.ToString)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Sub ReadPower(ByRef fResult As Single)
        '-----------------------------------------------------------------------
        ' Purpose   : Reads the current laser power
        ' Inputs    : None
        ' Outputs   : Current laser power in dBm
        '-----------------------------------------------------------------------
        fResult = Power
    End Sub

    Public Sub ReadMinMaxWL(ByRef fMinWL As Single, ByRef fMaxWL As Single)
        '-----------------------------------------------------------------------
        ' Purpose   : Reads the current laser min and max wavelengths
        ' Inputs    : None
        ' Outputs   : Current laser min and max wavelengths
        '-----------------------------------------------------------------------
        Dim sRcv As String

        Try
            If m_bIOEnabled Then
                m_oIODriver.WriteIO(":SOURce:WAVElength? MIN")
                m_oIODriver.ReadIO(sRcv, 80)
                fMinWL = Val(sRcv) * (10 ^ 9)

                m_oIODriver.WriteIO(":SOURce:WAVElength? MAX")
                m_oIODriver.ReadIO(sRcv, 80)
                fMaxWL = Val(sRcv) * (10 ^ 9)
            Else
                ' Demo mode returns 1510 and 1640 whatever the module is. Instrument replies in
                ' metres are scaled to nm by 10^9, as in GetMinMaxWavelengths.
                fMinWL = 1510
                fMaxWL = 1640
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Sub ReadMinMaxPower(ByRef fMinPwr As Single, ByRef fMaxPwr As Single)
        '-----------------------------------------------------------------------
        ' Purpose   : Reads the current laser min and max output powers
        ' Inputs    : None
        ' Outputs   : Current laser min and max output powers
        '-----------------------------------------------------------------------
        Dim sRcv As String

        Try
            If m_bIOEnabled Then
                m_oIODriver.WriteIO(":SOURce:POWer? MIN")
                m_oIODriver.ReadIO(sRcv, 80)
                fMinPwr = Val(sRcv)

                m_oIODriver.WriteIO(":SOURce:POWer? MAX")
                m_oIODriver.ReadIO(sRcv, 80)
                fMaxPwr = Val(sRcv)
            Else
                fMinPwr = 0
                fMaxPwr = 0
            End If
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    Public Sub DoLubricationCycle(ByVal MinWL As Double, ByVal MaxWL As Double)
        'Do a quick sweep through the wavelength range that will be used, so that frequency will be consistent.

        Dim OPCCmd As String
        Dim sRes As String
        Dim WLS(4) As Double

        WLS(0) = MinWL
        WLS(1) = MaxWL
        WLS(2) = MinWL
        WLS(3) = MaxWL
        WLS(4) = (MinWL + MaxWL) / 2

        OPCCmd = "*OPC?"
        Try
            ' Visits min, max, min, max and ends at the midpoint; 1510 and 1640 end at 1575. *OPC?
            ' waits for each move. Errors are only written to the console. In demo mode
            ' m_oIODriver is Nothing, so the first write throws there.
            For Each dWavelength As Double In WLS
                SetWavelength(dWavelength)
                m_oIODriver.WriteIO(OPCCmd)
                m_oIODriver.ReadIO(sRes, 20)
            Next
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try

    End Sub


    Public Sub New(ByVal EnableTLS As Boolean, ByVal Addr As String)
        MyBase.New()
        '-----------------------------------------------------------------------
        ' Purpose   : Initializes instance variables, adds the driver package to
        '             the instrument collection class, and, initializes the laser
        ' Inputs    : Driver package to add to collection class of instruments
        ' Outputs   : None
        '-----------------------------------------------------------------------
        Try
            m_bIOEnabled = EnableTLS

            ' An empty address defaults to GPIB0::10. A Nothing address throws, which resets the
            ' fields and rethrows.
            If Addr.Length < 1 Then
                m_sAddress = "GPIB0::10"
            Else
                m_sAddress = Addr
            End If
            m_sDeviceType = Me.GetType.Name 'REQUIRED
            m_sDeviceName = "Tunable Laser Source" 'user editable
            m_lTimeout = 10000  'default timeout
            ' With this default, demo mode reports 1510 to 1640 nm until VerifyModuleIDN matches
            ' another model.
            m_ModuleIDN = "81640" 'default module is single wavelength, low sse
            m_Min_Wavelength = 1510
            m_Max_Wavelength = 1640
            m_Password = 81634
            m_Lock = True
            m_bHasBeenSetup = False
            ' LZP_Clear runs in demo mode too, so the LambdaZero library must load. A load failure
            ' resets the fields and rethrows.
            LZP_Clear()

            If m_bIOEnabled Then
                ' The VISA driver is created only when I/O is enabled, so code that uses it must
                ' check m_bIOEnabled.
                m_oIODriver = New ioVISA(Me)
            End If

        Catch ex As Exception
            m_bIOEnabled = False
            m_sAddress = ""
            m_sDeviceType = ""
            m_sDeviceName = ""
            m_oIODriver = Nothing
            m_bHasBeenSetup = False

            Throw ex
        End Try
    End Sub

End Class
