Option Strict On
Option Explicit On

Namespace Stubs

    ''' <summary>
    ''' Stand-in: the multi-wavelength meter at GPIB0::10, a device. It measures the wavelength the
    ''' bench's laser emits and answers in metres; without light it answers SCPI's not-a-number.
    ''' </summary>
    Friend Class WavelengthMeter
        Inherits ScpiInstrument

        Protected Overrides ReadOnly Property Identity As String
            Get
                Return "Agilent Technologies,86122A,US00000003,A.02.03"
            End Get
        End Property

        Protected Overrides Sub Execute(ByVal sHeader As String, ByVal sArgument As String)
            If sHeader = "MEAS:SCAL:POW:WAV?" Then
                Reply(If(Bench.Laser.OutputOn, Scientific(Bench.Laser.EmittedWavelength(Bench.Now()) * 0.000000001), "+9.91000000E+037"))
            End If
        End Sub

    End Class

End Namespace
