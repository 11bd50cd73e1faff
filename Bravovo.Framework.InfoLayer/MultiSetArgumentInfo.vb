' Bundles the arguments for a multi-set request: table and view to read, a reset flag, lists of
' calculated fields, group filters and lookup columns, and flags choosing whether a group table,
' the table info or a recordset come back. It is serializable, so every item placed in the three
' ArrayLists must also be serializable. Instances can be built empty, from nine explicit values,
' or from a late-bound object indexed by the property names.
Imports Bravovo.Framework.LoggingLayer

<Serializable()> Public Class MultiSetArgumentInfo

    ''' <summary>
    ''' Unlike the other info classes, these fields have no initializers: strings and lists start as
    ''' Nothing and flags as False until set.
    ''' </summary>
    Private _Table As String ''''''''''''' Table id
    Private _View As String ''''''''''''''' View id
    Private _Reset As Boolean '''''''''''''' Reset
    Private _Calcfields As ArrayList ''''''' Calculated fields definitions
    Private _GroupFilters As ArrayList ''''' Aggregates, periods & filters on these aggregates
    Private _LookupCols As ArrayList ''''''' Lookup cols
    Private _Group As Boolean ''''''''''''''' Whether to return a non-transfere group table
    Private _Fetchtable As Boolean '''''''''' Whether to return the table info
    Private _Fetchrecordset As Boolean ''''' Whether to return a recordset instance


    Public Sub New()
    End Sub

    ''' <summary>
    ''' Reads each value from obj_ by string key through late binding, so obj_ must expose a default
    ''' indexer taking a name, such as a dictionary. Each result is converted to the property's type
    ''' through its setter, so a value of the wrong type raises an exception.
    ''' </summary>
    Public Sub New(ByVal obj_ As Object)
        Table = obj_("Table")
        View = obj_("View")
        Reset = obj_("Reset")
        Calcfields = obj_("Calcfields")
        GroupFilters = obj_("GroupFilters")
        LookupCols = obj_("LookupCols")
        Group = obj_("Group")
        Fetchtable = obj_("Fetchtable")
        Fetchrecordset = obj_("Fetchrecordset")
    End Sub

    ''' <summary>
    ''' Assigns the nine arguments through the properties in the same order as the late-bound
    ''' constructor; the lists are stored as passed, so later changes to them by the caller show
    ''' through.
    ''' </summary>
    Public Sub New(ByVal table_ As String, ByVal view_ As String, ByVal reset_ As Boolean, ByVal calcfields_ As ArrayList, ByVal groupFilters_ As ArrayList, ByVal lookupCols_ As ArrayList, ByVal group_ As Boolean, ByVal fetchtable_ As Boolean, ByVal fetchrecordset_ As Boolean)
        Table = table_
        View = view_
        Reset = reset_
        Calcfields = calcfields_
        GroupFilters = groupFilters_
        LookupCols = lookupCols_
        Group = group_
        Fetchtable = fetchtable_
        Fetchrecordset = fetchrecordset_
    End Sub

    Public Property Table() As String
        Get
            Return _Table
        End Get
        Set(ByVal Value As String)
            _Table = Value
        End Set
    End Property


    Public Property View() As String
        Get
            Return _View
        End Get
        Set(ByVal Value As String)
            _View = Value
        End Set
    End Property

    Public Property Reset() As Boolean
        Get
            Return _Reset
        End Get
        Set(ByVal Value As Boolean)
            _Reset = Value
        End Set
    End Property

    Public Property Calcfields() As ArrayList
        Get
            Return _Calcfields
        End Get
        Set(ByVal Value As ArrayList)
            _Calcfields = Value
        End Set
    End Property

    Public Property GroupFilters() As ArrayList
        Get
            Return _GroupFilters
        End Get
        Set(ByVal Value As ArrayList)
            _GroupFilters = Value
        End Set
    End Property

    Public Property LookupCols() As ArrayList
        Get
            Return _LookupCols
        End Get
        Set(ByVal Value As ArrayList)
            _LookupCols = Value
        End Set
    End Property

    Public Property Group() As Boolean
        Get
            Return _Group
        End Get
        Set(ByVal Value As Boolean)
            _Group = Value
        End Set
    End Property

    Public Property Fetchtable() As Boolean
        Get
            Return _Fetchtable
        End Get
        Set(ByVal Value As Boolean)
            _Fetchtable = Value
        End Set
    End Property

    Public Property Fetchrecordset() As Boolean
        Get
            Return _Fetchrecordset
        End Get
        Set(ByVal Value As Boolean)
            _Fetchrecordset = Value
        End Set
    End Property

End Class
