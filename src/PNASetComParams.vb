''' <summary>
''' Trigger settings for the analyzer's COM interface, as the analyzer library numbers them.
''' </summary>
Friend Class PNASetComParams
    Public Enum PNASetComTriggerType
        eTriggerTypeImmediate = AgilentPNA835x.NATriggerType.naTriggerTypeGlobal
    End Enum

    Public Enum PNASetComTriggerSignal
        eTriggerSignalInternal = AgilentPNA835x.NATriggerSignal.naTriggerInternal
    End Enum
End Class
