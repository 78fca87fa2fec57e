' Holds a fixed-length window of Doubles: Add shifts every element one slot toward index 0,
' discarding the first, and writes the new value at the end.
Option Strict On
Option Explicit On

Namespace FIFO
Public Class fifoDouble

    Private m_adValue() As Double

    Sub Clear(Optional ByVal iSize As Integer = 0)
        Size(iSize, True)
    End Sub

    ''' <summary>
    ''' A size of zero gives a one-element array, and shrinking with Preserve drops the highest
    ''' slots.
    ''' </summary>
    Sub Size(ByVal iSize As Integer, Optional ByVal bClear As Boolean = False)
        If iSize <> 0 Then

            If bClear Then
                ReDim m_adValue(iSize - 1)
            Else
                ReDim Preserve m_adValue(0 To (iSize - 1))
            End If

        Else
            ReDim m_adValue(0)
        End If

    End Sub

    ''' <summary>
    ''' For example, [a,b,c] becomes [b,c,d] after Add(d).
    ''' </summary>
    Sub Add(ByVal dValue As Double)
        Dim iLoop As Integer = 0

        For iLoop = 0 To (m_adValue.GetUpperBound(0) - 1)
            m_adValue(iLoop) = m_adValue(iLoop + 1)
        Next iLoop

        m_adValue(iLoop) = dValue

    End Sub

    Function GetArray() As Double()
        Return m_adValue
    End Function

    Sub New(Optional ByVal iSize As Integer = 0)
        Size(iSize, True)
    End Sub

End Class
End Namespace
