''' <summary>
''' Defines the application's exception types, each an ApplicationException whose constructor stores
''' its arguments in private fields that read-only properties expose afterwards. The base class is
''' built with its default constructor, so the text given to New surfaces only through the
''' overridden Message property. Besides the message, some types carry an integer error number, one
''' carries a connection category and one carries a maximum sweep count.
''' </summary>
Public Class ODA_Exception
    Inherits ApplicationException

#Region " Private Data Members "
    ''' <summary>
    ''' These are set once in the constructor and never changed, so Number and Message return
    ''' exactly what was passed in.
    ''' </summary>
    Dim m_Message As String, m_Number As Integer
#End Region

#Region " Constructor "
    ''' <summary>
    ''' Nothing is validated, so a null message makes Message return Nothing.
    ''' </summary>
    Public Sub New(ByVal ErrorNumber As Integer, ByVal ErrorMessage As String)
        m_Number = ErrorNumber
        m_Message = ErrorMessage
    End Sub
#End Region

#Region " Properties "
    Public Overrides ReadOnly Property Message() As String
        Get
            Return m_Message
        End Get
    End Property

    Public ReadOnly Property Number() As Integer
        Get
            Return m_Number
        End Get
    End Property
#End Region

End Class
''' <summary>
''' Carries only a message, with no error number.
''' </summary>
Public Class ODA_FileIOException
    Inherits ApplicationException

#Region " Private Data Members "
    Dim m_Message As String
#End Region

#Region " Constructor "
    Public Sub New(ByVal ErrorMessage As String)
        m_Message = ErrorMessage
    End Sub
#End Region

#Region " Properties "
    Public Overrides ReadOnly Property Message() As String
        Get
            Return m_Message
        End Get
    End Property
#End Region

End Class

''' <summary>
''' Carries only a message; MiniLLInterpolate throws it on bad arguments with the code written into
''' the text, as in "1500 - ...", and its handler throws it again.
''' </summary>
Public Class ODA_InvalidSettingException
    Inherits ApplicationException

#Region " Private Data Members "
    Dim m_Message As String
#End Region

#Region " Constructor "
    Public Sub New(ByVal ErrorMessage As String)
        m_Message = ErrorMessage
    End Sub
#End Region

#Region " Properties "
    Public Overrides ReadOnly Property Message() As String
        Get
            Return m_Message
        End Get
    End Property
#End Region

End Class
''' <summary>
''' Adds a category from enumCEType alongside the number and message, so handlers can tell the two
''' enum cases apart.
''' </summary>
Public Class ODA_ConnectionException
    Inherits ApplicationException


    Enum enumCEType
        TriggerLine = 0
        NoSignalDetected = 1
    End Enum
#Region " Private Data Members "
    ''' <summary>
    ''' The category is stored as its Integer value and turned back into enumCEType by the CEType
    ''' property, so a value outside the enum's two members comes back unchanged as a plain number.
    ''' </summary>
    Dim m_Message As String, m_Number As Integer, m_CEType As Integer
#End Region

#Region " Constructor "
    Public Sub New(ByVal ErrorNumber As Integer, ByVal ErrorMessage As String, ByVal CEType As enumCEType)
        m_Number = ErrorNumber
        m_Message = ErrorMessage
        m_CEType = CEType
    End Sub
#End Region

#Region " Properties "
    Public Overrides ReadOnly Property Message() As String
        Get
            Return m_Message
        End Get
    End Property

    Public ReadOnly Property Number() As Integer
        Get
            Return m_Number
        End Get
    End Property

    Public ReadOnly Property CEType() As enumCEType
        Get
            Return CType(m_CEType, enumCEType)
        End Get
    End Property
#End Region

End Class
''' <summary>
''' Has the same shape as ODA_Exception, an error number plus a message, but is a separate type so
''' it can be caught on its own.
''' </summary>
Public Class ODA_SettingsConflictException
    Inherits ApplicationException

#Region " Private Data Members "
    Dim m_Message As String, m_Number As Integer
#End Region

#Region " Constructor "
    Public Sub New(ByVal ErrorNumber As Integer, ByVal ErrorMessage As String)
        m_Number = ErrorNumber
        m_Message = ErrorMessage
    End Sub
#End Region

#Region " Properties "
    Public Overrides ReadOnly Property Message() As String
        Get
            Return m_Message
        End Get
    End Property

    Public ReadOnly Property Number() As Integer
        Get
            Return m_Number
        End Get
    End Property

#End Region

End Class
''' <summary>
''' Holds an error number plus a message, and is caught separately from the other types.
''' </summary>
Public Class ODA_PNAException
    Inherits ApplicationException

#Region " Private Data Members "
    Dim m_Message As String, m_Number As Integer
#End Region

#Region " Constructor "
    Public Sub New(ByVal ErrorNumber As Integer, ByVal ErrorMessage As String)
        m_Number = ErrorNumber
        m_Message = ErrorMessage
    End Sub
#End Region

#Region " Properties "
    Public Overrides ReadOnly Property Message() As String
        Get
            Return m_Message
        End Get
    End Property

    Public ReadOnly Property Number() As Integer
        Get
            Return m_Number
        End Get
    End Property
#End Region

End Class

''' <summary>
''' Holds an error number plus a message, with the same structure as ODA_PNAException.
''' </summary>
Public Class ODA_VISAException
    Inherits ApplicationException

#Region " Private Data Members "
    Dim m_Message As String, m_Number As Integer
#End Region

#Region " Constructor "
    Public Sub New(ByVal ErrorNumber As Integer, ByVal ErrorMessage As String)
        m_Number = ErrorNumber
        m_Message = ErrorMessage
    End Sub
#End Region

#Region " Properties "
    Public Overrides ReadOnly Property Message() As String
        Get
            Return m_Message
        End Get
    End Property

    Public ReadOnly Property Number() As Integer
        Get
            Return m_Number
        End Get
    End Property
#End Region

End Class
''' <summary>
''' Carries a maximum sweep count instead of an error number, readable through MaxSweepCount.
''' </summary>
Public Class ODA_TLSMaxSweepsException
    Inherits ApplicationException

#Region " Private Data Members "
    Dim m_Message As String, m_MaxSweepCount As Integer
#End Region

#Region " Constructor "
    Public Sub New(ByVal ErrorMessage As String, ByVal MaxSweeps As Integer)
        m_Message = ErrorMessage
        m_MaxSweepCount = MaxSweeps
    End Sub
#End Region

#Region " Properties "
    Public Overrides ReadOnly Property Message() As String
        Get
            Return m_Message
        End Get
    End Property

    Public ReadOnly Property MaxSweepCount() As Integer
        Get
            Return m_MaxSweepCount
        End Get
    End Property

#End Region

End Class
