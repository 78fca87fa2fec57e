Option Strict On
Option Explicit On

Namespace SmoothFIR

    ''' <summary>
    ''' A finite impulse response smoother.
    ''' </summary>
    Public Class Filter

        ''' <summary>
        ''' Convolves adData with adKernel where the two fully overlap, so adSmoothed holds
        ''' N - K + 1 points for N data points and K taps.
        ''' </summary>
        Public Sub Smooth(ByVal adData() As Double, ByVal adKernel() As Double, ByRef adSmoothed() As Double)
            Dim iTaps As Integer = adKernel.Length
            Dim adResult(adData.Length - iTaps) As Double
            For i As Integer = 0 To adResult.GetUpperBound(0)
                For k As Integer = 0 To iTaps - 1
                    adResult(i) += adKernel(k) * adData(i + iTaps - 1 - k)
                Next
            Next
            adSmoothed = adResult
        End Sub

    End Class

End Namespace
