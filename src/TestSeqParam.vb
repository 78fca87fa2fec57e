''' <summary>
''' Test sequence parameters.
''' </summary>
Friend Class TestSeqParam
    ''' <summary>
    ''' The numbers of the VISA layer's refusals while a measurement command (1000) or query
    ''' (1001) is still pending; a test retries the step.
    ''' </summary>
    Public Enum eRalvitraErrCodes
        eErrMeasFault = 1000
        eErrMeasPortNoResponse = 1001
    End Enum
End Class
