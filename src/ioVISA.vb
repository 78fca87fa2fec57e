' Wraps VISA instrument I/O through the niVISA32 calls, and substitutes simulated or default
' values when the driver object reports I/O as disabled. The constructor opens a default resource
' manager, Setup opens the instrument session on it, and CleanUp closes both. WriteIO, Printf,
' ReadIO and Scanf share two flags that track an outstanding query or *OPC command, so a second
' write is refused until that exchange is finished. The poll and clear methods reset the command
' flag. Every VISA status between the two error bounds is turned into an exception, with text from
' StatusToErrMsg, and then wrapped in ODA exceptions.
Option Explicit On 

<System.Runtime.Remoting.Contexts.Synchronization()> _
Friend Class ioVISA
    Private Const IOVISA_ERROR As Integer = 1453
    Private m_sLastCommand As String
    Private m_oInstDriver As Object
    Private m_iSessionHandle As Integer
    Private m_iInstHandle As Integer
    Private m_bIOEnabled As Boolean
    ''' <summary>
    ''' Last value read from or defaulted for the ESE property; the setter does not update it.
    ''' </summary>
    Private m_ESE As Short
    'Flags to indicate if Query or Command is in progress to prevent re-entrancy problems
    Private m_QueryInProgress As Boolean
    Private m_CommandInProgress As Boolean
    Private m_Busy As Boolean
    ''' <summary>
    ''' Terminator appended by Printf; it stays Nothing until TermChar runs with I/O enabled, and
    ''' concatenating Nothing appends no characters.
    ''' </summary>
    Private m_TermChar As String

#Region " Properties "

    ''' <summary>
    ''' True while either a query awaits its read or an *OPC command awaits a poll, which is the
    ''' same condition that makes WriteIO and Printf refuse to send.
    ''' </summary>
    Public ReadOnly Property Busy() As Boolean
        Get
            Return (m_QueryInProgress Or m_CommandInProgress)
        End Get
    End Property
    Public ReadOnly Property CommandInProgress() As Boolean
        Get
            Return m_CommandInProgress
        End Get
    End Property

    Public ReadOnly Property QueryInProgress() As Boolean
        Get
            Return m_QueryInProgress
        End Get
    End Property

    ''' <summary>
    ''' Exposes the instrument session opened by Setup, not the resource-manager session; it is 0
    ''' before Setup and after CleanUp.
    ''' </summary>
    Public ReadOnly Property hVisaSession() As Object
        Get
            Return m_iInstHandle
        End Get
    End Property

    ''' <summary>
    ''' The getter reads a reply of up to 20 characters from the instrument, trims it and converts
    ''' it to Short, so the caller must already have sent a matching query; with I/O disabled it
    ''' returns 1. The setter sends the value as text, for example 32 becomes "*ESE 32", and does
    ''' nothing when I/O is disabled.
    ''' </summary>
    Public Property ESE() As Short
        Get
            Dim Reading As String = Space(20)
            Try
                If m_bIOEnabled Then
                    ReadIO(Reading, Reading.Length)
                    m_ESE = CType(Reading.Trim, Short)
                    ESE = m_ESE
                Else
                    m_ESE = &H1
                    ESE = m_ESE
                End If
            Catch ex As System.Exception
                Throw New ODA_Exception(IOVISA_ERROR, ex.Message)
            End Try

        End Get
        Set(ByVal Value As Short)
            Try
                If m_bIOEnabled Then
                    WriteIO("*ESE " & Value.ToString)
                End If
            Catch ex As System.Exception
                Throw New ODA_Exception(IOVISA_ERROR, ex.Message)
            End Try
        End Set
    End Property
#End Region
#Region " Methods "
    ''' <summary>
    ''' The driver is late-bound: it must expose IOEnabled here, and address and timeout for Setup.
    ''' The resource manager is opened only when I/O is enabled, so a disabled instance holds no
    ''' VISA handles.
    ''' </summary>
    Public Sub New(ByRef oInstDriver As Object)
        Try
            m_sLastCommand = ""
            m_oInstDriver = Nothing
            System.GC.Collect()
            m_iSessionHandle = 0
            m_iInstHandle = 0
            m_oInstDriver = oInstDriver
            ' Read once here; every later I/O method branches on this cached value rather than on
            ' the driver.
            m_bIOEnabled = CType(m_oInstDriver.IOEnabled, Boolean)
            If m_bIOEnabled Then
                niVISA32.viOpenDefaultRM(m_iSessionHandle)
            End If
        Catch ex As System.Exception
            Throw New ODA_Exception(IOVISA_ERROR, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Progress flags are cleared before sending, because a pending query or command would
    ''' otherwise make WriteIO refuse "*CLS".
    ''' </summary>
    Public Sub CLS()
        Try
            If m_bIOEnabled Then
                ClearProgressFlags()
                WriteIO("*CLS")
            End If
        Catch ex As System.Exception
            Throw New ODA_Exception(IOVISA_ERROR, ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Lets a caller abandon a pending query or *OPC command, so that the next WriteIO or Printf is
    ''' accepted.
    ''' </summary>
    Public Sub ClearProgressFlags()
        m_CommandInProgress = False : m_QueryInProgress = False
    End Sub
    'Poll Instrument's Status Byte Register
    'bit will not be cleared until a service request is received on the specified session
    Public Sub DevicePoll(ByVal iMask As Short, ByVal lMaxInterval As Integer, Optional ByRef iStbRegister As Object = Nothing, Optional ByRef iSimStbRegister As Object = Nothing)
        ' Loops until the status byte shares a set bit with iMask, for example mask &H20 against
        ' byte &H60 gives &H20, which is nonzero, so the loop exits. The result is returned
        ' through iStbRegister. With I/O disabled, iSimStbRegister supplies the byte, and if it is
        ' omitted the byte stays 0 and the loop can end only by timeout.
        Dim Status As Integer
        Dim dStbRegister As Short = 0
        Dim CurrentTime As Date = Now
        Try
            Do
                If m_bIOEnabled Then
                    Status = niVISA32.viReadSTB(m_iInstHandle, dStbRegister)
                    ' VB reads these 32-bit hex literals as negative Integers, so only negative
                    ' statuses in this window count as failures; positive completion codes pass.
                    If Status >= &HBFFE0000 And Status <= &HBFFE009D Then Throw New ODA_VISAException(Status, StatusToErrMsg(Status))
                Else
                    If IsNothing(iSimStbRegister) Then
                        dStbRegister = 0
                    Else
                        dStbRegister = CType(iSimStbRegister, Short)
                    End If
                End If
                If (dStbRegister And iMask) Then Exit Do
                ' lMaxInterval is in seconds, and DateDiff counts whole second boundaries, so with
                ' lMaxInterval 5 the timeout fires once the count reaches 6.
                If DateDiff(DateInterval.Second, CurrentTime, Now()) > lMaxInterval Then Throw New System.Exception("DevicePoll Timeout!")
                ' Pumps the UI message queue so a polling loop on the UI thread does not freeze
                ' the application.
                System.Windows.Forms.Application.DoEvents()
            Loop
            iStbRegister = dStbRegister
        Catch ex As System.Exception
            Throw New ODA_Exception(IOVISA_ERROR, ex.Message)
        Finally
            ' Runs on success and on failure, ending the *OPC exchange that WriteIO marked, so
            ' later writes are accepted either way.
            m_CommandInProgress = False
        End Try
    End Sub
    'Poll Instrument's Status Byte Register
    'bit will not be cleared until value is serially polled
    Public Sub SerialPoll(ByRef iStbRegister As Short, Optional ByRef iSimStbRegister As Object = Nothing)
        Dim Status As Integer
        Dim dStbRegister As Short = 0

        Try
            If m_bIOEnabled Then
                Status = niVISA32.viReadSTB(m_iInstHandle, dStbRegister)
                If Status >= &HBFFE0000 And Status <= &HBFFE009D Then Throw New ODA_VISAException(Status, StatusToErrMsg(Status))
            Else
                If IsNothing(iSimStbRegister) Then
                    dStbRegister = 0
                Else
                    dStbRegister = CType(iSimStbRegister, Short)
                End If
            End If
            If dStbRegister <> 0 Then
                m_CommandInProgress = False
            End If
            iStbRegister = dStbRegister
        Catch ex As System.Exception
            ' Cleared on failure as well, so a failed poll does not leave the session locked
            ' against new writes.
            m_CommandInProgress = False
            Throw New ODA_Exception(IOVISA_ERROR, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Turning I/O off first makes a repeated call a no-op. The instrument session is closed before
    ''' the resource manager that owns it, and close failures are swallowed so the fields are always
    ''' reset.
    ''' </summary>
    Public Sub CleanUp()
        If m_bIOEnabled Then
            Try
                m_bIOEnabled = False
                If Not m_iInstHandle = 0 Then
                    niVISA32.viClose(m_iInstHandle)
                End If
                If Not m_iSessionHandle = 0 Then
                    niVISA32.viClose(m_iSessionHandle)
                End If
            Catch ex As System.Exception
                'Allow NoThrow to happen since most complete VISA session was ending
            Finally
                'Reset Class Variables
                m_bIOEnabled = False
                m_iInstHandle = 0
                m_iSessionHandle = 0
                ' Releases the driver reference; after CleanUp the instance cannot run Setup again
                ' without a new driver.
                m_oInstDriver = Nothing
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Sends a VISA device clear to the instrument session; unlike CLS, it leaves the progress
    ''' flags as they are.
    ''' </summary>
    Public Sub DeviceClear()
        Dim Status As Integer
        Try
            If m_bIOEnabled Then
                Status = niVISA32.viClear(m_iInstHandle)
                If Status >= &HBFFE0000 And Status <= &HBFFE009D Then Throw New ODA_VISAException(Status, StatusToErrMsg(Status))
            End If
        Catch ex As System.Exception
            Throw New ODA_Exception(IOVISA_ERROR, ex.Message)
        Finally
        End Try
    End Sub
    'WriteIO, ReadIO, DeviceClear, Setup, CleanUp
    Public Sub Setup()
        Dim Status As Integer
        Try
            Try
                If m_bIOEnabled Then
                    Status = niVISA32.viOpen(m_iSessionHandle, m_oInstDriver.address, 0, CType(m_oInstDriver.timeout, Integer), m_iInstHandle)
                    If Status >= &HBFFE0000 And Status <= &HBFFE009D Then Throw New ODA_VISAException(Status, StatusToErrMsg(Status))
                    Status = niVISA32.viSetAttribute(m_iInstHandle, niVISA32.VI_ATTR_TMO_VALUE, CType(m_oInstDriver.timeout, Integer))
                    If Status >= &HBFFE0000 And Status <= &HBFFE009D Then Throw New ODA_VISAException(Status, StatusToErrMsg(Status))
                End If
            Catch ex As ODA_VISAException
                'Mask VISA errors with IOVISA error
                ' A session that was opened before the error is closed first.
                If Not m_iInstHandle = 0 Then
                    ' A session opened before a failed attribute call is closed so the handle is
                    ' not leaked.
                    niVISA32.viClose(m_iInstHandle)
                End If
                ' VISA failures keep their status number, while any other failure is reported
                ' under IOVISA_ERROR.
                Throw New ODA_VISAException(ex.Number, ex.Message)
            Catch ex As System.Exception
                If Not m_iInstHandle = 0 Then
                    niVISA32.viClose(m_iInstHandle)
                End If
                Throw New ODA_Exception(IOVISA_ERROR, ex.Message)
            End Try

        Finally
        End Try
    End Sub
    ''' <summary>
    ''' lLength sets the buffer size: sReading is filled with lLength spaces that viRead overwrites,
    ''' so a short reply leaves trailing spaces for the caller to trim, as the ESE getter does.
    ''' </summary>
    Public Sub ReadIO(ByRef sReading As String, ByVal lLength As Integer)
        Dim Status As Integer
        Dim lRetCount As Integer
        Dim LogicalAddress As Byte
        ' Locking on the type object serializes ReadIO and WriteIO across all instances of this
        ' class, not only within one session.
        SyncLock GetType(ioVISA)  'Protects this method from reentrancy
            Try
                If m_bIOEnabled Then
                    sReading = Space(lLength)
                    Status = niVISA32.viRead(m_iInstHandle, sReading, lLength, lRetCount)
                    If Status >= &HBFFE0000 And Status <= &HBFFE009D Then Throw New ODA_VISAException(Status, StatusToErrMsg(Status))
                    m_QueryInProgress = False
                End If
            Catch ex As ODA_VISAException
                'Mask VISA errors with IOVISA errors
                Throw New ODA_VISAException(ex.Number, ex.Message)
            Catch ex As System.Threading.ThreadAbortException
                ' The abort is only logged here; the runtime raises it again when this Catch block
                ' ends.
                Console.WriteLine("ReadIO - " & ex.ToString)
            Catch ex As System.Exception
                ' The last written command is attached to the message, so a failed read can be
                ' traced to the query that caused it.
                Throw New ODA_Exception(IOVISA_ERROR, ex.Message & ControlChars.CrLf & "Last Command: " & m_sLastCommand)
            Finally
                ' The query flag is cleared whether or not the read succeeds, so a failed read
                ' does not block all later writes.
                m_QueryInProgress = False
            End Try
        End SyncLock

    End Sub

    ''' <summary>
    ''' Sends the text as given with viWrite and appends no terminator. A command containing "?"
    ''' marks a query, which must be finished by ReadIO or Scanf. Otherwise, a command containing
    ''' "*OPC" marks a command, which must be finished by a poll or ClearProgressFlags. "*OPC?"
    ''' therefore counts as a query.
    ''' </summary>
    Public Sub WriteIO(ByVal sCommand As String)
        Dim Status As Integer
        Dim sMsg As String
        SyncLock GetType(ioVISA)  'Protects this method from reentrancy
            Try
                If m_bIOEnabled Then
                    ' Rejects any write while an earlier query or command is unfinished, so a
                    ' reply cannot be lost or mixed up with a new command.
                    If Not m_QueryInProgress And Not m_CommandInProgress Then 'Check if the session is already in this state
                        If sCommand.IndexOf("?") > -1 Then
                            m_QueryInProgress = True
                        ElseIf sCommand.IndexOf("*OPC") > -1 Then
                            m_CommandInProgress = True
                        End If
                        ' Stored before the write so error messages in ReadIO and WriteIO can name
                        ' the command even when the send fails.
                        m_sLastCommand = sCommand
                        Status = niVISA32.viWrite(m_iInstHandle, sCommand, sCommand.Length, 0)
                        If Status >= &HBFFE0000 And Status <= &HBFFE009D Then Throw New ODA_VISAException(Status, StatusToErrMsg(Status))
                    Else 'Session is already busy 
                        sMsg = ControlChars.CrLf & "Previous Command: " & m_sLastCommand & ControlChars.CrLf & "Attempted to perform: " & sCommand
                        If m_QueryInProgress Then
                            ' Query and command conflicts get different numbers so callers can
                            ' tell which exchange was still open.
                            Throw New ODA_VISAException(&H3E9, "Cannot perform VISA write while a query is in progress." & sMsg)
                        Else
                            Throw New ODA_VISAException(&H3E8, "Cannot perform VISA write while a command is in progress." & sMsg)
                        End If
                    End If
                End If
            Catch ex As ODA_VISAException
                'Mask VISA errors with IOVISA errors
                m_CommandInProgress = False
                Throw New ODA_VISAException(ex.Number, ex.Message)

            Catch ex As System.Threading.ThreadAbortException
                Console.WriteLine("WriteIO - " & ex.ToString)

            Catch ex As System.Exception
                m_CommandInProgress = False
                Throw New ODA_Exception(IOVISA_ERROR, ex.Message)
            End Try
        End SyncLock
    End Sub

    'Write to VISA address using viPrintf interface.  Used to support floats. (WriteIO uses viWrite)
    Public Sub Printf(ByVal sCommand As String)
        Dim Status As Integer
        Dim sLocalCommand, sMsg As String

        Try
            ' The previous command is kept locally because m_sLastCommand is overwritten before
            ' the busy check, and the busy message needs the earlier value.
            sLocalCommand = m_sLastCommand
            m_sLastCommand = sCommand
            If m_bIOEnabled Then

                If Not (m_QueryInProgress Or m_CommandInProgress) Then 'Check if the session is already in this state
                    If sCommand.IndexOf("?") > -1 Then
                        m_QueryInProgress = True
                    ElseIf sCommand.IndexOf("*OPC") > -1 Then
                        m_CommandInProgress = True
                    End If
                    Status = niVISA32.viVPrintf(m_iInstHandle, sCommand & m_TermChar, 0)
                    If Status >= &HBFFE0000 And Status <= &HBFFE009D Then Throw New ODA_VISAException(Status, StatusToErrMsg(Status))
                Else 'Session is already busy 
                    sMsg = ControlChars.CrLf & "Previous Command: " & sLocalCommand & ControlChars.CrLf & "Attempted to perform: " & sCommand
                    If m_QueryInProgress Then
                        Throw New ODA_VISAException(&H3E9, "Cannot perform VISA Printf while a query is in progress." & sMsg)
                    Else
                        Throw New ODA_VISAException(&H3E8, "Cannot perform VISA Scanf while a command is in progress." & sMsg)
                    End If
                End If
            End If
        Catch ex As System.Exception
            ' Any failure, including a refused send, clears only the query flag before the error
            ' is wrapped.
            m_QueryInProgress = False
            Throw New ODA_Exception(IOVISA_ERROR, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the pending reply through viVScanf into oReading. The default "%t" format reads text
    ''' up to the terminator. Like ReadIO, it ends the query, clearing the flag in the Finally block
    ''' even when the read fails.
    ''' </summary>
    Public Sub Scanf(ByRef oReading As Object, Optional ByVal sReadFormat As String = "%t")
        Dim Status As Integer
        Dim vaList(9601) As Object
        Dim vaParams(9601) As Double

        Try
            If m_bIOEnabled Then
                Status = niVISA32.viVScanf(m_iInstHandle, sReadFormat, oReading)
                If Status >= &HBFFE0000 And Status <= &HBFFE009D Then Throw New ODA_VISAException(Status, StatusToErrMsg(Status))
                m_QueryInProgress = False
            End If
        Catch ex As System.Exception
            Throw New ODA_Exception(IOVISA_ERROR, ex.Message)
        Finally
            m_QueryInProgress = False
        End Try
    End Sub

    ''' <summary>
    ''' Sets the timeout attribute on the resource-manager session handle, not on the instrument
    ''' session that Setup configures. Unlike the other methods, it does not check whether I/O is
    ''' enabled.
    ''' </summary>
    Public Sub SetSessionTimeout(ByVal iTMO As Integer)
        Dim Status As Integer
        Try
            Status = niVISA32.viSetAttribute(m_iSessionHandle, niVISA32.VI_ATTR_TMO_VALUE, iTMO)
            If Status >= &HBFFE0000 And Status <= &HBFFE009D Then Throw New ODA_VISAException(Status, StatusToErrMsg(Status))
        Catch ex As System.Exception
            Throw New ODA_Exception(IOVISA_ERROR, ex.Message)
        End Try
    End Sub
    'Added to get around installation issues in PNA 8.35 revision
    Public Sub TermChar(ByRef sTermChar As String)
        Dim Status As Integer
        Try
            If m_bIOEnabled = True Then
                m_TermChar = sTermChar

                Status = niVISA32.viSetAttribute(m_iInstHandle, niVISA32.VI_ATTR_TERMCHAR, Asc(sTermChar))
                If Status >= &HBFFE0000 And Status <= &HBFFE009D Then Throw New ODA_VISAException(Status, StatusToErrMsg(Status))

                Status = niVISA32.viSetAttribute(m_iInstHandle, niVISA32.VI_ATTR_TERMCHAR_EN, -1)
                If Status >= &HBFFE0000 And Status <= &HBFFE009D Then Throw New ODA_VISAException(Status, StatusToErrMsg(Status))

            End If
        Catch ex As Exception
            Throw New ODA_Exception(IOVISA_ERROR, ex.Message)
        End Try

    End Sub
    'This method calls the VISA function to locate all visa addresses with a GPIB protocol format (GPIB0::12::INSTR)
    'If argument sExpression is passed the search will attempt to find a VISA address that matches sExpression
    'else it will return a string containing all visa address with GPIB protocol
    Public Function FindGPIBResources(Optional ByVal sExpression As String = "GPIB?*") As String
        Dim iCount, lHandleFind As Integer
        Dim lRetCount, lStatus As Integer
        Dim sInstring, sRetString As String
        Try
            If m_bIOEnabled Then
                ' Each resource name is received into this 100-character buffer.
                sInstring = Space(100)
                lStatus = niVISA32.viFindRsrc(m_iSessionHandle, sExpression, lHandleFind, lRetCount, sInstring)
                If lStatus >= &HBFFE0000 And lStatus <= &HBFFE009D Then Throw New ODA_VISAException(lStatus, StatusToErrMsg(lStatus))
                If lRetCount = 0 Then
                    ' Finding no match is an error rather than an empty result, and it reaches the
                    ' caller as an ODA_Exception under IOVISA_ERROR.
                    Throw New System.Exception("No Instruments found on GPIB bus!")
                Else
                    sRetString = sInstring
                    If lRetCount > 1 Then
                        For iCount = 1 To lRetCount - 1
                            lStatus = niVISA32.viFindNext(lHandleFind, sInstring)
                            If lStatus >= &HBFFE0000 And lStatus <= &HBFFE009D Then Throw New ODA_VISAException(lStatus, StatusToErrMsg(lStatus))
                            sRetString = sRetString & ControlChars.Tab & sInstring
                        Next
                    End If
                    niVISA32.viClose(lHandleFind)
                    Return sRetString
                End If
            Else
                Return sExpression
            End If
        Catch ex As ODA_VISAException
            'Mask VISA errors with IOVISA errors
            Throw New ODA_VISAException(ex.Number(), ex.Message)
        Catch ex As System.Exception
            Throw New ODA_Exception(IOVISA_ERROR, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Maps each listed error status to fixed text; any other status, including ones inside the
    ''' range the callers check, gets the generic message.
    ''' </summary>
    Private Function StatusToErrMsg(ByVal iStatus As Integer) As String
        Dim sErrStr As String
        Select Case iStatus
            Case &HBFFE0000
                sErrStr = "Unknown system error."
            Case &HBFFE000E
                sErrStr = "The object reference is invalid."
            Case &HBFFE000F
                sErrStr = "The specified operation could not be performed because the resource identified by vi has been locked for this kind of access."
            Case &HBFFE0010
                sErrStr = "The expression specified is invalid."
            Case &HBFFE0011
                sErrStr = "The expression specified does not match any device, or resource was not found."
            Case &HBFFE0012
                sErrStr = "The resources specified are invalid."
            Case &HBFFE0013
                sErrStr = "The access mode specified is invalid."
            Case &HBFFE0015
                sErrStr = "The operation failed to complete within the specified timeout period."
            Case &HBFFE0016
                sErrStr = "Unable to deallocate the previously allocated data structures for this session."
            Case &HBFFE001B
                sErrStr = "The specified degree is invalid."
            Case &HBFFE001C
                sErrStr = "The specified job identifier is invalid."
            Case &HBFFE001D
                sErrStr = "The attribute specified is not supported by the specified resource."
            Case &HBFFE001E
                sErrStr = "The state specified for the attribute is not supported."
            Case &HBFFE001F
                sErrStr = "The attribute specified is read-only."
            Case &HBFFE0020
                sErrStr = "The specified type of lock is not supported by this resource."
            Case &HBFFE0021
                sErrStr = "The access mode specified is invalid."
            Case &HBFFE0026
                sErrStr = "The event type specified is invalid for the specified resource."
            Case &HBFFE0027
                sErrStr = "The mechanism specified for the event is invalid."
            Case &HBFFE0028
                sErrStr = "A handler is not currently installed for the specified event.  The session cannot be enabled for the VI_Hndlr mode of the callback mechanism."
            Case &HBFFE0029
                sErrStr = "The specified handler reference and/or the user context value does not match the installed handler."
            Case &HBFFE002A
                sErrStr = "The event context specified is invalid."
            Case &HBFFE0030
                sErrStr = "Abort error."
            Case &HBFFE0034
                sErrStr = "A violation of raw write protocol occurred during a transfer."
            Case &HBFFE0035
                sErrStr = "A violation of raw read protocol occurred during a transfer."
            Case &HBFFE0036
                sErrStr = "Output protocol error occurred during transfer."
            Case &HBFFE0037
                sErrStr = "Input protocol error occurred during transfer."
            Case &HBFFE0038
                sErrStr = "A bus error occurred during transfer."
            Case &HBFFE003A
                sErrStr = "The setup specified is invalid, possibly due to attributes being set to an inconsistent state, or some implementation-specific configuration file is corrupt or does not exist."
            Case &HBFFE003B
                sErrStr = "Unable to queue read or write operation."
            Case &HBFFE003C
                sErrStr = "Insufficient system resources to open a session or to allocate the buffer(s) or memory block of the specified size."
            Case &HBFFE003D
                sErrStr = "The system cannot set the buffer for the given mask, or the specified mask does not specify a valid flush operation on the read/write resource."
            Case &HBFFE003E
                sErrStr = "Could not perform read/write function because of an I/O error, or an unknown I/O error occurred during transfer."
            Case &HBFFE003F
                sErrStr = "The format specified is invalid for the current argument."
            Case &HBFFE0041
                sErrStr = "The format specifier is not supported for the current argument type."
            Case &HBFFE0042
                sErrStr = "The specified trigger line is in use."
            Case &HBFFE004A
                sErrStr = "A service request has not been received for the session."
            Case &HBFFE004E
                sErrStr = "The address space specified is invalid."
            Case &HBFFE0051
                sErrStr = "The offset specified is invalid."
            Case &HBFFE0054
                sErrStr = "The offset specified is not accessible."
            Case &HBFFE0057
                sErrStr = "The specified session is not currently mapped."
            Case &HBFFE005F
                sErrStr = "No listeners are detected. (Both NRFD and NDAC are deasserted.)"
            Case &HBFFE0060
                sErrStr = "The session is referring to something other than the controller in charge."
            Case &HBFFE0067
                sErrStr = "The operation specified is not supported by this hardware."
            Case &HBFFE006A
                sErrStr = "A parity error occurred during transfer."
            Case &HBFFE006B
                sErrStr = "A framing error occurred during transfer."
            Case &HBFFE006C
                sErrStr = "An overrun error occurred during transfer.  A character was not read from the hardware before the next character arrived."
            Case &HBFFE0076
                sErrStr = "The specified width is not supported by this hardware."
            Case &HBFFE0078
                sErrStr = "Invalid parameter."
            Case &HBFFE0079
                sErrStr = "The protocol specified is invalid."
            Case &HBFFE007B
                sErrStr = "The specified size is invalid."
            Case &HBFFE0080
                sErrStr = "The specified session already contains a mapped window."
            Case &HBFFE0081
                sErrStr = "The given operation is not implemented."
            Case &HBFFE0083
                sErrStr = "The length specified is invalid."
            Case &HBFFE009C
                sErrStr = "Session locked."
            Case &HBFFE009D
                sErrStr = "The device does not export any memory."
            Case Else
                sErrStr = "Unknown VISA Error!"
        End Select
        Return sErrStr
    End Function

#End Region
End Class
