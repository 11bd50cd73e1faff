Imports System.Xml.Serialization

''' <summary>
''' Fields, Actions and TabList are untyped ArrayLists. The XmlInclude attributes tell XmlSerializer
''' which element types may appear in them, so the list items can be written and read back.
''' </summary>
<XmlInclude(GetType(PageFieldInfo)), XmlInclude(GetType(PageActionInfo)), XmlInclude(GetType(PageTabInfo))> _
<Serializable()> _
        Public Class PageInfo
    Private m_name As String
    Private m_caption As String
    Private m_licensePart As String
    Private m_type As String
    ''' <summary>
    ''' Holds PageFieldInfo items only. GetField and Copy cast each element to PageFieldInfo, so any
    ''' other type added here makes them throw an InvalidCastException.
    ''' </summary>
    Private m_fields As ArrayList
    Private m_actions As ArrayList
    Private m_view As String
    Private m_deleteAllowed As Boolean
    Private m_insertAllowed As Boolean
    ''' <summary>
    ''' Not set by the constructor, so it stays Nothing until assigned. GetAction and Copy both
    ''' check for Nothing before using it.
    ''' </summary>
    Private m_closeFunction As PageActionInfo
    Private m_openFunction As PageActionInfo
    Private m_tabList As ArrayList
    Private m_showFilters As Boolean
    Private m_runOnCancel As Boolean
    Private m_runDblClickOnNew As Boolean
    Private m_skipRecordLoad As Boolean
    ''' <summary>
    ''' Exposed as the SourceID property, not under its field name, and copied under that name too.
    ''' </summary>
    Private m_tableName As String
    Private m_allowExternal As Boolean
    Private m_availableOffline As Boolean
    Private m_noCache As Boolean
    Private m_globalCache As Boolean
    Private m_icon As String
    Private m_customControl As String
    Private m_showSorting As Boolean
    Private m_options As String


    ''' <summary>
    ''' Each list gets its own new ArrayList, so AddField, AddAction and AddTab work on a fresh
    ''' instance without any setup.
    ''' </summary>
    Public Sub New()
        m_name = ""
        m_caption = ""
        m_licensePart = ""
        m_type = ""
        m_fields = New ArrayList
        m_actions = New ArrayList
        m_view = ""
        m_deleteAllowed = False
        m_insertAllowed = False
        m_tabList = New ArrayList
        m_showFilters = False
        m_runOnCancel = False
        m_runDblClickOnNew = False
        m_skipRecordLoad = False
        m_tableName = ""
        m_allowExternal = False
        m_availableOffline = False
        m_noCache = False
        m_globalCache = False
        m_icon = ""
        m_customControl = ""
        m_showSorting = False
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

    Public Property Caption() As String
        Get
            Return m_caption
        End Get
        Set(ByVal Value As String)
            m_caption = Value
        End Set
    End Property

    Public Property SourceID() As String
        Get
            Return m_tableName
        End Get
        Set(ByVal value As String)
            m_tableName = value
        End Set
    End Property

    Public Property LicensePart() As String
        Get
            Return m_licensePart
        End Get
        Set(ByVal Value As String)
            m_licensePart = Value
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

    ''' <summary>
    ''' Returns the live list, not a copy, so callers can add or remove items directly. Copy later
    ''' replaces the list instead of clearing it, so a reference taken before Copy keeps the old
    ''' contents.
    ''' </summary>
    Public ReadOnly Property Fields() As ArrayList
        Get
            Return m_fields
        End Get
    End Property

    Public ReadOnly Property Actions() As ArrayList
        Get
            Return m_actions
        End Get
    End Property

    Public Property View() As String
        Get
            Return m_view
        End Get
        Set(ByVal Value As String)
            m_view = Value
        End Set
    End Property

    Public Property DeleteAllowed() As Boolean
        Get
            Return m_deleteAllowed
        End Get
        Set(ByVal Value As Boolean)
            m_deleteAllowed = Value
        End Set
    End Property

    Public Property InsertAllowed() As Boolean
        Get
            Return m_insertAllowed
        End Get
        Set(ByVal Value As Boolean)
            m_insertAllowed = Value
        End Set
    End Property

    Public Property ShowFilters() As Boolean
        Get
            Return m_showFilters
        End Get
        Set(ByVal Value As Boolean)
            m_showFilters = Value
        End Set
    End Property

    Public Property RunFunctionOnCancel() As Boolean
        Get
            Return m_runOnCancel
        End Get
        Set(ByVal Value As Boolean)
            m_runOnCancel = Value
        End Set
    End Property

    Public Property RunDblClickOnNew() As Boolean
        Get
            Return m_runDblClickOnNew
        End Get
        Set(ByVal Value As Boolean)
            m_runDblClickOnNew = Value
        End Set
    End Property

    Public Property SkipRecordLoad() As Boolean
        Get
            Return m_skipRecordLoad
        End Get
        Set(ByVal Value As Boolean)
            m_skipRecordLoad = Value
        End Set
    End Property

    Public Property AllowExternal() As Boolean
        Get
            Return m_allowExternal
        End Get
        Set(ByVal Value As Boolean)
            m_allowExternal = Value
        End Set
    End Property

    Public Property NoCache() As Boolean
        Get
            Return m_noCache
        End Get
        Set(ByVal Value As Boolean)
            m_noCache = Value
        End Set
    End Property

    Public Property GlobalCache() As Boolean
        Get
            Return m_globalCache
        End Get
        Set(ByVal Value As Boolean)
            m_globalCache = Value
        End Set
    End Property

    Public Property Icon() As String
        Get
            Return m_icon
        End Get
        Set(ByVal Value As String)
            m_icon = Value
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

    Public Property CloseAction() As PageActionInfo
        Get
            Return m_closeFunction
        End Get
        Set(ByVal Value As PageActionInfo)
            m_closeFunction = Value
        End Set
    End Property

    Public Property OpenAction() As PageActionInfo
        Get
            Return m_openFunction
        End Get
        Set(ByVal Value As PageActionInfo)
            m_openFunction = Value
        End Set
    End Property

    ''' <summary>
    ''' Unlike Fields and Actions, this list can be replaced. It must not be set to Nothing if
    ''' AddTab, RemoveTab or Copy will run later, because each of them uses the list directly.
    ''' </summary>
    Public Property TabList() As ArrayList
        Get
            Return m_tabList
        End Get
        Set(ByVal value As ArrayList)
            m_tabList = value
        End Set
    End Property

    Public Property CustomControl() As String
        Get
            Return m_customControl
        End Get
        Set(ByVal Value As String)
            m_customControl = Value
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
    ''' Duplicate names are not rejected. GetField then returns whichever one was added first.
    ''' </summary>
    Public Sub AddField(field_ As PageFieldInfo)
        m_fields.Add(field_)
    End Sub

    Public Sub AddAction(action_ As PageActionInfo)
        m_actions.Add(action_)
    End Sub

    ''' <summary>
    ''' Removes only the first action whose Name equals id_, and only from the Actions list.
    ''' OpenAction and CloseAction are never touched. The Return right after Remove matters:
    ''' changing an ArrayList during For Each makes the next loop step throw an
    ''' InvalidOperationException. If no name matches, nothing changes.
    ''' </summary>
    Public Sub RemoveAction(id_ As String)
        For Each action As PageActionInfo In m_actions
            If action.Name = id_ Then
                m_actions.Remove(action)
                Return
            End If
        Next
    End Sub

    Public Sub AddTab(tab_ As PageTabInfo)
        m_tabList.Add(tab_)
    End Sub

    ''' <summary>
    ''' Matches on Name, not ID, and removes only the first match. It returns straight after Remove
    ''' for the same reason as RemoveAction: the enumerator must not step again after the list has
    ''' changed.
    ''' </summary>
    Public Sub RemoveTab(id_ As String)
        For Each tab As PageTabInfo In m_tabList
            If tab.Name = id_ Then
                m_tabList.Remove(tab)
                Return
            End If
        Next
    End Sub

    Public Property ShowSorting() As Boolean
        Get
            Return m_showSorting
        End Get
        Set(ByVal Value As Boolean)
            m_showSorting = Value
        End Set
    End Property

    ''' <summary>
    ''' Searches the Actions list first, then OpenAction, then CloseAction, and returns the stored
    ''' instance itself, not a copy. If the list and OpenAction both hold an action named "Save",
    ''' the list entry wins. If no name matches, the result is Nothing.
    ''' </summary>
    Public Function GetAction(name_ As String) As PageActionInfo
        For Each action As PageActionInfo In m_actions
            If action.Name = name_ Then
                Return action
            End If
        Next

        ' The IsNothing checks come first because the open and close actions may never have been
        ' assigned. AndAlso keeps Name from being read on Nothing.
        If Not IsNothing(OpenAction) AndAlso OpenAction.Name = name_ Then
            Return OpenAction
        ElseIf Not IsNothing(CloseAction) AndAlso CloseAction.Name = name_ Then
            Return CloseAction
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' A linear scan that returns the first field whose Name equals name_, or Nothing. VB string
    ''' equality treats Nothing and "" as equal, so an empty name_ also matches fields whose Name is
    ''' Nothing.
    ''' </summary>
    Public Function GetField(name_ As String) As PageFieldInfo
        For Each field As PageFieldInfo In m_fields
            If field.Name = name_ Then
                Return field
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Same parsing as PageFieldInfo.GetOption, applied to the page's own Options. With
    ''' "mode:list;rows:20", GetOption("rows") returns "20", and a missing name returns "".
    ''' </summary>
    Public Function GetOption(name_ As String) As String
        If Not m_options Is Nothing Then
            For Each part As String In m_options.Split(";")
                If part.StartsWith(name_ + ":") Then
                    Return part.Substring(name_.Length + 1)
                End If
            Next
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Makes a deep copy. The open and close actions and every field, action and tab are rebuilt as
    ''' new instances through their own Copy methods, so editing the copy never changes page_.
    ''' Passing Nothing throws on the first property read.
    ''' </summary>
    Public Sub Copy(page_ As PageInfo)
        m_name = page_.Name
        m_caption = page_.Caption
        m_licensePart = page_.LicensePart
        m_type = page_.Type
        m_view = page_.View
        m_deleteAllowed = page_.DeleteAllowed
        m_insertAllowed = page_.InsertAllowed
        m_showFilters = page_.ShowFilters
        m_runOnCancel = page_.RunFunctionOnCancel
        m_runDblClickOnNew = page_.RunDblClickOnNew
        m_skipRecordLoad = page_.SkipRecordLoad
        m_tableName = page_.SourceID
        m_allowExternal = page_.AllowExternal
        m_availableOffline = page_.AvailableOffline
        m_noCache = page_.NoCache
        m_globalCache = page_.GlobalCache
        m_icon = page_.Icon
        m_customControl = page_.CustomControl
        m_showSorting = page_.ShowSorting
        m_options = page_.Options

        ' Reset first, so copying a page that has no close action clears any close action this
        ' page had before.
        m_closeFunction = Nothing
        If Not page_.CloseAction Is Nothing Then
            m_closeFunction = New PageActionInfo
            m_closeFunction.Copy(page_.CloseAction)
        End If

        m_openFunction = Nothing
        If Not page_.OpenAction Is Nothing Then
            m_openFunction = New PageActionInfo
            m_openFunction.Copy(page_.OpenAction)
        End If

        ' A new list is built rather than the old one cleared, so a list obtained earlier from
        ' Fields is left unchanged. Every element in page_.Fields must be a PageFieldInfo, or the
        ' loop cast throws.
        m_fields = New ArrayList
        For Each field_ As PageFieldInfo In page_.Fields
            Dim f As New PageFieldInfo()
            f.Copy(field_)
            m_fields.Add(f)
        Next

        m_actions = New ArrayList
        For Each action_ As PageActionInfo In page_.Actions
            Dim f As New PageActionInfo()
            f.Copy(action_)
            m_actions.Add(f)
        Next

        ' Tabs go through the parameterless PageTabInfo constructor and then Copy, so each tab in
        ' the copy is independent of the one in page_.
        m_tabList = New ArrayList
        For Each tab_ As PageTabInfo In page_.TabList
            Dim p As New PageTabInfo()
            p.Copy(tab_)
            m_tabList.Add(p)
        Next
    End Sub
End Class
