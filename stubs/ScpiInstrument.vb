Option Strict On
Option Explicit On

Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace Stubs

    ''' <summary>
    ''' Stand-in: the message handling common to the simulated GPIB instruments. A message is split
    ''' into its commands at ";", a command that does not start with ":" or "*" continues the path of
    ''' the one before it, and every header node is reduced to its SCPI short form (optional SOURce
    ''' and CHANnel nodes and node suffixes dropped), so "SOURce:CHANnel:WAVElength:SWEep:STATe" and
    ''' "SOUR:CHAN1:WAV:SWE:STAT" are one command. Replies wait in the output queue; the status byte
    ''' follows IEEE 488.2 (bit 4 message available, bit 5 standard event summary).
    ''' </summary>
    Friend MustInherit Class ScpiInstrument

        Private ReadOnly m_Output As New Queue(Of String)
        Private m_ESR As Integer
        Private m_ESE As Integer
        Private m_OpcArmed As Boolean

        ''' <summary>
        ''' Executes one command; queries queue their reply with Reply.
        ''' </summary>
        Protected MustOverride Sub Execute(ByVal sHeader As String, ByVal sArgument As String)

        Protected MustOverride ReadOnly Property Identity As String

        ''' <summary>
        ''' The bench time at which the operation in progress ends; an armed *OPC completes then.
        ''' </summary>
        Protected Overridable ReadOnly Property BusyUntil As Double
            Get
                Return 0
            End Get
        End Property

        Protected Overridable Sub Reset()
        End Sub

        Public Sub Write(ByVal sMessage As String)
            SyncLock Me
                Dim sPath As String = ""
                For Each sCommand As String In sMessage.Split(";"c)
                    sCommand = sCommand.Trim()
                    If sCommand = "" Then Continue For
                    Dim iSpace As Integer = sCommand.IndexOfAny({" "c, ControlChars.Tab})
                    Dim sHeader As String = If(iSpace < 0, sCommand, sCommand.Substring(0, iSpace))
                    Dim sArgument As String = If(iSpace < 0, "", sCommand.Substring(iSpace + 1).Trim())
                    If Not sHeader.StartsWith("*") And Not sHeader.StartsWith(":") Then sHeader = sPath & sHeader
                    sPath = sHeader.Substring(0, sHeader.LastIndexOf(":"c) + 1)
                    sHeader = ShortForm(sHeader)
                    Select Case sHeader
                        Case "*IDN?" : Reply(Identity)
                        Case "*OPC?" : Reply("1")
                        Case "*OPC" : m_OpcArmed = True
                        Case "*CLS" : m_ESR = 0 : m_OpcArmed = False
                        Case "*ESE" : m_ESE = CInt(Number(sArgument))
                        Case "*RST" : Reset()
                        Case Else : Execute(sHeader, sArgument)
                    End Select
                Next
            End SyncLock
        End Sub

        ''' <summary>
        ''' The next reply, or Nothing when none waits.
        ''' </summary>
        Public Function Read() As String
            SyncLock Me
                If m_Output.Count = 0 Then Return Nothing
                Return m_Output.Dequeue()
            End SyncLock
        End Function

        Public Function StatusByte() As Integer
            SyncLock Me
                If m_OpcArmed And BusyUntil <= Bench.Now() Then
                    m_ESR = m_ESR Or 1
                    m_OpcArmed = False
                End If
                Return If((m_ESR And m_ESE) <> 0, &H20, 0) Or If(m_Output.Count > 0, &H10, 0)
            End SyncLock
        End Function

        Public Sub Clear()
            SyncLock Me
                m_Output.Clear()
            End SyncLock
        End Sub

        Protected Sub Reply(ByVal sText As String)
            m_Output.Enqueue(sText & ControlChars.Lf)
        End Sub

        Protected Shared Function Number(ByVal sText As String) As Double
            Dim oMatch As Match = Regex.Match(sText, "[-+]?(\d+\.?\d*|\.\d+)([eE][-+]?\d+)?")
            Return Double.Parse(oMatch.Value, CultureInfo.InvariantCulture)
        End Function

        Protected Shared Function Scientific(ByVal dValue As Double) As String
            Return dValue.ToString("+0.00000000E+000;-0.00000000E+000", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' A node longer than four letters keeps four, or three when the fourth is a vowel.
        ''' </summary>
        Private Shared Function ShortForm(ByVal sHeader As String) As String
            Dim bQuery As Boolean = sHeader.EndsWith("?")
            Dim oNodes As New List(Of String)
            For Each sNode As String In sHeader.TrimStart(":"c).TrimEnd("?"c).ToUpperInvariant().Split(":"c)
                sNode = sNode.TrimEnd("0"c, "1"c, "2"c, "3"c, "4"c, "5"c, "6"c, "7"c, "8"c, "9"c)
                If sNode.Length > 4 And Not sNode.StartsWith("*") Then
                    sNode = sNode.Substring(0, If("AEIOU".IndexOf(sNode(3)) >= 0, 3, 4))
                End If
                If sNode <> "SOUR" And sNode <> "CHAN" Then oNodes.Add(sNode)
            Next
            Return String.Join(":", oNodes) & If(bQuery, "?", "")
        End Function

    End Class

End Namespace
