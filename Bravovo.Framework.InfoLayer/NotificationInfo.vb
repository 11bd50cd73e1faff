''' <summary>
''' Holds one notification's recipient, message text, options, sender, instance and expiry date. The
''' single constructor takes all six values, and there is no parameterless form. Each property then
''' reads or replaces its backing field without checks, so Nothing strings and any date pass through
''' unchanged. Unlike the page classes beside it, this class has no Serializable attribute and no
''' Copy method.
''' </summary>
Public Class NotificationInfo
    Private m_sendTo As String
    Private m_message As String
    Private m_options As String
    Private m_sendFrom As String
    Private m_instance As String
    Private m_expires As Date

    Public Sub New(sendTo_ As String, message_ As String, options_ As String, sendFrom_ As String, instance_ As String, expires_ As Date)
        m_sendTo = sendTo_
        m_message = message_
        m_options = options_
        m_sendFrom = sendFrom_
        m_instance = instance_
        m_expires = expires_
    End Sub

    Public Property SendTo As String
        Get
            Return m_sendTo
        End Get
        Set(value As String)
            m_sendTo = value
        End Set
    End Property

    Public Property Message As String
        Get
            Return m_message
        End Get
        Set(value As String)
            m_message = value
        End Set
    End Property

    Public Property Options As String
        Get
            Return m_options
        End Get
        Set(value As String)
            m_options = value
        End Set
    End Property

    Public Property SendFrom As String
        Get
            Return m_sendFrom
        End Get
        Set(value As String)
            m_sendFrom = value
        End Set
    End Property

    Public Property Instance As String
        Get
            Return m_instance
        End Get
        Set(value As String)
            m_instance = value
        End Set
    End Property

    Public Property Expires As Date
        Get
            Return m_expires
        End Get
        Set(value As Date)
            m_expires = value
        End Set
    End Property
End Class
