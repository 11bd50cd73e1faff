''' <summary>
''' Describes a table: its columns, keys, dependency names, option string and code strings for
''' insert, modify and delete. The Columns setter turns whatever array it receives into real
''' ColumnInfo objects, reading untyped entries late bound by field name. Column finds a column by
''' name, AddColumn appends one, and HasView checks the column metadata. Copy rebuilds columns and
''' table keys as new objects but shares the source's Depends list.
''' </summary>
<Serializable()>
Public Class TableInfo

    Private m_name As String = ""
    Private m_columns As ColumnInfo()
    ''' <summary>
    ''' Untyped key list exposed through Keys, kept separately from the typed TableKeys list; Copy
    ''' does not touch it.
    ''' </summary>
    Private m_oldKeys As New ArrayList()
    Private m_keys As New List(Of TableKeyInfo)
    Private m_licensePart As String = ""
    Private m_insertCode As String = ""
    Private m_modifyCode As String = ""
    Private m_deleteCode As String = ""
    Private m_linkedView As String = ""
    Private m_delayInsert As Boolean = False
    Private m_depends As New List(Of String)
    Private m_options As String = ""

    Sub New()
        ' ReDim to upper bound -1 gives a zero-length array rather than Nothing, so Column,
        ' AddColumn and HasView work on a fresh instance.
        ReDim m_columns(-1)
    End Sub

    Property Name As String
        Get
            Return m_name
        End Get
        Set(value As String)
            m_name = value
        End Set
    End Property

    Property LicensePart As String
        Get
            Return m_licensePart
        End Get
        Set(value As String)
            m_licensePart = value
        End Set
    End Property

    Property Columns As ColumnInfo()
        Get
            Return m_columns
        End Get
        Set(value As ColumnInfo())

            m_columns = value
            Dim newcols As ArrayList = New ArrayList
            For Each col As Object In value
                ' Nothing entries become default ColumnInfo objects, so the result has the same
                ' length as value and no empty slots.
                If col Is Nothing Then
                    ' Basic types ADD...
                    newcols.Add(New ColumnInfo)
                ElseIf col.GetType Is GetType(ColumnInfo) Then
                    ' Entries that are already ColumnInfo are kept as the same objects, not
                    ' copied.
                    newcols.Add(col)
                Else
                    ' Basic types ADD...
                    Dim c As New ColumnInfo
                    ' Any other object is read through its default indexer by key, so each of
                    ' these sixteen keys must be readable on it; the values are converted
                    ' implicitly to the property types, and other ColumnInfo properties are not
                    ' read here.
                    c.Name = col("Name")
                    c.Type = col("Type")
                    c.Size = col("Size")
                    c.DecimalPlaces = col("DecimalPlaces")
                    c.PrimaryKey = col("PrimaryKey")
                    c.Modified = col("Modified")
                    c.XName = col("XName")
                    c.Caption = col("Caption")
                    c.OptionString = col("OptionString")
                    c.OptionCaption = col("OptionCaption")
                    c.LookupCategoryField = col("LookupCategoryField")
                    c.LookupField = col("LookupField")
                    c.LookupFilters = col("LookupFilters")
                    c.LookupTable = col("LookupTable")
                    c.LookupColumns = col("LookupColumns")
                    c.Encrypt = col("Encrypt")

                    newcols.Add(c)
                End If
            Next
            ' This replaces the array assigned above with the normalized one, typed as ColumnInfo
            ' by passing the element type to ToArray.
            m_columns = newcols.ToArray(GetType(ColumnInfo))

        End Set
    End Property

    ''' <summary>
    ''' Linear scan returning the first column whose Name equals name_, so with duplicate names
    ''' later columns are not found; returns Nothing when nothing matches.
    ''' </summary>
    Function Column(name_ As String) As ColumnInfo
        For Each col In m_columns

            If col.Name = name_ Then
                Return col
            End If
        Next
        Return Nothing
    End Function

    Function AddColumn(col_ As ColumnInfo) As ColumnInfo
        ' ReDim Preserve to the current Length adds exactly one slot: with 3 columns the upper
        ' bound becomes 3, so Length is 4 and the new column lands at index 3; each call
        ' reallocates the array.
        ReDim Preserve m_columns(m_columns.Length)
        m_columns(m_columns.Length - 1) = col_
        Return col_
    End Function

    Property Keys As ArrayList
        Get
            Return m_oldKeys
        End Get
        Set(value As ArrayList)
            m_oldKeys = value
        End Set
    End Property

    Property TableKeys As List(Of TableKeyInfo)
        Get
            Return m_keys
        End Get
        Set(value As List(Of TableKeyInfo))
            m_keys = value
        End Set
    End Property


    ''' <summary>
    ''' Computed on each read from the current name by InfoHelper, never stored.
    ''' </summary>
    ReadOnly Property FriendlyName As String
        Get
            Return InfoHelper.FriendifyName(m_name)
        End Get
    End Property

    Property InsertCode As String
        Get
            Return m_insertCode
        End Get
        Set(value As String)
            m_insertCode = value
        End Set
    End Property

    Property ModifyCode As String
        Get
            Return m_modifyCode
        End Get
        Set(value As String)
            m_modifyCode = value
        End Set
    End Property

    Property DeleteCode As String
        Get
            Return m_deleteCode
        End Get
        Set(value As String)
            m_deleteCode = value
        End Set
    End Property

    Property LinkedView As String
        Get
            Return m_linkedView
        End Get
        Set(value As String)
            m_linkedView = value
        End Set
    End Property

    Property DelayInsert As Boolean
        Get
            Return m_delayInsert
        End Get
        Set(value As Boolean)
            m_delayInsert = value
        End Set
    End Property

    Property Depends As List(Of String)
        Get
            Return m_depends
        End Get
        Set(value As List(Of String))
            m_depends = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True on the first column that has a lookup display field, a flow field whose text
    ''' does not contain "function", a formula, or FlowFilter set; a table with no columns returns
    ''' False.
    ''' </summary>
    Function HasView() As Boolean
        For Each col In Me.Columns
            'assume views if we have meta information...or flow fields or filters etc...
            If col.LookupDisplayField <> "" Or (col.FlowField <> "" And Not col.FlowField.Contains("function")) Or col.Formula <> "" Or col.FlowFilter Then
                Return True
            End If
        Next
        Return False
    End Function

    Property Options As String
        Get
            Return m_options
        End Get
        Set(value As String)
            m_options = value
        End Set
    End Property

    ''' <summary>
    ''' Overwrites this table's settings with those of tbl_; columns and table keys become new
    ''' objects built by each element's Copy, whereas Depends is assigned by reference, so later
    ''' edits to that list show in both tables.
    ''' </summary>
    Public Sub Copy(tbl_ As TableInfo)
        m_name = tbl_.Name
        m_licensePart = tbl_.LicensePart
        m_insertCode = tbl_.InsertCode
        m_modifyCode = tbl_.ModifyCode
        m_deleteCode = tbl_.DeleteCode
        m_linkedView = tbl_.LinkedView
        m_delayInsert = tbl_.DelayInsert
        m_depends = tbl_.Depends
        m_options = tbl_.Options

        Dim list As New ArrayList

        For Each col In tbl_.Columns
            Dim newcol As New ColumnInfo
            newcol.Copy(col)
            list.Add(newcol)
        Next

        m_columns = list.ToArray(GetType(ColumnInfo))

        ' A fresh list replaces the old one instead of clearing it, so a list previously obtained
        ' through TableKeys keeps its contents.
        m_keys = New List(Of TableKeyInfo)

        For Each key In tbl_.TableKeys
            Dim newkey As New TableKeyInfo
            newkey.Copy(key)
            m_keys.Add(newkey)
        Next

    End Sub

End Class
