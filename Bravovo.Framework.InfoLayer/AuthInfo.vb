' Carries the login state of one user session: credentials, session and offline tokens, role,
' permissions, layout and time zone settings, plus an optional license. Every string field starts
' as an empty string rather than Nothing, and the login time is stamped when the object is
' created, so a fresh instance can be read before any setter runs. The properties are plain
' pass-throughs with no checks. Sanitize is the only member that alters values, and it runs only
' when a caller invokes it after the fields are filled.
Imports Bravovo.Framework.LoggingLayer

Public Class AuthInfo
    Private m_username As String = ""
    Private m_password As String = ""
    Private m_sessionID As String = ""
    Private m_remember As Boolean = False
    Private m_appSecret As String = ""
    Private m_offlineAuth As String = ""
    Private m_type As Integer = 0
    ''' <summary>
    ''' Stamped from the local clock (Now) when the instance is constructed; it changes only if
    ''' LoginTime is set later.
    ''' </summary>
    Private m_loginTime As DateTime = Now
    Private m_instance As String = ""
    Private m_permissions As String = ""
    Private m_role As String = ""
    Private m_userData As String = ""
    Private m_layout As String = ""
    Private m_tz As Integer = 0
    ''' <summary>
    ''' The only field left as Nothing by default, so code reading License must allow for a missing
    ''' license.
    ''' </summary>
    Private m_lic As LicenseInfo = Nothing
    Private m_screenType As String = ""

    Property Username() As String
        Get
            Return m_username
        End Get
        Set(ByVal Value As String)
            m_username = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored and returned exactly as set; no hashing or masking happens in this class.
    ''' </summary>
    Property Password() As String
        Get
            Return m_password
        End Get
        Set(ByVal Value As String)
            m_password = Value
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

    Property OfflineAuth() As String
        Get
            Return m_offlineAuth
        End Get
        Set(ByVal Value As String)
            m_offlineAuth = Value
        End Set
    End Property

    Property AppSecret() As String
        Get
            Return m_appSecret
        End Get
        Set(ByVal Value As String)
            m_appSecret = Value
        End Set
    End Property

    Property Remember() As Boolean
        Get
            Return m_remember
        End Get
        Set(ByVal Value As Boolean)
            m_remember = Value
        End Set
    End Property

    Property Type() As Integer
        Get
            Return m_type
        End Get
        Set(ByVal Value As Integer)
            m_type = Value
        End Set
    End Property

    Property LoginTime() As DateTime
        Get
            Return m_loginTime
        End Get
        Set(ByVal Value As DateTime)
            m_loginTime = Value
        End Set
    End Property

    Property Instance() As String
        Get
            Return m_instance
        End Get
        Set(ByVal Value As String)
            m_instance = Value
        End Set
    End Property

    Property Role() As String
        Get
            Return m_role
        End Get
        Set(ByVal Value As String)
            m_role = Value
        End Set
    End Property

    Property Permissions() As String
        Get
            Return m_permissions
        End Get
        Set(ByVal Value As String)
            m_permissions = Value
        End Set
    End Property

    Property UserData() As String
        Get
            Return m_userData
        End Get
        Set(ByVal Value As String)
            m_userData = Value
        End Set
    End Property

    Property Layout() As String
        Get
            Return m_layout
        End Get
        Set(ByVal Value As String)
            m_layout = Value
        End Set
    End Property

    Property TZ() As Integer
        Get
            Return m_tz
        End Get
        Set(ByVal Value As Integer)
            m_tz = Value
        End Set
    End Property

    Property License() As LicenseInfo
        Get
            Return m_lic
        End Get
        Set(ByVal Value As LicenseInfo)
            m_lic = Value
        End Set
    End Property

    Property ScreenType() As String
        Get
            Return m_screenType
        End Get
        Set(ByVal Value As String)
            m_screenType = Value
        End Set
    End Property

    ''' <summary>
    ''' Runs four string fields through SecurityHelper.SanitizeString and writes each result back in
    ''' place. Session ID, app secret, offline token, role, permissions, user data and layout are
    ''' left as they are. Calling it twice passes already processed values through the helper again.
    ''' </summary>
    Public Sub Sanitize()
        m_instance = SecurityHelper.SanitizeString(m_instance)
        m_username = SecurityHelper.SanitizeString(m_username)
        m_password = SecurityHelper.SanitizeString(m_password)
        m_screenType = SecurityHelper.SanitizeString(m_screenType)
    End Sub
End Class
