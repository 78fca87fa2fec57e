' Computes group delay as (dMean / 360) / dCWFrequency, so 90 and 1e6 give 2.5e-7, and a zero
' frequency yields infinity rather than an exception.
Option Explicit On

Imports Microsoft.VisualBasic.Interaction

Friend Module modMain

    Public Function CalculateGroupDelay_Fixed(ByVal dMean As Double, ByVal dCWFrequency As Double) As Double
        Try
            Return ((dMean / 360) * (1 / dCWFrequency))
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function
    Public Function CalculateGroupDelay_Scanned() As Double

    End Function

End Module
