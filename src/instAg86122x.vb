' Wraps a wavelength meter behind a VISA driver: each public operation sends IEEE 488.2 or SCPI
' text through m_oIODriver and, where a reply is expected, reads it back and converts it. Every
' operation does nothing when I/O was disabled at construction, so the class can run with no
' instrument attached. The constructor creates the driver. Init must run before the other
' commands, because it performs the driver's one-time Setup, checks the identity and resets the
' meter. selftest and GetSelfTestResult form a pair, and CleanUp releases the driver and clears
' the setup flag so a later Init sets up again.
Option Strict Off
Option Explicit On

Imports InstrumentObjects
Imports Agilent.RALVITRA.LightWave

Friend Class instAg86122x

#Region "MEMBER VARIABLES"

    ''' <summary>
    ''' Created only when EnableIO is True; otherwise stays Nothing, which is why every method
    ''' checks m_bIOEnabled before touching it.
    ''' </summary>
    Private m_oIODriver As ioVISA
    Private m_sDeviceName As String
    Private m_sDeviceType As String
    Private m_sAddress As String
    ''' <summary>
    ''' Set to 10000 by the constructor; within this class it is only read or written through the
    ''' timeout property.
    ''' </summary>
    Private m_lTimeout As Integer

    Private m_bIOEnabled As Boolean
    ''' <summary>
    ''' Guards the driver's Setup so Init runs it once; CleanUp resets it to False so the next Init
    ''' repeats Setup.
    ''' </summary>
    Private m_bHasBeenSetup As Boolean

    ''' <summary>
    ''' Error number given to unexpected exceptions when they are rewrapped as ODA_Exception.
    ''' </summary>
    Private Const UN_ERROR As Integer = 1470
#End Region

#Region "PROPERTIES"

    Public Property DeviceName() As String
        Get
            DeviceName = m_sDeviceName
        End Get
        Set(ByVal Value As String)
            m_sDeviceName = Value
        End Set
    End Property

    Public Property DeviceType() As String
        Get
            DeviceType = m_sDeviceType
        End Get
        Set(ByVal Value As String)
            m_sDeviceType = Value
        End Set
    End Property

    Public Property address() As String
        Get
            address = m_sAddress
        End Get
        Set(ByVal Value As String)
            m_sAddress = Value
        End Set
    End Property

    Public Property HasBeenSetup() As Boolean
        Get
            HasBeenSetup = m_bHasBeenSetup
        End Get
        Set(ByVal Value As Boolean)
            m_bHasBeenSetup = Value
        End Set
    End Property

    Public Property IOEnabled() As Boolean
        Get
            IOEnabled = m_bIOEnabled
        End Get
        Set(ByVal Value As Boolean)
            m_bIOEnabled = Value
        End Set
    End Property

    ''' <summary>
    ''' Typed as Object, so with Option Strict Off an assigned value is converted to ioVISA at run
    ''' time and a wrong type fails only then.
    ''' </summary>
    Public Property IODriver() As Object
        Get
            IODriver = m_oIODriver
        End Get
        Set(ByVal Value As Object)
            m_oIODriver = Value
        End Set
    End Property

    Public Property timeout() As Integer
        Get
            timeout = m_lTimeout
        End Get
        Set(ByVal Value As Integer)
            m_lTimeout = Value
        End Set
    End Property
#End Region

#Region "METHODS"

    ' CONSTRUCTOR
    ' *******************************************************************************
    ' PURPOSE: To setup and/or instantiate a connection
    '       to the spec an to leave it accessible for other activities.
    ' *******************************************************************************
    Public Sub New(ByVal EnableIO As Boolean, Optional ByVal Addr As String = "GPIB0::10")

        Try
            m_sDeviceName = "Wavelength Meter"
            m_sDeviceType = Me.GetType.Name
            m_sAddress = Addr
            m_lTimeout = 10000

            ' Fixed for the object's lifetime by this constructor unless the IOEnabled property is
            ' set later.
            m_bIOEnabled = EnableIO
            m_bHasBeenSetup = False

            ' Create IODriver
            Try
                ' The driver receives this instance itself.
                If m_bIOEnabled = True Then m_oIODriver = New ioVISA(Me)
            Catch IOEx As ODA_Exception

                Try
                    m_oIODriver.CleanUp()
                Catch OdaEx As System.Exception
                End Try
                ' Rethrows the driver's error number and message; the outer handler then wraps it
                ' again with the same number and message.
                Throw New ODA_Exception(IOEx.Number, IOEx.Message)

            End Try

        Catch OdaEx As ODA_Exception
            Throw New ODA_Exception(OdaEx.Number, OdaEx.Message)
        Catch ex As System.Exception
            ' Non-driver failures keep the full ex.ToString() text, stack trace included, under
            ' UN_ERROR.
            Throw New ODA_Exception(UN_ERROR, ex.ToString())
        End Try

    End Sub

    ' -------------------------------------------------------------------------------

    ' CLEANUP
    ' *******************************************************************************
    ' PURPOSE: To cleanup and Destroy the object.  Use this function instead of a
    '       Destructor.  It removes the need for many 'destroy' statements everyplace
    '       that this object is declared.
    ' *******************************************************************************
    Public Sub CleanUp()
        Try
            If m_bIOEnabled = True Then
                ' Only the driver is released here; the object keeps its address and settings and
                ' can be set up again by Init.
                m_oIODriver.CleanUp()
                m_bHasBeenSetup = False
            End If
        Catch ex As System.Exception
            Throw New ODA_Exception(UN_ERROR, ex.ToString())
        End Try
    End Sub

    ' ------------------------------------------------------------------------------

    ' GETINSTMODEL
    ' *******************************************************************************
    ' PURPOSE: To query the identity string of the instrument.
    ' *******************************************************************************
    Public Function GetInstModel() As String
        ' ---------------
        ' Local Variables
        ' ---------------
        Dim sResponse As String

        Try
            If m_bIOEnabled = True Then

                m_oIODriver.WriteIO("*IDN?")
                m_oIODriver.ReadIO(sResponse, 40)
                ' With I/O disabled, this assignment is skipped and the function returns Nothing.
                GetInstModel = sResponse

            End If

        Catch ex As System.Exception
            Throw ex
        End Try

    End Function

    ' ------------------------------------------------------------------------------

    ' INIT
    ' *******************************************************************************
    ' PURPOSE: To setup an spec for use.
    ' *******************************************************************************
    Public Sub Init()
        Dim sTestID As String, sTemp As String

        Try
            If m_bIOEnabled = True Then

                ' Setup must precede the first WriteIO below, as the existing note says, so the
                ' flag check comes before the identity query.
                If m_bHasBeenSetup = False Then
                    'This must be executed before any IODriver WriteIO commands are executed.
                    'Otherwise, an IOTimeout may occur during the init command.
                    m_oIODriver.Setup()
                    m_bHasBeenSetup = True
                End If

                ' Check Instrument Idenity String
                sTestID = "8612"
                m_oIODriver.WriteIO("*IDN?")
                m_oIODriver.ReadIO(sTemp, 80)

                ' InStr with CompareMethod.Text matches case-insensitively and returns 0 when
                ' absent, so any identity containing "8612", e.g. "86122A", passes.
                If InStr(1, sTemp, sTestID, CompareMethod.Text) = 0 Then
                    Throw New ODA_VISAException(1008, _
                                                "86122 Wavemeter not found on address " & _
                                                address.ToString)
                End If

                ' The carriage-return terminator is set only after the identity check, so the
                ' *IDN? exchange above uses whatever terminator the driver already had.
                m_oIODriver.TermChar(vbCr)
                m_oIODriver.WriteIO("*RST;*CLS;*OPC?")
                ' Reading the *OPC? reply makes Init wait until reset and clear have finished
                ' before starting a measurement.
                m_oIODriver.ReadIO(sTemp, 20)
                ' Starts a measurement without reading a reply; results are fetched later by
                ' ReadWavelength.
                m_oIODriver.WriteIO(":INITiate:IMMEdiate")
            End If


        Catch oe As ODA_VISAException
            ' Every ODA_VISAException raised inside Init, including driver timeouts as well as the
            ' identity mismatch above, is reported as "not found" with error 1008.
            Throw New ODA_VISAException(1008, _
                                        "86122x Wavemeter not found on address " & _
                                        address.ToString)
        Catch ex As System.Exception
            ' Only the message is carried over into the new exception.
            Throw New System.Exception(ex.Message)
        End Try

    End Sub

    ' ------------------------------------------------------------------------------

    ' SELFTEST
    ' *******************************************************************************
    ' PURPOSE: Runs a selftest on the spec.  This is a contrived function.
    ' *******************************************************************************
    Public Function selftest(Optional ByRef sSelftestErrMsg As Object = Nothing) As Boolean
        Try
            If (m_bIOEnabled = True) Then
                ' Only sends the query; the reply is left for GetSelfTestResult, which must be
                ' called next. The function itself assigns no return value, so it returns False.
                m_oIODriver.WriteIO("*TST?")
            End If

        Catch ex As System.Exception
            Throw ex
        End Try

    End Function

    ' ---------------------------------------------------------------------------

    ' GETSELFTESTRESULT
    ' *******************************************************************************
    ' PURPOSE: Obtain the results of the selftest.
    ' *******************************************************************************
    Public Function GetSelfTestResult(Optional ByRef sSelftestErrMsg As Object = Nothing) As Boolean
        Dim sResponse As String
        Try
            If (m_bIOEnabled = True) Then
                m_oIODriver.DevicePoll(16, 5, Nothing, 16)
                m_oIODriver.ReadIO(sResponse, 3)
                ' A returned result of 1 means the selftest has failed.
                If CShort(Val(sResponse)) = 1 Then
                    GetSelfTestResult = False
                Else
                    GetSelfTestResult = True
                End If

            End If

        Catch ex As System.Exception
            Throw ex
        End Try
    End Function

    ' -----------------------------------------------------------------------------

    ' SETAVERAGING
    ' *******************************************************************************
    ' PURPOSE: To turn ON/OFF the trace averaging function
    ' *******************************************************************************
    Public Sub SetAveraging(ByVal sState As String)
        Try
            If m_bIOEnabled = True Then
                ' sState is appended verbatim, so "ON" sends ":CALCulate3:ASNR:STATe ON"; no
                ' validation happens here.
                m_oIODriver.WriteIO(":CALCulate3:ASNR:STATe " & sState)
            End If

        Catch ex As System.Exception
            Throw ex
        End Try
    End Sub

    ' -----------------------------------------------------------------------------

    ' READWAVELENGTH
    ' *******************************************************************************
    ' PURPOSE: To retrieve wavelength value (in nm) using current settings of
    '   wavelength meter
    ' *******************************************************************************
    Public Sub ReadWavelength(ByRef dResult As Double)
        Dim sTemp As String

        Try
            ' When I/O is disabled, dResult keeps whatever value the caller passed in.
            If m_bIOEnabled = True Then
                m_oIODriver.WriteIO("MEASure:SCALar:POWer:WAVelength?")
                m_oIODriver.ReadIO(sTemp, 80)

                ' The meter replies in metres; Val parses the leading number and the factor of 1e9
                ' converts it, e.g. "1.55E-06" becomes 1550 nm. Text that Val cannot parse gives
                ' 0.
                dResult = CDbl(Val(sTemp)) * 1000000000
            End If

        Catch ex As System.Exception
            Throw ex
        End Try
    End Sub

    ' -----------------------------------------------------------------------------

    ' Preset
    ' *******************************************************************************
    ' PURPOSE: To reset the instrument
    ' *******************************************************************************
    Public Sub Preset()
        Dim sTemp As String

        Try
            If m_bIOEnabled = True Then
                m_oIODriver.WriteIO("*RST;*OPC?")
                ' Reading the *OPC? reply blocks until the reset completes, so later commands do
                ' not arrive mid-reset; unlike Init, the status is not cleared.
                m_oIODriver.ReadIO(sTemp, 80)
            End If
        Catch ex As System.Exception
            Throw ex
        End Try
    End Sub

    ' -----------------------------------------------------------------------------

#End Region

End Class
