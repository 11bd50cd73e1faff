''' <summary>
''' Describes one tab of a page through a name, an ID, a view, an options string and an integer sort
''' value. The parameterless constructor, which PageInfo.Copy calls, sets the strings to empty and
''' Sort to 0. The second constructor needs only a name and fills the other values with the same
''' defaults. Copy overwrites all five fields, and PageInfo.RemoveTab finds tabs by Name rather than
''' by ID.
''' </summary>
<Serializable()> _
Public Class PageTabInfo
    Private m_name As String
    Private m_id As String
    Private m_view As String
    Private m_options As String
    Private m_sort As Integer

    Public Sub New()
        m_name = ""
        m_id = ""
        m_view = ""
        m_options = ""
        m_sort = 0
    End Sub

    Public Sub New(name_ As String, Optional options_ As String = "", Optional id_ As String = "", Optional view_ As String = "", Optional sort_ As Integer = 0)
        m_name = name_
        m_options = options_
        m_id = id_
        m_view = view_
        m_sort = sort_
    End Sub

    Public Property ID() As String
        Get
            Return m_id
        End Get
        Set(ByVal Value As String)
            m_id = Value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return m_name
        End Get
        Set(ByVal Value As String)
            m_name = Value
        End Set
    End Property

    Public Property View As String
        Get
            Return m_view
        End Get
        Set(ByVal value As String)
            m_view = value
        End Set
    End Property

    Public Property Options As String
        Get
            Return m_options
        End Get
        Set(ByVal value As String)
            m_options = value
        End Set
    End Property

    ''' <summary>
    ''' Only stored and copied. Nothing in these classes orders TabList by it, so tabs stay in the
    ''' order they were added.
    ''' </summary>
    Public Property Sort As Integer
        Get
            Return m_sort
        End Get
        Set(ByVal value As Integer)
            m_sort = value
        End Set
    End Property

    Public Sub Copy(tab_ As PageTabInfo)
        m_name = tab_.Name
        m_id = tab_.ID
        m_view = tab_.View
        m_options = tab_.Options
        m_sort = tab_.Sort
    End Sub
End Class
