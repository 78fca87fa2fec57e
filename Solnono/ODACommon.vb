Option Strict On
Option Explicit On

Namespace InstrumentObjects

    ''' <summary>
    ''' The enums and the status entry shared by the engine, its tests and its host.
    ''' </summary>
    Public Class ODACommon

        Public Enum enumTestType
            eGD
            eGD_CD
            eCD_PMD
            eDriftMonitor
            eQuickModBias
            eMeasureLength
            eWavelengthCorrection
            ePDACalibration
        End Enum

        Public Enum enumStatus
            eInProgress
            eComplete
            eAborted
        End Enum

        Public Enum enumHeaterCode
            OnTarget
            SlightlyLow
            SlightlyHigh
            InHold
            Warming
        End Enum

        Public Enum enumTLSSettlingProbability
            OK
            IffyClose
            TooClose
        End Enum

        Public Enum enumAcquisitionMode
            eAbsoluteReference
            eRelativeReference
            eDriftMonitor
            eQuickModBias
            eMeasureLength
        End Enum

        Public Enum enumLaserMode
            eSTEPPED
            eSWEPT
        End Enum

        Public Enum enumEngineState
            eIdle
            eInitialization
            eRunning
            eLZ_InProgress
        End Enum

        Public Enum enumOnOff
            eOff
            eOn
        End Enum

        ''' <summary>
        ''' Every mode but eSWEPT runs the stepped test.
        ''' </summary>
        Public Enum eDispersionMode
            eSTEPPED
            ePMD
            eSWEPT
        End Enum

        ''' <summary>
        ''' The values equal tstObject.enumTestPort (all ports 0, port 1, port 2).
        ''' </summary>
        Public Enum ePortsEnabled
            eBoth = 0
            ePort1 = 1
            ePort2 = 2
        End Enum

        Public Enum eTriggerType
            eSingle
            eContinuous
        End Enum

        ''' <summary>
        ''' The VISA status numbers of a read I/O error and of a time-out.
        ''' </summary>
        Public Enum ePNAError
            eIOReadError = &HBFFF003E
            eReadTimeoutError = &HBFFF0015
        End Enum

        <Serializable()> _
        Public Class StatusEntry
            Public MessageType As EventLogEntryType = EventLogEntryType.Information
            Public Summary As String = ""
            Public Detail As String = ""

            Public Sub New()
            End Sub

            Public Sub New(ByVal eType As EventLogEntryType, ByVal sSummary As String, ByVal sDetail As String)
                MessageType = eType
                Summary = sSummary
                Detail = sDetail
            End Sub
        End Class

    End Class

    ''' <summary>
    ''' Thrown by a setting's setter for a value outside its valid range.
    ''' </summary>
    Public Class ODAValidationException
        Inherits ApplicationException

        Public Sub New(ByVal sMessage As String)
            MyBase.New(sMessage)
        End Sub
    End Class

End Namespace
