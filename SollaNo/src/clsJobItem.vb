''' <summary>
''' Two plain holder classes: clsJobItem carries a job's identifier, name, message frequency, last
''' message time and an integer type, while tJobResult pairs a result message with an integer type
''' whose default depends on which constructor is used.
''' </summary>
Public Class clsJobItem

    Private m_iJobID As Integer
    Private m_sJobName As String
    Private m_iMsgFrequency As Integer
    ''' <summary>
    ''' Until LastMsg is set this holds DateTime.MinValue, the default for an unassigned DateTime
    ''' field.
    ''' </summary>
    Private m_dLastMsg As DateTime
    Private intType As Integer

    Public Property Type() As Integer
        Get
            Return intType
        End Get
        Set(ByVal Value As Integer)
            intType = Value
        End Set
    End Property

    ''' <summary>
    ''' The ID is stored as an Integer but exposed as a String, so the setter converts with CInt: a
    ''' non-numeric value throws InvalidCastException, and "3.7" is rounded to 4.
    ''' </summary>
    Public Property JobID() As String
        Get
            Return CStr(m_iJobID)
        End Get
        Set(ByVal Value As String)
            m_iJobID = CInt(Value)
        End Set
    End Property

    Public Property JobName() As String
        Get
            Return m_sJobName
        End Get
        Set(ByVal Value As String)
            m_sJobName = Value
        End Set
    End Property
    Public Property MsgFrequency() As Integer
        Get
            Return m_iMsgFrequency
        End Get
        Set(ByVal Value As Integer)
            m_iMsgFrequency = Value
        End Set
    End Property
    Public Property LastMsg() As DateTime
        Get
            Return m_dLastMsg
        End Get
        Set(ByVal Value As DateTime)
            m_dLastMsg = Value
        End Set
    End Property

End Class

Public Class tJobResult

    Private strMessage As String
    Private intType As Integer

    ''' <summary>
    ''' With no arguments the message is empty and Type is 1, whereas the one-argument constructor
    ''' sets Type to 0.
    ''' </summary>
    Public Sub New()
        strMessage = ""
        intType = 1
    End Sub

    Public Sub New(ByVal strNewMessage As String)
        strMessage = strNewMessage
        intType = 0
    End Sub

    Public Sub New(ByVal strNewMessage As String, ByVal intNewType As Integer)
        strMessage = strNewMessage
        intType = intNewType
    End Sub

    Public Property Message() As String
        Get
            Return strMessage
        End Get
        Set(ByVal Value As String)
            strMessage = Value
        End Set
    End Property

    Public Property Type() As Integer
        Get
            Return intType
        End Get
        Set(ByVal Value As Integer)
            intType = Value
        End Set
    End Property

End Class
