Option Strict On
Option Explicit On

''' <summary>
''' Working replacement for the native LambdaZero library that predicts when the laser's
''' lambda-zero window runs out. LZP_Clear starts a new history; LZP_Add adds a sample of the
''' window fraction at a time in seconds and estimates, from a least-squares line through the
''' samples since the last clear, the seconds until the window reaches zero.
''' </summary>
Public Module LambdaZero

    ''' <summary>
    ''' The estimate while the history cannot show the window falling: one day.
    ''' </summary>
    Private Const NO_ESTIMATE As Double = 86400

    Private ReadOnly m_Times As New List(Of Double)
    Private ReadOnly m_Windows As New List(Of Double)

    Public Sub LZP_Clear()
        SyncLock m_Times
            m_Times.Clear()
            m_Windows.Clear()
        End SyncLock
    End Sub

    Public Sub LZP_Add(ByVal CurrentTime As Double, ByVal lzw As Double, ByRef TimeRemaining As Double)
        SyncLock m_Times
            m_Times.Add(CurrentTime)
            m_Windows.Add(lzw)
            Dim iCount As Integer = m_Times.Count
            Dim dMeanT, dMeanW, dCovariance, dVariance As Double
            For i As Integer = 0 To iCount - 1
                dMeanT += (m_Times(i) - m_Times(0)) / iCount
                dMeanW += m_Windows(i) / iCount
            Next
            For i As Integer = 0 To iCount - 1
                dCovariance += (m_Times(i) - m_Times(0) - dMeanT) * (m_Windows(i) - dMeanW)
                dVariance += (m_Times(i) - m_Times(0) - dMeanT) ^ 2
            Next
            Dim dSlope As Double = dCovariance / dVariance
            If iCount < 2 OrElse Not dSlope < 0 Then
                TimeRemaining = NO_ESTIMATE
            Else
                ' The line reaches zero at dMeanT - dMeanW / dSlope after the first sample.
                TimeRemaining = Math.Max(0, Math.Min(NO_ESTIMATE, dMeanT - dMeanW / dSlope - (CurrentTime - m_Times(0))))
            End If
        End SyncLock
    End Sub

End Module
