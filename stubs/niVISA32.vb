Option Strict On
Option Explicit On

Imports Stubs

''' <summary>
''' Stand-in: the VISA library's functions and attributes as the project's VISA layer calls them,
''' routing each session to a simulated GPIB instrument of the bench (the laser at GPIB0::20, the
''' wavelength meter at GPIB0::10). Functions return VISA status codes; buffers and outputs are
''' passed ByRef.
''' </summary>
Public Module niVISA32

    Public Const VI_SUCCESS As Integer = 0
    Public Const VI_ERROR_INV_OBJECT As Integer = &HBFFF000E
    Public Const VI_ERROR_RSRC_NFOUND As Integer = &HBFFF0011
    Public Const VI_ERROR_TMO As Integer = &HBFFF0015
    Public Const VI_ATTR_TERMCHAR As Integer = &H3FFF0018
    Public Const VI_ATTR_TMO_VALUE As Integer = &H3FFF001A
    Public Const VI_ATTR_TERMCHAR_EN As Integer = &H3FFF0038

    Private ReadOnly m_Resources As New Dictionary(Of String, ScpiInstrument) From {
        {"GPIB0::20::INSTR", Bench.Laser}, {"GPIB0::10::INSTR", Bench.Wavemeter}}
    ''' <summary>
    ''' Open instrument sessions, and the part of a reply that a read left unread.
    ''' </summary>
    Private ReadOnly m_Sessions As New Dictionary(Of Integer, ScpiInstrument)
    Private ReadOnly m_Unread As New Dictionary(Of Integer, String)
    Private ReadOnly m_FindLists As New Dictionary(Of Integer, Queue(Of String))
    Private m_NextHandle As Integer = 1

    Private Function NewHandle() As Integer
        SyncLock m_Sessions
            m_NextHandle += 1
            Return m_NextHandle
        End SyncLock
    End Function

    Private Function Session(ByVal vi As Integer) As ScpiInstrument
        SyncLock m_Sessions
            Dim oInstrument As ScpiInstrument = Nothing
            m_Sessions.TryGetValue(vi, oInstrument)
            Return oInstrument
        End SyncLock
    End Function

    Public Function viOpenDefaultRM(ByRef sesn As Integer) As Integer
        sesn = NewHandle()
        Return VI_SUCCESS
    End Function

    Public Function viOpen(ByVal sesn As Integer, ByVal desc As String, ByVal mode As Integer, ByVal timeout As Integer, ByRef vi As Integer) As Integer
        Dim sName As String = desc.Trim().ToUpperInvariant()
        If Not sName.EndsWith("::INSTR") Then sName &= "::INSTR"
        If Not m_Resources.ContainsKey(sName) Then Return VI_ERROR_RSRC_NFOUND
        vi = NewHandle()
        SyncLock m_Sessions
            m_Sessions(vi) = m_Resources(sName)
            m_Unread(vi) = ""
        End SyncLock
        Return VI_SUCCESS
    End Function

    Public Function viClose(ByVal vi As Integer) As Integer
        SyncLock m_Sessions
            m_Sessions.Remove(vi)
            m_Unread.Remove(vi)
            m_FindLists.Remove(vi)
        End SyncLock
        Return VI_SUCCESS
    End Function

    Public Function viClear(ByVal vi As Integer) As Integer
        Dim oInstrument As ScpiInstrument = Session(vi)
        If oInstrument Is Nothing Then Return VI_ERROR_INV_OBJECT
        oInstrument.Clear()
        SyncLock m_Sessions
            m_Unread(vi) = ""
        End SyncLock
        Return VI_SUCCESS
    End Function

    Public Function viReadSTB(ByVal vi As Integer, ByRef status As Short) As Integer
        Dim oInstrument As ScpiInstrument = Session(vi)
        If oInstrument Is Nothing Then Return VI_ERROR_INV_OBJECT
        status = CShort(oInstrument.StatusByte())
        Return VI_SUCCESS
    End Function

    ''' <summary>
    ''' Every attribute and value is ignored and success is returned, so timeout and termination
    ''' settings have no effect here, unlike VISA, which applies them to the session.
    ''' </summary>
    Public Function viSetAttribute(ByVal vi As Integer, ByVal attribute As Integer, ByVal value As Integer) As Integer
        Return VI_SUCCESS
    End Function

    Public Function viWrite(ByVal vi As Integer, ByVal buf As String, ByVal count As Integer, ByRef retCount As Integer) As Integer
        Dim oInstrument As ScpiInstrument = Session(vi)
        If oInstrument Is Nothing Then Return VI_ERROR_INV_OBJECT
        oInstrument.Write(buf.Substring(0, count))
        retCount = count
        Return VI_SUCCESS
    End Function

    ''' <summary>
    ''' Fills buf with up to count characters of the next reply, padded with spaces as the
    ''' caller's buffer was; the rest of a longer reply waits for the next read.
    ''' </summary>
    Public Function viRead(ByVal vi As Integer, ByRef buf As String, ByVal count As Integer, ByRef retCount As Integer) As Integer
        Dim oInstrument As ScpiInstrument = Session(vi)
        If oInstrument Is Nothing Then Return VI_ERROR_INV_OBJECT
        Dim sReply As String
        SyncLock m_Sessions
            sReply = m_Unread(vi)
            If sReply = "" Then sReply = oInstrument.Read()
            If sReply Is Nothing Then
                retCount = 0
                ' The timeout is reported at once when no reply waits, where VISA would first wait
                ' out the session's timeout.
                Return VI_ERROR_TMO
            End If
            m_Unread(vi) = If(sReply.Length > count, sReply.Substring(count), "")
        End SyncLock
        retCount = Math.Min(count, sReply.Length)
        buf = sReply.Substring(0, retCount).PadRight(count)
        Return VI_SUCCESS
    End Function

    Public Function viVPrintf(ByVal vi As Integer, ByVal writeFmt As String, ByVal params As Integer) As Integer
        ' The format string is sent as it stands and params is ignored, whereas VISA's viVPrintf
        ' expands format specifiers from its argument list.
        Return viWrite(vi, writeFmt, writeFmt.Length, 0)
    End Function

    Public Function viVScanf(ByVal vi As Integer, ByVal readFmt As String, ByRef params As Object) As Integer
        Dim sReading As String = ""
        Dim iStatus As Integer = viRead(vi, sReading, 4096, 0)
        ' readFmt is ignored, and the padded reply comes back trimmed as one string rather than as
        ' values parsed by the format, as in VISA.
        params = sReading.TrimEnd()
        Return iStatus
    End Function

    ''' <summary>
    ''' Finds the resources whose names begin with expr up to its "?*" wildcard.
    ''' </summary>
    Public Function viFindRsrc(ByVal sesn As Integer, ByVal expr As String, ByRef findList As Integer, ByRef retCount As Integer, ByRef instrDesc As String) As Integer
        ' expr is matched as a plain prefix once "?*" is removed, not as the regular expression
        ' VISA takes.
        Dim sPrefix As String = expr.Replace("?*", "").ToUpperInvariant()
        Dim oMatches As New Queue(Of String)
        For Each sName As String In m_Resources.Keys
            If sName.StartsWith(sPrefix) Then oMatches.Enqueue(sName)
        Next
        retCount = oMatches.Count
        If retCount = 0 Then Return VI_ERROR_RSRC_NFOUND
        instrDesc = oMatches.Dequeue()
        findList = NewHandle()
        SyncLock m_Sessions
            m_FindLists(findList) = oMatches
        End SyncLock
        Return VI_SUCCESS
    End Function

    Public Function viFindNext(ByVal findList As Integer, ByRef instrDesc As String) As Integer
        SyncLock m_Sessions
            Dim oMatches As Queue(Of String) = Nothing
            If Not m_FindLists.TryGetValue(findList, oMatches) OrElse oMatches.Count = 0 Then Return VI_ERROR_RSRC_NFOUND
            instrDesc = oMatches.Dequeue()
        End SyncLock
        Return VI_SUCCESS
    End Function

End Module
