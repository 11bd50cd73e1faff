''' <summary>
''' Describes one field shown on a page: its name, caption, data type, width, tab, input mask,
''' tooltip, custom control, importance and options. It also holds flags for editing, hiding,
''' totals, mandatory input and left-column placement, plus a decimal increment step. The
''' constructor fills strings with empty strings and numbers and flags with zero or False, and the
''' properties store values without checks. GetOption pulls one named entry out of the
''' semicolon-separated Options text. Copy overwrites every field from another instance, which is
''' how PageInfo.Copy clones its field list.
''' </summary>
<Serializable> _
Public Class PageFieldInfo
    Private m_name As String
    Private m_caption As String
    Private m_editable As Boolean
    Private m_type As String
    Private m_width As Integer
    ''' <summary>
    ''' A plain string. Nothing here checks it against the Name of any PageTabInfo in the owning
    ''' page's TabList.
    ''' </summary>
    Private m_tabName As String
    Private m_fieldMask As String
    Private m_tooltip As String
    Private m_hidden As Boolean
    ''' <summary>
    ''' Kept as Decimal, so fractional steps such as 0.25 are stored exactly. It starts at 0.
    ''' </summary>
    Private m_incDelta As Decimal
    Private m_totals As Boolean
    Private m_customControl As String
    Private m_mandatory As Boolean
    Private m_leftColumn As Boolean
    Private m_importance As String
    Private m_options As String

    ''' <summary>
    ''' Strings start as empty, never Nothing, which lets GetOption and callers use them without
    ''' null checks on a new instance.
    ''' </summary>
    Public Sub New()
        m_name = ""
        m_caption = ""
        m_editable = False
        m_type = ""
        m_width = 0
        m_tabName = ""
        m_fieldMask = ""
        m_tooltip = ""
        m_hidden = False
        m_incDelta = 0
        m_totals = False
        m_customControl = ""
        m_mandatory = False
        m_leftColumn = False
        m_importance = ""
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

    Public Property Editable() As Boolean
        Get
            Return m_editable
        End Get
        Set(ByVal Value As Boolean)
            m_editable = Value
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

    Public Property Width() As Integer
        Get
            Return m_width
        End Get
        Set(ByVal Value As Integer)
            m_width = Value
        End Set

    End Property

    Public Property TabName() As String
        Get
            Return m_tabName
        End Get
        Set(ByVal Value As String)
            m_tabName = Value
        End Set
    End Property

    Public Property Mask() As String
        Get
            Return m_fieldMask
        End Get
        Set(ByVal Value As String)
            m_fieldMask = Value
        End Set
    End Property

    Public Property Tooltip() As String
        Get
            Return m_tooltip
        End Get
        Set(ByVal Value As String)
            m_tooltip = Value
        End Set
    End Property

    Public Property Hidden() As Boolean
        Get
            Return m_hidden
        End Get
        Set(ByVal Value As Boolean)
            m_hidden = Value
        End Set
    End Property

    Public Property IncrementDelta() As Decimal
        Get
            Return m_incDelta
        End Get
        Set(ByVal Value As Decimal)
            m_incDelta = Value
        End Set
    End Property

    Public Property Totals() As Boolean
        Get
            Return m_totals
        End Get
        Set(ByVal Value As Boolean)
            m_totals = Value
        End Set
    End Property

    Public Property CustomControl(
                                  ) As String
        Get
            Return m_customControl
        End Get
        Set(ByVal Value As String)
            m_customControl = Value
        End Set
    End Property

    Public Property Mandatory As Boolean
        Get
            Return m_mandatory
        End Get
        Set(ByVal Value As Boolean)
            m_mandatory = Value
        End Set
    End Property

    Public Property LeftColumn As Boolean
        Get
            Return m_leftColumn
        End Get
        Set(ByVal Value As Boolean)
            m_leftColumn = Value
        End Set
    End Property

    Public Property Importance As String
        Get
            Return m_importance
        End Get
        Set(ByVal Value As String)
            m_importance = Value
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
    ''' Splits Options on ";" and returns the text after "name:" in the first part that starts with
    ''' that prefix. For example, with Options "width:120;align:left", GetOption("align") returns
    ''' "left". The value keeps any later colons, so "url:a:b" gives "a:b". The appended colon stops
    ''' "al" from matching "align:". The match is case-sensitive and exact at the start, so a space
    ''' after ";" hides the entry. If the name is missing, or Options is Nothing, the result is an
    ''' empty string, never Nothing.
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
    ''' Copies all sixteen fields. All are strings, numbers or Booleans, so the two instances stay
    ''' independent afterwards. Passing Nothing throws a NullReferenceException.
    ''' </summary>
    Public Sub Copy(field_ As PageFieldInfo)
        m_name = field_.Name
        m_caption = field_.Caption
        m_editable = field_.Editable
        m_type = field_.Type
        m_width = field_.Width
        m_tabName = field_.TabName
        m_fieldMask = field_.Mask
        m_tooltip = field_.Tooltip
        m_hidden = field_.Hidden
        m_incDelta = field_.IncrementDelta
        m_totals = field_.Totals
        m_customControl = field_.CustomControl
        m_mandatory = field_.Mandatory
        m_leftColumn = field_.LeftColumn
        m_importance = field_.Importance
        m_options = field_.Options
    End Sub

End Class
