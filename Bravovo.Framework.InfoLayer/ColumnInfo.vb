' Describes one column of a table definition: storage type and size, key and identity flags,
' captions, value options, lookup settings, formula and validation code, and flow and calculation
' flags. Instances are filled through property setters, duplicated with Copy and passed through
' Sanitize. GetOption reads single entries out of the semicolon-separated Options string.
' FriendlyName and FriendlyXName are computed on each read from Name and XName.
Imports Bravovo.Framework.LoggingLayer

<Serializable()> Public Class ColumnInfo

    Private m_name As String = ""
    Private m_type As String = ""
    Private m_size As Integer = 0
    ''' <summary>
    ''' Held as a string, not a number, so callers must convert it before doing arithmetic.
    ''' </summary>
    Private m_decimalPlaces As String = ""
    Private m_PK As Boolean = False
    ''' <summary>
    ''' Defaults to True, unlike the other flags, so every new instance reports itself as modified
    ''' until a caller clears it.
    ''' </summary>
    Private m_modified As Boolean = True
    Private m_xName As String = "" ''''''''''' New name (in case of renaming)
    Private m_caption As String = "" '''''''' Form caption
    Private m_optionString As String = "" '''' List of possible values, separated by a ,
    Private m_optionCaption As String = "" '' Translation of optionstring
    Private m_lookupField As String = ""
    Private m_lookupCategoryField As String = ""
    Private m_lookupDisplayField As String = ""
    Private m_lookupFilters As String = "" '' Filters by which to restrict ,--> Filename;Filter
    ' this kind of lookup performances in a 
    ' WITH LOOKUP FILL() construct
    Private m_lookupTable As String = "" '''' Optional Lookup table
    Private m_lookupColumns As String = "" '' Optional Lookup data list
    Private m_lookupColumnCaptions As String = ""
    Private m_lookupAdvanced As String = "" '' Extra lookup configurations
    Private m_encrypt As Boolean = False '''' indicates whether value needs to be encrypted
    Private m_validateCode As String = ""
    Private m_flowField As String = ""
    Private m_identity As Boolean = False
    Private m_formula As String = ""
    Private m_small As Boolean = False
    Private m_calculated As Boolean = False
    Private m_flowFilter As Boolean = False
    ''' <summary>
    ''' Holds name:value pairs separated by semicolons, the format GetOption reads, for example
    ''' "width:10;align:left".
    ''' </summary>
    Private m_options As String = ""
    Private m_initValue As String = ""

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

    Public Property Size() As Integer
        Get
            Return m_size
        End Get
        Set(ByVal Value As Integer)
            m_size = Value
        End Set
    End Property

    Public Property DecimalPlaces() As String
        Get
            Return m_decimalPlaces
        End Get
        Set(ByVal Value As String)
            m_decimalPlaces = Value
        End Set
    End Property

    Public Property PrimaryKey() As Boolean
        Get
            Return m_PK
        End Get
        Set(ByVal Value As Boolean)
            m_PK = Value
        End Set
    End Property

    Public Property Modified() As Boolean
        Get
            Return m_modified
        End Get
        Set(ByVal Value As Boolean)
            m_modified = Value
        End Set
    End Property

    Public Property XName() As String
        Get
            Return m_xName
        End Get
        Set(ByVal Value As String)
            m_xName = Value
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

    Public Property OptionString() As String
        Get
            Return m_optionString
        End Get
        Set(ByVal Value As String)
            m_optionString = Value
        End Set
    End Property

    Public Property OptionCaption() As String
        Get
            Return m_optionCaption
        End Get
        Set(ByVal Value As String)
            m_optionCaption = Value
        End Set
    End Property

    Public Property LookupTable() As String
        Get
            Return m_lookupTable
        End Get
        Set(ByVal Value As String)
            m_lookupTable = Value
        End Set
    End Property

    Public Property LookupField() As String
        Get
            Return m_lookupField
        End Get
        Set(ByVal Value As String)
            m_lookupField = Value
        End Set
    End Property

    Public Property LookupCategoryField() As String
        Get
            Return m_lookupCategoryField
        End Get
        Set(ByVal Value As String)
            m_lookupCategoryField = Value
        End Set
    End Property

    Public Property LookupDisplayField() As String
        Get
            Return m_lookupDisplayField
        End Get
        Set(ByVal Value As String)
            m_lookupDisplayField = Value
        End Set
    End Property

    Public Property LookupFilters() As String
        Get
            Return m_lookupFilters
        End Get
        Set(ByVal Value As String)
            m_lookupFilters = Value
        End Set
    End Property

    Public Property LookupColumns() As String
        Get
            Return m_lookupColumns
        End Get
        Set(ByVal Value As String)
            m_lookupColumns = Value
        End Set
    End Property

    Public Property LookupColumnCaptions() As String
        Get
            Return m_lookupColumnCaptions
        End Get
        Set(ByVal Value As String)
            m_lookupColumnCaptions = Value
        End Set
    End Property

    Public Property LookupAdvanced() As String
        Get
            Return m_lookupAdvanced
        End Get
        Set(ByVal Value As String)
            m_lookupAdvanced = Value
        End Set
    End Property

    ''' <summary>
    ''' Exposed as Object so that callers can assign either a Boolean or a string such as "true";
    ''' the getter returns the stored Boolean boxed as Object.
    ''' </summary>
    Public Property Encrypt() As Object
        Get
            Return m_encrypt
        End Get
        Set(ByVal Value As Object)
            Try
                ' The comparison is late-bound because Value is an Object; if it throws, the
                ' setter leaves the previous flag untouched and exits.
                If Value = "true" Then m_encrypt = True
            Catch ex As Exception
                Exit Property
            End Try
            ' The value is converted to Boolean here, so "true" and "false" strings and Boolean
            ' values are accepted; for "true" this repeats the assignment made above. A value with
            ' no Boolean conversion raises an exception from this line, outside the Try.
            m_encrypt = Value
        End Set
    End Property

    ''' <summary>
    ''' Recomputed through InfoHelper.FriendifyName on every read, so it always follows the current
    ''' Name; nothing is cached.
    ''' </summary>
    Public ReadOnly Property FriendlyName() As String
        Get
            Return InfoHelper.FriendifyName(m_name)
        End Get
    End Property

    Public ReadOnly Property FriendlyXName() As String
        Get
            Return InfoHelper.FriendifyName(m_xName)
        End Get
    End Property

    Public Property ValidateCode() As String
        Get
            Return m_validateCode
        End Get
        Set(ByVal Value As String)
            m_validateCode = Value
        End Set
    End Property

    Public Property FlowField() As String
        Get
            Return m_flowField
        End Get
        Set(ByVal Value As String)
            m_flowField = Value
        End Set
    End Property

    Public Property Identity() As Boolean
        Get
            Return m_identity
        End Get
        Set(ByVal Value As Boolean)
            m_identity = Value
        End Set
    End Property

    Public Property Formula() As String
        Get
            Return m_formula
        End Get
        Set(ByVal Value As String)
            m_formula = Value
        End Set
    End Property

    Public Property Small() As Boolean
        Get
            Return m_small
        End Get
        Set(ByVal Value As Boolean)
            m_small = Value
        End Set
    End Property

    Public Property Calculated() As Boolean
        Get
            Return m_calculated
        End Get
        Set(ByVal Value As Boolean)
            m_calculated = Value
        End Set
    End Property

    Public Property FlowFilter() As Boolean
        Get
            Return m_flowFilter
        End Get
        Set(ByVal Value As Boolean)
            m_flowFilter = Value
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

    Public Property InitValue() As String
        Get
            Return m_initValue
        End Get
        Set(ByVal Value As String)
            m_initValue = Value
        End Set
    End Property

    ''' <summary>
    ''' Copies all 28 fields from the given column, overwriting every current value including
    ''' Modified and the Encrypt flag, which passes through the Object property and back to Boolean.
    ''' A Nothing argument raises a NullReferenceException.
    ''' </summary>
    Public Sub Copy(ByVal col_ As ColumnInfo)
        m_name = col_.Name
        m_type = col_.Type
        m_size = col_.Size
        m_decimalPlaces = col_.DecimalPlaces
        m_PK = col_.PrimaryKey
        m_modified = col_.Modified
        m_xName = col_.XName
        m_caption = col_.Caption
        m_optionString = col_.OptionString
        m_optionCaption = col_.OptionCaption
        m_lookupField = col_.LookupField
        m_lookupCategoryField = col_.LookupCategoryField
        m_lookupDisplayField = col_.LookupDisplayField
        m_lookupFilters = col_.LookupFilters
        m_lookupTable = col_.LookupTable
        m_lookupColumns = col_.LookupColumns
        m_lookupColumnCaptions = col_.LookupColumnCaptions
        m_lookupAdvanced = col_.LookupAdvanced
        m_encrypt = col_.Encrypt
        m_validateCode = col_.ValidateCode
        m_flowField = col_.FlowField
        m_identity = col_.Identity
        m_formula = col_.Formula
        m_small = col_.Small
        m_calculated = col_.Calculated
        m_flowFilter = col_.FlowFilter
        m_options = col_.Options
        m_initValue = col_.InitValue
    End Sub

    ''' <summary>
    ''' Only name, caption, option caption and option string go through
    ''' SecurityHelper.SanitizeString; lookup settings, formula, validation code and the other
    ''' fields are kept as they are.
    ''' </summary>
    Public Sub Sanitize()
        m_name = SecurityHelper.SanitizeString(m_name)
        m_caption = SecurityHelper.SanitizeString(m_caption)
        m_optionCaption = SecurityHelper.SanitizeString(m_optionCaption)
        m_optionString = SecurityHelper.SanitizeString(m_optionString)
    End Sub

    ''' <summary>
    ''' Scans Options from left to right and returns the text after the first entry that starts with
    ''' the name followed by a colon: with "width:10;align:left" and name "width" the result is
    ''' "10". The match is case-sensitive, an entry without the colon never matches, and an absent
    ''' name gives an empty string. Everything after the first colon is returned, so "url:a:b" gives
    ''' "a:b".
    ''' </summary>
    Public Function GetOption(ByVal name_ As String) As String
        ' Guards against Options having been set to Nothing, since the field itself starts as an
        ' empty string.
        If m_options Is Nothing Then Return ""
        ' Split keeps empty entries, so a trailing or doubled semicolon just adds an entry that
        ' cannot match.
        For Each entry As String In m_options.Split(";"c)
            If entry.StartsWith(name_ & ":") Then
                Return entry.Substring(name_.Length + 1)
            End If
        Next
        Return ""
    End Function

End Class
