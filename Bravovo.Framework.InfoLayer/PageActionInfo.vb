''' <summary>
''' Describes one action on a page: its name, type, referenced page, image, view and code strings,
''' an options string, and flags for reloading, parent reloading, offline availability, needing a
''' record, server execution and double-click. The constructor starts every string as an empty
''' string and every flag as False. The properties store values without checks, and Copy overwrites
''' all thirteen fields from another instance. PageInfo keeps these objects in its Actions list and
''' as its open and close actions, and finds them by Name.
''' </summary>
<Serializable> _
Public Class PageActionInfo
    Private m_name As String
    Private m_type As String
    Private m_refPage As String
    Private m_reload As Boolean
    Private m_image As String
    Private m_reloadParent As Boolean
    Private m_availableOffline As Boolean
    Private m_recordRequired As Boolean
    Private m_actionView As String
    Private m_actionCode As String
    Private m_serverAction As Boolean
    Private m_onDoubleClick As Boolean
    ''' <summary>
    ''' Free-form options text. Unlike PageFieldInfo and PageInfo, this class has no GetOption
    ''' method to parse it.
    ''' </summary>
    Private m_options As String

    ''' <summary>
    ''' Strings start as empty rather than Nothing, so a new instance can be compared, concatenated
    ''' or copied without null checks.
    ''' </summary>
    Public Sub New()
        m_name = ""
        m_type = ""
        m_refPage = ""
        m_reload = False
        m_image = ""
        m_reloadParent = False
        m_availableOffline = False
        m_recordRequired = False
        m_actionView = ""
        m_actionCode = ""
        m_serverAction = False
        m_onDoubleClick = False
        m_options = ""
    End Sub

    Public Property Name() As String
        Get
            Return m_name
        End Get
        Set(ByVal Value As String)
            m_name = Value
        End Set
    End Property

    Public Property Type() As String
        Get
            Return m_type
        End Get
        Set(ByVal Value As String)
            m_type = Value
        End Set
    End Property

    Public Property ReferencePage() As String
        Get
            Return m_refPage
        End Get
        Set(ByVal Value As String)
            m_refPage = Value
        End Set
    End Property

    Public Property Reload() As Boolean
        Get
            Return m_reload
        End Get
        Set(ByVal Value As Boolean)
            m_reload = Value
        End Set
    End Property

    Public Property Image() As String
        Get
            Return m_image
        End Get
        Set(ByVal Value As String)
            m_image = Value
        End Set
    End Property

    Public Property ReloadParent() As Boolean
        Get
            Return m_reloadParent
        End Get
        Set(ByVal Value As Boolean)
            m_reloadParent = Value
        End Set
    End Property

    Public Property AvailableOffline() As Boolean
        Get
            Return m_availableOffline
        End Get
        Set(ByVal Value As Boolean)
            m_availableOffline = Value
        End Set
    End Property

    Public Property RecordRequired() As Boolean
        Get
            Return m_recordRequired
        End Get
        Set(ByVal Value As Boolean)
            m_recordRequired = Value
        End Set
    End Property

    Public Property ActionView() As String
        Get
            Return m_actionView
        End Get
        Set(ByVal Value As String)
            m_actionView = Value
        End Set
    End Property

    Public Property ActionCode() As String
        Get
            Return m_actionCode
        End Get
        Set(ByVal Value As String)
            m_actionCode = Value
        End Set
    End Property

    Public Property ServerAction() As Boolean
        Get
            Return m_serverAction
        End Get
        Set(ByVal Value As Boolean)
            m_serverAction = Value
        End Set
    End Property

    Public Property OnDoubleClick() As Boolean
        Get
            Return m_onDoubleClick
        End Get
        Set(ByVal Value As Boolean)
            m_onDoubleClick = Value
        End Set
    End Property

    Public Property Options() As String
        Get
            Return m_options
        End Get
        Set(ByVal Value As String)
            m_options = Value
        End Set
    End Property

    ''' <summary>
    ''' Every member is a string or a Boolean, so after this call the two instances share nothing
    ''' mutable, and setting a property on one leaves the other unchanged. Passing Nothing throws a
    ''' NullReferenceException on the first property read, before any field changes.
    ''' </summary>
    Public Sub Copy(action_ As PageActionInfo)
        m_name = action_.Name
        m_type = action_.Type
        m_refPage = action_.ReferencePage
        m_reload = action_.Reload
        m_image = action_.Image
        m_reloadParent = action_.ReloadParent
        m_availableOffline = action_.AvailableOffline
        m_recordRequired = action_.RecordRequired
        m_actionView = action_.ActionView
        m_actionCode = action_.ActionCode
        m_serverAction = action_.ServerAction
        m_onDoubleClick = action_.OnDoubleClick
        m_options = action_.Options
    End Sub
End Class
