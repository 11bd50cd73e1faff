' Stand-in for SMO's Table, Column, DataType, Index and ForeignKey: only what TableData uses.
' New columns and indexes wait for Create/Alter; Rename and Drop are sent at once. It cannot change
' identity or computed text of an existing column (only type and nullability), and it does not
' create foreign keys, statistics or storage options.
Namespace Microsoft.SqlServer.Management.Smo

    Public Class Table
        Inherits NamedSmoObject

        Friend ReadOnly Parent As Database
        Private m_exists As Boolean
        Public ReadOnly Property Columns As SmoCollection(Of Column)
        Public ReadOnly Property Indexes As IndexCollection
        Public ReadOnly Property ForeignKeys As SmoCollection(Of ForeignKey)

        Public Sub New(database_ As Database, name_ As String)
            Me.New(database_, name_, False)
        End Sub

        Friend Sub New(database_ As Database, name_ As String, exists_ As Boolean)
            Parent = database_
            Name = name_
            m_exists = exists_
            Columns = New SmoCollection(Of Column)(AddressOf LoadColumns)
            Indexes = New IndexCollection(AddressOf LoadIndexes)
            ForeignKeys = New SmoCollection(Of ForeignKey)(AddressOf LoadForeignKeys)
        End Sub

        Friend ReadOnly Property FullName As String
            Get
                Return "[dbo]." & Q(Name)
            End Get
        End Property

        Private ReadOnly Property Target As String
            Get
                Return "Table 'dbo." & Name & "'"
            End Get
        End Property

        Friend Sub Execute(sql_ As String, action_ As String, Optional target_ As String = Nothing)
            Parent.Parent.Execute(sql_, action_, If(target_, Target))
        End Sub

        Public Sub Create()
            Dim l_parts As New List(Of String)
            For Each l_column As Column In Columns.Items
                l_parts.Add(l_column.Definition)
            Next
            For Each l_index As Index In Indexes.Items
                If l_index.IndexKeyType = IndexKeyType.DriPrimaryKey Then l_parts.Add(l_index.PrimaryKeySql)
            Next
            Execute("CREATE TABLE " & FullName & " (" & String.Join(", ", l_parts) & ")", "Create")
            m_exists = True
            For Each l_index As Index In Indexes.Items
                If l_index.IndexKeyType <> IndexKeyType.DriPrimaryKey Then Execute(l_index.CreateSql, "Create")
            Next
            Refresh()
            Parent.Tables.Refresh()
        End Sub

        ''' <summary>
        ''' Sends the pending column changes and new columns, then the new indexes.
        ''' </summary>
        Public Sub Alter()
            For Each l_column As Column In Columns.Items
                If Not l_column.Exists Then
                    Execute("ALTER TABLE " & FullName & " ADD " & l_column.Definition, "Alter")
                ElseIf l_column.Changed Then
                    Execute("ALTER TABLE " & FullName & " ALTER COLUMN " & l_column.Definition, "Alter")
                End If
            Next
            For Each l_index As Index In Indexes.Items
                If l_index.Exists Then Continue For
                If l_index.IndexKeyType = IndexKeyType.DriPrimaryKey Then
                    Execute("ALTER TABLE " & FullName & " ADD " & l_index.PrimaryKeySql, "Alter")
                Else
                    Execute(l_index.CreateSql, "Alter")
                End If
            Next
            Refresh()
        End Sub

        Public Sub Drop()
            Execute("DROP TABLE " & FullName, "Drop")
            Parent.Tables.Refresh()
        End Sub

        Public Sub Refresh()
            Columns.Refresh()
            Indexes.Refresh()
            ForeignKeys.Refresh()
        End Sub

        Public Sub Grant(permissions_ As ObjectPermissionSet, grantee_ As String)
            Execute("GRANT " & permissions_.Sql & " ON " & FullName & " TO " & Q(grantee_), "Grant")
        End Sub

        Private Function Rows(sql_ As String) As IEnumerable(Of Object())
            If Not m_exists Then Return New List(Of Object())
            Return Parent.Parent.Rows(sql_).Where(Function(r) Same(r(0), Name))
        End Function

        Private Function LoadColumns() As List(Of Column)
            Dim l_list As New List(Of Column)
            Dim l_identities As List(Of Object()) = Rows(Catalog.Identities).ToList()
            Dim l_computed As List(Of Object()) = Rows(Catalog.Computed).ToList()
            For Each r As Object() In Rows(Catalog.Columns)
                Dim l_column As New Column(Me, r(1).ToString(), DataType.FromCatalog(r(2).ToString().ToLowerInvariant(), N(r(3)), N(r(4)), N(r(5))))
                l_column.Nullable = (r(6).ToString() = "YES")
                For Each i As Object() In l_identities
                    If Same(i(1), l_column.Name) Then
                        l_column.Identity = True
                        l_column.IdentitySeed = N(i(2))
                        l_column.IdentityIncrement = N(i(3))
                    End If
                Next
                For Each c As Object() In l_computed
                    If Same(c(1), l_column.Name) Then
                        l_column.Computed = True
                        l_column.ComputedText = c(2).ToString()
                    End If
                Next
                l_column.MarkExisting()
                l_list.Add(l_column)
            Next
            Return l_list
        End Function

        Private Function LoadIndexes() As List(Of Index)
            Dim l_list As New List(Of Index)
            For Each r As Object() In Rows(Catalog.Indexes)
                Dim l_name As String = r(1).ToString()
                Dim l_index As Index = l_list.Find(Function(i) i.Name = l_name)
                If l_index Is Nothing Then
                    l_index = New Index(Me, l_name) With {.Exists = True, .IsUnique = CBool(r(3)),
                        .IndexKeyType = If(CBool(r(2)), IndexKeyType.DriPrimaryKey, IndexKeyType.None),
                        .FilterDefinition = If(IsDBNull(r(4)), "", r(4).ToString())}
                    l_list.Add(l_index)
                End If
                l_index.IndexedColumns.Add(New IndexedColumn(l_index, r(5).ToString(), CBool(r(6))) With {.IsIncluded = CBool(r(7))})
            Next
            Return l_list
        End Function

        Private Function LoadForeignKeys() As List(Of ForeignKey)
            Dim l_list As New List(Of ForeignKey)
            For Each r As Object() In Rows(Catalog.ForeignKeys)
                Dim l_name As String = r(1).ToString()
                Dim l_key As ForeignKey = l_list.Find(Function(k) k.Name = l_name)
                If l_key Is Nothing Then
                    l_key = New ForeignKey With {.Name = l_name, .ReferencedTable = r(2).ToString()}
                    l_list.Add(l_key)
                End If
                l_key.Columns.Add(New ForeignKeyColumn With {.Name = r(3).ToString(), .ReferencedColumn = r(4).ToString()})
            Next
            Return l_list
        End Function
    End Class

    Public Class Column
        Inherits NamedSmoObject

        Friend ReadOnly Parent As Table
        Friend Exists As Boolean
        Private m_sqlType As String
        Private m_nullable As Boolean

        Public Property DataType As DataType
        Public Property Nullable As Boolean = True
        Public Property Identity As Boolean
        Public Property IdentitySeed As Long
        Public Property IdentityIncrement As Long
        Public Property Computed As Boolean
        Public Property ComputedText As String = ""

        Public Sub New(table_ As Table, name_ As String, dataType_ As DataType)
            Parent = table_
            Name = name_
            DataType = dataType_
        End Sub

        Friend Sub MarkExisting()
            Exists = True
            m_sqlType = DataType.Sql
            m_nullable = Nullable
        End Sub

        ''' <summary>
        ''' Type or nullability of an existing, non-computed column differs from the server's.
        ''' </summary>
        Friend ReadOnly Property Changed As Boolean
            Get
                Return Not Computed AndAlso (DataType.Sql <> m_sqlType OrElse Nullable <> m_nullable)
            End Get
        End Property

        ''' <summary>
        ''' Column text for CREATE TABLE, ADD and (without identity) ALTER COLUMN.
        ''' </summary>
        Friend ReadOnly Property Definition As String
            Get
                If Computed Then Return Q(Name) & " AS (" & ComputedText & ")"
                Dim l_sql As String = Q(Name) & " " & DataType.Sql
                If Identity AndAlso Not Exists Then l_sql &= " IDENTITY(" & IdentitySeed & "," & IdentityIncrement & ")"
                Return l_sql & If(Nullable, " NULL", " NOT NULL")
            End Get
        End Property

        Public Sub Rename(newName_ As String)
            If Exists Then
                Parent.Execute("EXEC sp_rename " & Lit(Parent.FullName & "." & Q(Name)) & ", " & Lit(newName_) & ", N'COLUMN'", "Rename", "Column '" & Name & "'")
            End If
            Name = newName_
        End Sub

        Public Sub Drop()
            If Exists Then
                Parent.Execute("ALTER TABLE " & Parent.FullName & " DROP COLUMN " & Q(Name), "Drop", "Column '" & Name & "'")
            End If
            Parent.Columns.Items.Remove(Me)
        End Sub
    End Class

    Public Enum SqlDataType
        None
        TinyInt
        SmallInt
        Int
        [Decimal]
        NVarChar
        NVarCharMax
        VarChar
        NChar
        [Char]
        NText
        SmallDateTime
        DateTime
        VarBinary
        VarBinaryMax
        Image
        Bit
        UniqueIdentifier
        Timestamp
    End Enum

    Public Class DataType
        Public ReadOnly Property SqlDataType As SqlDataType
        Public ReadOnly Property MaximumLength As Integer
        Public ReadOnly Property NumericPrecision As Integer
        Public ReadOnly Property NumericScale As Integer
        Friend ReadOnly Sql As String

        Friend Sub New(type_ As SqlDataType, sql_ As String, Optional length_ As Integer = 0, Optional precision_ As Integer = 0, Optional scale_ As Integer = 0)
            SqlDataType = type_
            Sql = sql_
            MaximumLength = length_
            NumericPrecision = precision_
            NumericScale = scale_
        End Sub

        Public Shared ReadOnly Property TinyInt As DataType = New DataType(SqlDataType.TinyInt, "tinyint")
        Public Shared ReadOnly Property Int As DataType = New DataType(SqlDataType.Int, "int")
        Public Shared ReadOnly Property NVarCharMax As DataType = New DataType(SqlDataType.NVarCharMax, "nvarchar(max)", -1)
        Public Shared ReadOnly Property SmallDateTime As DataType = New DataType(SqlDataType.SmallDateTime, "smalldatetime")
        Public Shared ReadOnly Property DateTime As DataType = New DataType(SqlDataType.DateTime, "datetime")
        Public Shared ReadOnly Property Image As DataType = New DataType(SqlDataType.Image, "image")
        Public Shared ReadOnly Property VarBinaryMax As DataType = New DataType(SqlDataType.VarBinaryMax, "varbinary(max)", -1)
        Public Shared ReadOnly Property Bit As DataType = New DataType(SqlDataType.Bit, "bit")
        Public Shared ReadOnly Property UniqueIdentifier As DataType = New DataType(SqlDataType.UniqueIdentifier, "uniqueidentifier")

        Public Shared Function [Decimal](scale_ As Integer, precision_ As Integer) As DataType
            Return New DataType(SqlDataType.Decimal, "decimal(" & precision_ & "," & scale_ & ")", 0, precision_, scale_)
        End Function

        Public Shared Function NVarChar(length_ As Integer) As DataType
            Return New DataType(SqlDataType.NVarChar, "nvarchar(" & length_ & ")", length_)
        End Function

        Public Shared Function [Char](length_ As Integer) As DataType
            Return New DataType(SqlDataType.Char, "char(" & length_ & ")", length_)
        End Function

        Public Shared Function VarBinary(length_ As Integer) As DataType
            Return New DataType(SqlDataType.VarBinary, "varbinary(" & length_ & ")", length_)
        End Function

        ''' <summary>
        ''' From a row of INFORMATION_SCHEMA.COLUMNS (lower-case DATA_TYPE; length -1 is max).
        ''' </summary>
        Friend Shared Function FromCatalog(name_ As String, length_ As Integer, precision_ As Integer, scale_ As Integer) As DataType
            If name_ = "rowversion" Then name_ = "timestamp"
            Dim l_sql As String = name_
            Select Case name_
                Case "char", "nchar", "varchar", "nvarchar", "binary", "varbinary"
                    If length_ = -1 Then
                        l_sql &= "(max)"
                        name_ &= "max"
                    Else
                        l_sql &= "(" & length_ & ")"
                    End If
                Case "decimal", "numeric"
                    l_sql &= "(" & precision_ & "," & scale_ & ")"
            End Select
            Dim l_type As SqlDataType = SqlDataType.None
            ' A name with no member here gives SqlDataType.None, though Sql keeps the full text;
            ' bigint, float, numeric, binary, or varchar with length -1 (renamed varcharmax) all
            ' give None, whereas SMO's enum has a member for each.
            [Enum].TryParse(name_, True, l_type)
            Return New DataType(l_type, l_sql, length_, precision_, scale_)
        End Function
    End Class

    Public Enum IndexKeyType
        None = 0
        DriPrimaryKey = 1
    End Enum

    Public Class IndexCollection
        Inherits SmoCollection(Of Index)

        Friend Sub New(load_ As Func(Of List(Of Index)))
            MyBase.New(load_)
        End Sub
    End Class

    Public Class Index
        Inherits NamedSmoObject

        Friend ReadOnly Parent As Table
        Friend Exists As Boolean
        Public Property IndexKeyType As IndexKeyType
        Public Property IsUnique As Boolean
        Public Property FilterDefinition As String = ""
        Public ReadOnly Property IndexedColumns As New SmoCollection(Of IndexedColumn)(Nothing)

        Public Sub New(table_ As Table, name_ As String)
            Parent = table_
            Name = name_
        End Sub

        Private Function ColumnList(included_ As Boolean) As String
            Return String.Join(", ", IndexedColumns.Items.Where(Function(c) c.IsIncluded = included_).Select(Function(c) Q(c.Name) & If(included_, "", If(c.Descending, " DESC", " ASC"))))
        End Function

        Friend ReadOnly Property PrimaryKeySql As String
            Get
                ' The key is always CLUSTERED, unlike SMO, where the index's IsClustered property
                ' decides this for a primary key too; the stub has no such property.
                Return "CONSTRAINT " & Q(Name) & " PRIMARY KEY CLUSTERED (" & ColumnList(False) & ")"
            End Get
        End Property

        Friend ReadOnly Property CreateSql As String
            Get
                ' The index is always NONCLUSTERED, unlike SMO, where IsClustered can make a
                ' non-key index clustered.
                Dim l_sql As String = "CREATE " & If(IsUnique, "UNIQUE ", "") & "NONCLUSTERED INDEX " & Q(Name) & " ON " & Parent.FullName & " (" & ColumnList(False) & ")"
                Dim l_included As String = ColumnList(True)
                If l_included <> "" Then l_sql &= " INCLUDE (" & l_included & ")"
                If FilterDefinition <> "" Then l_sql &= " WHERE " & FilterDefinition
                Return l_sql
            End Get
        End Property

        Public Sub Drop()
            If Exists Then
                If IndexKeyType = IndexKeyType.DriPrimaryKey Then
                    Parent.Execute("ALTER TABLE " & Parent.FullName & " DROP CONSTRAINT " & Q(Name), "Drop", "Index '" & Name & "'")
                Else
                    Parent.Execute("DROP INDEX " & Q(Name) & " ON " & Parent.FullName, "Drop", "Index '" & Name & "'")
                End If
            End If
            Parent.Indexes.Items.Remove(Me)
        End Sub
    End Class

    Public Class IndexedColumn
        Inherits NamedSmoObject

        Friend ReadOnly Descending As Boolean
        Public Property IsIncluded As Boolean

        ''' <summary>
        ''' index_ is ignored, so the column holds no parent index, unlike SMO, whose IndexedColumn
        ''' constructor attaches it to the given index.
        ''' </summary>
        Public Sub New(index_ As Index, name_ As String, descending_ As Boolean)
            Name = name_
            Descending = descending_
        End Sub
    End Class

    ''' <summary>
    ''' Filled only from the catalog, with no Create, Drop, Parent or public constructor, unlike
    ''' SMO's ForeignKey, which can be built for a table and created.
    ''' </summary>
    Public Class ForeignKey
        Inherits NamedSmoObject

        Public Property ReferencedTable As String
        Public ReadOnly Property Columns As New SmoCollection(Of ForeignKeyColumn)(Nothing)

        Friend Sub New()
        End Sub
    End Class

    Public Class ForeignKeyColumn
        Inherits NamedSmoObject

        Public Property ReferencedColumn As String

        Friend Sub New()
        End Sub
    End Class

End Namespace
