''' <summary>
''' Records which session and user a numbered thread belongs to. The constructor sets the ID,
''' session ID and username, while Created is stamped from the local clock (Now) when the instance
''' is built and changes only if a caller sets it. All four properties are plain pass-throughs with
''' no checks.
''' </summary>
Public Class ThreadInfo
    Private m_id As Integer = 0
    Private m_created As DateTime = Now
    Private m_sessionID As String = ""
    Private m_username As String = ""

    Public Sub New(ByVal id_ As Integer, ByVal sessionid_ As String, ByVal username_ As String)
        m_id = id_
        m_sessionID = sessionid_
        m_username = username_
    End Sub

    Property ID() As Integer
        Get
            Return m_id
        End Get
        Set(ByVal Value As Integer)
            m_id = Value
        End Set
    End Property

    Property Created() As DateTime
        Get
            Return m_created
        End Get
        Set(ByVal Value As DateTime)
            m_created = Value
        End Set
    End Property

    Property Username() As String
        Get
            Return m_username
        End Get
        Set(ByVal Value As String)
            m_username = Value
        End Set
    End Property

    Property SessionID() As String
        Get
            Return m_sessionID
        End Get
        Set(ByVal Value As String)
            m_sessionID = Value
        End Set
    End Property
End Class
