' Stand-in (see Program.vb): DDL, logins, roles, the system procedures and catalog queries the project sends.
Imports System.Text.Json

Partial Public Class Session
    ''' <summary>
    ''' Only these type names are accepted. Other SQL Server types, such as xml, datetime2, time,
    ''' datetimeoffset, smallmoney or sql_variant, fail here with error 2715.
    ''' </summary>
    Shared ReadOnly Types As String() = {"tinyint", "smallint", "int", "bigint", "bit", "decimal", "numeric", "float", "real", "money", "nvarchar", "varchar", "char", "nchar", "ntext", "text",
        "datetime", "smalldatetime", "date", "varbinary", "binary", "image", "uniqueidentifier", "timestamp", "rowversion"}

    Private Shared Function Src(st As List(Of Tok), a As Integer, b As Integer, text As String) As String
        Return text.Substring(st(a).Pos, st(b - 1).EndPos - st(a).Pos)
    End Function

    Private Shared Function Clone(d As TableDef) As TableDef
        Dim o As New JsonSerializerOptions With {.IncludeFields = True}
        Return JsonSerializer.Deserialize(Of TableDef)(JsonSerializer.Serialize(d, o), o)
    End Function

    Private Shared Function IdxCols(t As List(Of Tok), i As Integer, included As Boolean) As List(Of IdxCol)
        Dim r As New List(Of IdxCol)
        For Each c In Tsql.SplitCommas(t, i + 1, Tsql.Match(t, i))
            r.Add(New IdxCol With {.Name = c(0).Name, .Desc = c.Count > 1 AndAlso c(1).Up() = "DESC", .Included = included})
        Next
        Return r
    End Function

    ' a column definition or a table constraint
    Private Function ParseItem(it As List(Of Tok), d As TableDef, text As String) As Object
        Dim k = 0
        If it(0).Up() = "CONSTRAINT" OrElse it(0).Up() = "PRIMARY" OrElse it(0).Up() = "UNIQUE" Then
            Dim ix As New IdxDef
            If it(0).Up() = "CONSTRAINT" Then ix.Name = it(1).Name : k = 2
            If it(k).Up() = "PRIMARY" Then
                ix.Pk = True : k += 2
            ElseIf it(k).Up() = "UNIQUE" Then
                ix.Unique = True : k += 1
            Else
                Throw New SqlErr(102, 15, 1, "Incorrect syntax near '" & it(k).Text & "'.")
            End If
            If it(k).Up() = "CLUSTERED" OrElse it(k).Up() = "NONCLUSTERED" Then k += 1
            ix.Cols = IdxCols(it, k, False)
            ' An unnamed constraint is named PK__ or UQ__ plus the table name. SQL Server also
            ' appends a generated suffix.
            If ix.Name Is Nothing Then ix.Name = If(ix.Pk, "PK__", "UQ__") & d.Name
            Return ix
        End If
        Dim c As New ColDef With {.Name = it(0).Name}
        If it.Count > 1 AndAlso it(1).Up() = "AS" Then
            If it(2).Text = "(" AndAlso Tsql.Match(it, 2) = it.Count - 1 Then c.Computed = Src(it, 3, it.Count - 1, text) Else c.Computed = Src(it, 2, it.Count, text)
            ' A computed column is always typed nvarchar(max) here, while SQL Server derives its
            ' type from the expression.
            c.Type = "nvarchar" : c.Len = -1
            Return c
        End If
        Dim tn = it(1).Name.ToLowerInvariant()
        If Not Types.Contains(tn) Then Throw New SqlErr(2715, 16, 6, "Column, parameter, or variable #" & (d.Cols.Count + 1) & ": Cannot find data type " & it(1).Name & ".")
        k = 2
        Dim a1 As String = Nothing, a2 As String = Nothing
        If k < it.Count AndAlso it(k).Text = "(" Then
            a1 = it(k + 1).Text
            If it(k + 2).Text = "," Then a2 = it(k + 3).Text
            k = Tsql.Match(it, k) + 1
        End If
        Select Case tn
            Case "numeric" : tn = "decimal"
            Case "rowversion" : tn = "timestamp"
        End Select
        c.Type = tn
        If tn = "decimal" Then c.Prec = CInt(If(a1, "18")) : c.Scale = CInt(If(a2, "0"))
        ' A length of max is also taken for char, nchar and binary, which SQL Server rejects.
        If {"nvarchar", "varchar", "char", "nchar", "varbinary", "binary"}.Contains(tn) Then c.Len = If(a1 Is Nothing, 1, If(a1.ToLowerInvariant() = "max", -1, CInt(a1)))
        While k < it.Count
            ' Words not listed, such as a column-level UNIQUE, CLUSTERED or NONCLUSTERED, are
            ' passed over token by token, so no constraint is made, unlike SQL Server.
            Select Case it(k).Up()
                Case "IDENTITY"
                    c.Seed = 1 : c.Inc = 1 : c.Nullable = False
                    If k + 1 < it.Count AndAlso it(k + 1).Text = "(" Then
                        Dim m = Tsql.Match(it, k + 1)
                        Dim a = Tsql.SplitCommas(it, k + 2, m)
                        c.Seed = CLng(Tsql.Emit(a(0))) : If a.Count > 1 Then c.Inc = CLng(Tsql.Emit(a(1)))
                        k = m
                    End If
                Case "NOT" : c.Nullable = False : k += 1
                Case "NULL" : c.Nullable = True
                Case "PRIMARY"
                    ' The key always gets this name, even when a CONSTRAINT name was written
                    ' before PRIMARY KEY.
                    d.Idx.Add(New IdxDef With {.Name = "PK__" & d.Name, .Pk = True, .Cols = New List(Of IdxCol) From {New IdxCol With {.Name = c.Name}}})
                    c.Nullable = False
                ' The collation or constraint name that follows is skipped and not kept, unlike
                ' SQL Server.
                Case "COLLATE", "CONSTRAINT" : k += 1
                Case "DEFAULT"
                    Throw New SqlErr(102, 15, 1, "Incorrect syntax near 'DEFAULT'.") ' not served by the stand-in
            End Select
            k += 1
        End While
        Return c
    End Function

    Private Sub AddItem(d As TableDef, x As Object)
        If TypeOf x Is ColDef Then
            Dim c = CType(x, ColDef)
            If d.Col(c.Name) IsNot Nothing Then Throw New SqlErr(2705, 16, 4, "Column names in each table must be unique. Column name '" & c.Name & "' in table '" & d.Name & "' is specified more than once.")
            d.Cols.Add(c)
        Else
            Dim ix = CType(x, IdxDef)
            If ix.Pk AndAlso d.Idx.Any(Function(i) i.Pk) Then Throw New SqlErr(8110, 16, 0, "Cannot add multiple PRIMARY KEY constraints to table '" & d.Name & "'.")
            If d.Index(ix.Name) IsNot Nothing Then Throw New SqlErr(2714, 16, 5, "There is already an object named '" & ix.Name & "' in the database.")
            d.Idx.Add(ix)
        End If
    End Sub

    Private Sub CheckIndexCols(d As TableDef, ix As IdxDef, forAlter As Boolean)
        For Each c In ix.Cols
            Dim cd = d.Col(c.Name)
            If cd Is Nothing Then Throw New SqlErr(1911, 16, 1, "Column name '" & c.Name & "' does not exist in the target table or view.")
            If ix.Pk Then
                If forAlter AndAlso cd.Nullable Then Throw New SqlErr(8111, 16, 1, "Cannot define PRIMARY KEY constraint on nullable column in table '" & d.Name & "'.")
                cd.Nullable = False
            End If
        Next
    End Sub

    Private Function Ddl(st As List(Of Tok), text As String) As Long
        Dim verb = W0(st, 0)
        Dim i = 1
        Dim unique = False
        While {"UNIQUE", "CLUSTERED", "NONCLUSTERED"}.Contains(W0(st, i))
            unique = unique OrElse W0(st, i) = "UNIQUE" : i += 1
        End While
        Dim what = W0(st, i)
        i += 1
        ' IF EXISTS is skipped, but DROP TABLE IF EXISTS on a missing table still raises error
        ' 3701 below, whereas SQL Server does nothing.
        If what = "TABLE" AndAlso W0(st, i) = "IF" Then i += 2
        Select Case verb & " " & what
            Case "CREATE TABLE"
                Dim n = ObjName(st, i)
                If Db.ObjectName(n) IsNot Nothing Then Throw New SqlErr(2714, 16, 6, "There is already an object named '" & n & "' in the database.")
                Dim d As New TableDef With {.Name = n}
                For Each it In Tsql.SplitCommas(st, i + 1, Tsql.Match(st, i))
                    AddItem(d, ParseItem(it, d, text))
                Next
                For Each ix In d.Idx : CheckIndexCols(d, ix, False) : Next
                Db.Rebuild(Nothing, d)
            Case "ALTER TABLE"
                Dim n = ObjName(st, i)
                Dim d = Db.GetTable(n)
                If d Is Nothing Then Throw New SqlErr(4902, 16, 1, "Cannot find the object """ & n & """ because it does not exist or you do not have permissions.")
                Dim nw = Clone(d)
                Select Case W0(st, i)
                    Case "ADD"
                        Dim rebuild = False
                        For Each it In Tsql.SplitCommas(st, i + 1, st.Count)
                            Dim x = ParseItem(it, nw, text)
                            AddItem(nw, x)
                            If TypeOf x Is ColDef Then
                                Dim c = CType(x, ColDef)
                                If Not c.Nullable AndAlso c.Inc = 0 AndAlso c.Type <> "timestamp" AndAlso Db.Scalar("SELECT 1 FROM " & Database.Q(d.Name) & " LIMIT 1") IsNot Nothing Then
                                    Throw New SqlErr(4901, 16, 1, "ALTER TABLE only allows columns to be added that can contain nulls, or have a DEFAULT definition specified, or the column being added is an identity or timestamp column, or alternatively if none of the previous conditions are satisfied the table must be empty to allow addition of this column. Column '" & c.Name & "' cannot be added to non-empty table '" & d.Name & "' because it does not satisfy these conditions.")
                                End If
                                rebuild = True
                            Else
                                Dim ix = CType(x, IdxDef)
                                If ix.Pk AndAlso d.Idx.Any(Function(q) q.Pk) Then Throw New SqlErr(1779, 16, 0, "Table '" & d.Name & "' already has a primary key defined on it.")
                                CheckIndexCols(nw, ix, True)
                                If Not rebuild Then Db.CreateIndex(nw, ix)
                            End If
                        Next
                        If rebuild Then Db.Rebuild(d, nw) Else Db.SaveDef(nw)
                    Case "ALTER"
                        Dim cn = st(i + 2).Name
                        Dim c = nw.Col(cn)
                        If c Is Nothing Then Throw New SqlErr(4924, 16, 1, "ALTER TABLE ALTER COLUMN failed because column '" & cn & "' does not exist in table '" & d.Name & "'.")
                        Dim x = CType(ParseItem(st.GetRange(i + 2, st.Count - i - 2), New TableDef With {.Name = d.Name}, text), ColDef)
                        c.Type = x.Type : c.Len = x.Len : c.Prec = x.Prec : c.Scale = x.Scale : c.Nullable = x.Nullable AndAlso c.Inc = 0
                        Db.Rebuild(d, nw)
                    Case "DROP"
                        If W0(st, i + 1) = "CONSTRAINT" Then
                            Dim cn = st(i + 2).Name
                            Dim ix = nw.Index(cn)
                            If ix Is Nothing OrElse Not (ix.Pk OrElse ix.Unique) Then Throw New SqlErr(3728, 16, 1, "'" & cn & "' is not a constraint.")
                            nw.Idx.Remove(ix)
                            Db.Exec("DROP INDEX " & Database.Q(d.Name & "$" & ix.Name))
                            Db.SaveDef(nw)
                        ElseIf W0(st, i + 1) = "COLUMN" Then
                            For Each it In Tsql.SplitCommas(st, i + 2, st.Count)
                                Dim c = nw.Col(it(0).Name)
                                If c Is Nothing Then Throw New SqlErr(4924, 16, 1, "ALTER TABLE DROP COLUMN failed because column '" & it(0).Name & "' does not exist in table '" & d.Name & "'.")
                                Dim ix = nw.Idx.Find(Function(q) q.Cols.Any(Function(ic) ic.Name.Equals(c.Name, StringComparison.OrdinalIgnoreCase)))
                                If ix IsNot Nothing Then Throw New SqlErr(5074, 16, 1, "The " & If(ix.Pk, "object", "index") & " '" & ix.Name & "' is dependent on column '" & c.Name & "'.")
                                nw.Cols.Remove(c)
                            Next
                            Db.Rebuild(d, nw)
                        Else
                            Throw New SqlErr(102, 15, 1, "Incorrect syntax near '" & st(i + 1).Text & "'.")
                        End If
                    Case Else
                        Throw New SqlErr(102, 15, 1, "Incorrect syntax near '" & st(i).Text & "'.")
                End Select
            Case "DROP TABLE", "DROP VIEW"
                Dim n = ObjName(st, i)
                If what = "TABLE" Then
                    Dim d = Db.GetTable(n)
                    If d Is Nothing Then Throw New SqlErr(3701, 11, 5, "Cannot drop the table '" & n & "', because it does not exist or you do not have permission.")
                    Db.DropTable(d)
                Else
                    Dim v = Db.ViewName(n)
                    If v Is Nothing Then Throw New SqlErr(3701, 11, 1, "Cannot drop the view '" & n & "', because it does not exist or you do not have permission.")
                    Db.Exec("DROP VIEW " & Database.Q(v))
                    Db.Exec("DELETE FROM __views WHERE name = @p0", v)
                End If
            Case "CREATE INDEX"
                Dim ixn = st(i).Name
                i += 2
                Dim n = ObjName(st, i)
                Dim d = Db.GetTable(n)
                If d Is Nothing Then Throw New SqlErr(1088, 16, 12, "Cannot find the object """ & n & """ because it does not exist or you do not have permissions.")
                If d.Index(ixn) IsNot Nothing Then Throw New SqlErr(1913, 16, 1, "The operation failed because an index or statistics with name '" & ixn & "' already exists on table 'dbo." & d.Name & "'.")
                Dim ix As New IdxDef With {.Name = ixn, .Unique = unique, .Cols = IdxCols(st, i, False)}
                i = Tsql.Match(st, i) + 1
                If W0(st, i) = "INCLUDE" Then ix.Cols.InsertRange(0, IdxCols(st, i + 1, True)) : i = Tsql.Match(st, i + 1) + 1
                If W0(st, i) = "WHERE" Then
                    ' Index options after WITH are dropped, not applied.
                    Dim e = st.FindIndex(i, Function(x) x.Up() = "WITH")
                    ix.Filter = Src(st, i + 1, If(e < 0, st.Count, e), text)
                End If
                CheckIndexCols(d, ix, False)
                d.Idx.Add(ix)
                Db.CreateIndex(d, ix)
                Db.SaveDef(d)
            Case "DROP INDEX"
                Dim ixn = st(i).Name
                i += 2
                Dim n = ObjName(st, i)
                Dim d = Db.GetTable(n)
                Dim ix = d?.Index(ixn)
                If ix Is Nothing Then Throw New SqlErr(3701, 11, 7, "Cannot drop the index 'dbo." & n & "." & ixn & "', because it does not exist or you do not have permission.")
                d.Idx.Remove(ix)
                Db.Exec("DROP INDEX " & Database.Q(d.Name & "$" & ix.Name))
                Db.SaveDef(d)
            Case "CREATE VIEW", "ALTER VIEW"
                Dim n = ObjName(st, i)
                Dim a = st.FindIndex(i, Function(x) x.Up() = "AS")
                Dim old = Db.ViewName(n)
                If verb = "CREATE" AndAlso Db.ObjectName(n) IsNot Nothing Then Throw New SqlErr(2714, 16, 3, "There is already an object named '" & n & "' in the database.")
                If verb = "ALTER" Then
                    If old Is Nothing Then Throw New SqlErr(208, 16, 1, "Invalid object name '" & n & "'.")
                    Db.Exec("DROP VIEW " & Database.Q(old))
                End If
                Dim body = st.GetRange(a + 1, st.Count - a - 1)
                Db.Exec("CREATE VIEW " & Database.Q(n) & " AS " & Tsql.Emit(Tsql.Translate(body, ScopeColumns(body))))
                Db.Query("SELECT * FROM " & Database.Q(n) & " LIMIT 0")
                Dim types As New Dictionary(Of String, ColInfo)(StringComparer.OrdinalIgnoreCase)
                For Each h In If(SelectHints(body, True), New List(Of Hint))
                    If h.AliasName IsNot Nothing AndAlso h.Col IsNot Nothing Then types(h.AliasName) = h.Col
                Next
                Db.Exec("INSERT OR REPLACE INTO __views (name, def, types) VALUES (@p0, @p1, @p2)", n, Src(st, a + 1, st.Count, text), JsonSerializer.Serialize(types, New JsonSerializerOptions With {.IncludeFields = True}))
            Case "CREATE LOGIN", "ALTER LOGIN"
                Dim n = st(i).Name
                ' Only the PASSWORD clause is read, and other options such as DEFAULT_DATABASE or
                ' DISABLE are ignored. A login created without one gets an empty password.
                Dim p = st.FindIndex(Function(x) x.Up() = "PASSWORD")
                Dim pw = If(p > 0, st(p + 2).Name, Nothing)
                If verb = "CREATE" Then
                    If Server.LoginExists(n) Then Throw New SqlErr(15025, 16, 2, "The server principal '" & n & "' already exists.")
                    Server.AddLogin(n, If(pw, ""))
                Else
                    If Not Server.LoginExists(n) Then Throw New SqlErr(15151, 16, 1, "Cannot alter the login '" & n & "', because it does not exist or you do not have permission.")
                    If pw IsNot Nothing Then Server.SetPassword(n, pw)
                End If
            Case "ALTER ROLE"
                ' Neither the role nor the member is checked to exist, whereas SQL Server raises
                ' an error for an unknown principal.
                Dim r = st(i).Name, m = st(i + 3).Name
                Db.Exec("DELETE FROM __roles WHERE role = @p0 AND member = @p1", r, m)
                If W0(st, i + 1) = "ADD" Then Db.Exec("INSERT INTO __roles (role, member) VALUES (@p0, @p1)", r, m)
            Case Else
                ' Any other pair, such as CREATE PROCEDURE, CREATE SCHEMA or CREATE USER, is
                ' rejected with error 102, though SQL Server accepts these statements.
                Throw New SqlErr(102, 15, 1, "Incorrect syntax near '" & If(i - 1 < st.Count, st(i - 1).Text, verb) & "'.")
        End Select
        Return -1
    End Function

    ' --- EXEC ---
    Private Function Proc(st As List(Of Tok)) As Long
        Dim i = 1
        Dim p = ObjName(st, i).ToLowerInvariant()
        Dim args As New List(Of String)
        For Each a In Tsql.SplitCommas(st, i, st.Count)
            ' Only the last token of each argument is kept, so a written parameter name like
            ' @objname is dropped. Arguments therefore bind by position, unlike SQL Server, which
            ' binds named parameters by name.
            args.Add(a.Last().Name)
        Next
        Select Case p
            Case "sp_rename"
                ' Only COLUMN is handled apart from the rest. INDEX or any other @objtype is
                ' treated like OBJECT, so it can only rename a table.
                Dim kind = If(args.Count > 2, args(2).ToUpperInvariant(), "OBJECT")
                Dim parts = Session.Parts(args(0))
                If kind = "COLUMN" Then
                    Dim d = If(parts.Count >= 2, Db.GetTable(parts(parts.Count - 2)), Nothing)
                    Dim c = d?.Col(parts.Last())
                    If c Is Nothing Then Throw New SqlErr(15248, 11, 1, "Either the parameter @objname is ambiguous or the claimed @objtype (COLUMN) is wrong.")
                    If d.Col(args(1)) IsNot Nothing Then Throw New SqlErr(15335, 11, 1, "Error: The new name '" & args(1) & "' is already in use as a COLUMN name and would cause a duplicate that is not permitted.")
                    Dim nw = Clone(d)
                    Dim map As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {{args(1), c.Name}}
                    nw.Col(c.Name).Name = args(1)
                    For Each ix In nw.Idx
                        For Each ic In ix.Cols
                            If ic.Name.Equals(c.Name, StringComparison.OrdinalIgnoreCase) Then ic.Name = args(1)
                        Next
                    Next
                    Db.Rebuild(d, nw, map)
                Else
                    ' Only tables are renamed this way; a view name gives error 15248 here, while
                    ' SQL Server renames it. The caution message SQL Server's sp_rename sends is
                    ' not sent.
                    Dim d = Db.GetTable(parts.Last())
                    If d Is Nothing Then Throw New SqlErr(15248, 11, 1, "Either the parameter @objname is ambiguous or the claimed @objtype (OBJECT) is wrong.")
                    If Db.ObjectName(args(1)) IsNot Nothing Then Throw New SqlErr(15335, 11, 1, "Error: The new name '" & args(1) & "' is already in use as a object name and would cause a duplicate that is not permitted.")
                    Dim nw = Clone(d)
                    nw.Name = args(1)
                    Db.Rebuild(d, nw)
                End If
                Return -1
            Case "sp_refreshview"
                Dim v = Db.ViewName(Parts(args(0)).Last())
                If v Is Nothing Then Throw New SqlErr(15165, 16, 1, "Could not find object '" & args(0) & "' or you do not have permission.")
                Db.Query("SELECT * FROM " & Database.Q(v) & " LIMIT 0")
                Return -1
            Case "sp_msdependencies"
                Dim n = Parts(args(0)).Last()
                Dim seen As New List(Of String), rows As New List(Of Object())
                Dim walk As Action(Of String, Integer) = Nothing
                walk = Sub(o, lvl)
                           For Each dep In Db.DirectDeps(o)
                               If seen.Contains(dep, StringComparer.OrdinalIgnoreCase) Then Continue For
                               seen.Add(dep)
                               walk(dep, lvl + 1)
                               rows.Add({If(Db.ViewName(dep) IsNot Nothing, 4L, 8L), dep, "dbo", CLng(lvl)})
                           Next
                       End Sub
                If Db.ViewName(n) IsNot Nothing Then walk(Db.ViewName(n), 1)
                Result({"oType", "oObjName", "oOwner", "oSequence"}, {"smallint", "nvarchar", "nvarchar", "smallint"}, rows)
                Return rows.Count
        End Select
        Throw New SqlErr(2812, 16, 62, "Could not find stored procedure '" & p & "'.")
    End Function

    ' parts of a multi-part name such as [dbo].[T].[c], dbo.T.c or T (brackets optional, spaces allowed)
    Private Shared Function Parts(s As String) As List(Of String)
        Dim r As New List(Of String), cur As New StringBuilder
        Dim i = 0
        While i < s.Length
            If s(i) = "["c Then
                Dim e = i + 1
                While e < s.Length
                    If s(e) = "]"c Then
                        If e + 1 < s.Length AndAlso s(e + 1) = "]"c Then cur.Append("]"c) : e += 2 : Continue While
                        Exit While
                    End If
                    cur.Append(s(e)) : e += 1
                End While
                i = e + 1
            ElseIf s(i) = "."c Then
                r.Add(cur.ToString()) : cur.Clear() : i += 1
            Else
                cur.Append(s(i)) : i += 1
            End If
        End While
        r.Add(cur.ToString())
        If r.Count > 1 AndAlso r(0).Trim().Equals("dbo", StringComparison.OrdinalIgnoreCase) Then r.RemoveAt(0)
        Return r.Select(Function(x) x.Trim()).ToList()
    End Function

    Private Sub Result(names As String(), types As String(), rows As List(Of Object()))
        Dim cols = names.Select(Function(n, k) New ColInfo With {.Name = n, .Type = types(k), .Len = If(types(k) = "nvarchar", -1, 0)}).ToList()
        SendRows(cols, rows)
    End Sub

    ' --- catalog queries (the texts agreed with the SMO replacement) ---
    Shared ReadOnly CatalogTexts As String() = {
        "SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_TYPE = 'BASE TABLE'",
        "SELECT TABLE_NAME FROM INFORMATION_SCHEMA.VIEWS",
        "SELECT TABLE_NAME, COLUMN_NAME, DATA_TYPE, CHARACTER_MAXIMUM_LENGTH, NUMERIC_PRECISION, NUMERIC_SCALE, IS_NULLABLE FROM INFORMATION_SCHEMA.COLUMNS ORDER BY TABLE_NAME, ORDINAL_POSITION",
        "SELECT OBJECT_NAME(object_id) AS table_name, name, seed_value, increment_value FROM sys.identity_columns",
        "SELECT OBJECT_NAME(object_id) AS table_name, name, definition FROM sys.computed_columns",
        "SELECT OBJECT_NAME(i.object_id) AS table_name, i.name, i.is_primary_key, i.is_unique, i.filter_definition, COL_NAME(ic.object_id, ic.column_id) AS column_name, ic.is_descending_key, ic.is_included_column FROM sys.indexes i INNER JOIN sys.index_columns ic ON ic.object_id = i.object_id AND ic.index_id = i.index_id ORDER BY i.object_id, i.index_id, ic.key_ordinal",
        "SELECT name FROM sys.sql_logins",
        "SELECT r.name AS role_name, m.name AS member_name FROM sys.database_role_members rm INNER JOIN sys.database_principals r ON r.principal_id = rm.role_principal_id INNER JOIN sys.database_principals m ON m.principal_id = rm.member_principal_id",
        "SELECT OBJECT_NAME(fk.parent_object_id) AS table_name, fk.name, OBJECT_NAME(fk.referenced_object_id) AS referenced_table, COL_NAME(fkc.parent_object_id, fkc.parent_column_id) AS column_name, COL_NAME(fkc.referenced_object_id, fkc.referenced_column_id) AS referenced_column FROM sys.foreign_keys fk INNER JOIN sys.foreign_key_columns fkc ON fkc.constraint_object_id = fk.object_id"}
    Shared ReadOnly CatalogKeys As List(Of String) = CatalogTexts.Select(Function(s) Norm(Tsql.Tokenize(s))).ToList()

    Private Shared Function Norm(t As List(Of Tok)) As String
        Return String.Join(" ", t.Where(Function(x) x.Text <> ";").Select(Function(x) x.Text.ToUpperInvariant()))
    End Function

    Private Function Catalog(st As List(Of Tok)) As Long
        Dim key = Norm(st)
        If key.Contains("SQL_EXPRESSION_DEPENDENCIES") Then
            Dim k = Enumerable.Range(0, st.Count - 2).First(Function(j) st(j).Up() = "OBJECT_ID" AndAlso st(j + 1).Text = "(")
            Dim target = Parts(st(k + 2).Name).Last()
            Dim rows = Db.ViewNames().Where(Function(v) Db.DirectDeps(v).Contains(target, StringComparer.OrdinalIgnoreCase)).Select(Function(v) New Object() {"EXEC sp_refreshview '" & v.Replace("'", "''") & "'"}).ToList()
            Result({""}, {"nvarchar"}, rows)
            Return rows.Count
        End If
        Dim q = CatalogKeys.IndexOf(key)
        If q < 0 Then Return -2
        Dim r As New List(Of Object())
        Dim tables = Db.Tables()
        Select Case q
            Case 0 : r = tables.Select(Function(d) New Object() {d.Name}).ToList()
                Result({"TABLE_NAME"}, {"nvarchar"}, r)
            Case 1 : r = Db.ViewNames().Select(Function(v) New Object() {v}).ToList()
                Result({"TABLE_NAME"}, {"nvarchar"}, r)
            Case 2
                Dim all As New List(Of Tuple(Of String, ColDef))
                For Each d In tables
                    For Each c In d.Cols : all.Add(Tuple.Create(d.Name, c)) : Next
                Next
                For Each v In Db.ViewNames()
                    Dim info As List(Of Object())
                    Try
                        info = Db.Query("SELECT name, type, ""notnull"" FROM pragma_table_info(@p0)", v)
                    Catch ex As SqliteException
                        Continue For ' its base object is gone; SQL Server would still list the columns it recorded
                    End Try
                    For Each row In info
                        Dim c = New ColDef With {.Name = CStr(row(0)), .Type = "nvarchar", .Len = -1}
                        Dim p = CStr(row(1)).ToLowerInvariant().Split("_"c)
                        If Types.Contains(p(0)) Then
                            c.Type = p(0)
                            If p.Length = 2 Then c.Len = If(p(1) = "max", -1, CInt(p(1)))
                            If p.Length = 3 Then c.Prec = CInt(p(1)) : c.Scale = CInt(p(2))
                        End If
                        all.Add(Tuple.Create(v, c))
                    Next
                Next
                For Each x In all.OrderBy(Function(a) a.Item1, StringComparer.OrdinalIgnoreCase)
                    Dim c = x.Item2
                    Dim chars As Object = Nothing, prec As Object = Nothing, scale As Object = Nothing
                    Select Case c.Type
                        Case "nvarchar", "varchar", "char", "nchar", "varbinary", "binary" : chars = CLng(c.Len)
                        Case "image", "text" : chars = 2147483647L
                        Case "ntext" : chars = 1073741823L
                        Case "tinyint" : prec = 3L : scale = 0L
                        Case "smallint" : prec = 5L : scale = 0L
                        Case "int" : prec = 10L : scale = 0L
                        Case "bigint" : prec = 19L : scale = 0L
                        Case "decimal" : prec = CLng(c.Prec) : scale = CLng(c.Scale)
                        ' real and money get no precision here, while SQL Server reports 24 for
                        ' real and 19 with scale 4 for money.
                        Case "float" : prec = 53L
                    End Select
                    r.Add({x.Item1, c.Name, c.Type, chars, prec, scale, If(c.Nullable, "YES", "NO")})
                Next
                Result({"TABLE_NAME", "COLUMN_NAME", "DATA_TYPE", "CHARACTER_MAXIMUM_LENGTH", "NUMERIC_PRECISION", "NUMERIC_SCALE", "IS_NULLABLE"},
                       {"nvarchar", "nvarchar", "nvarchar", "int", "tinyint", "int", "nvarchar"}, r)
            Case 3
                For Each d In tables
                    For Each c In d.Cols.Where(Function(x) x.Inc <> 0) : r.Add({d.Name, c.Name, c.Seed, c.Inc}) : Next
                Next
                ' SQL Server types seed_value and increment_value as sql_variant. Here they are
                ' declared int and carry Long values.
                Result({"table_name", "name", "seed_value", "increment_value"}, {"nvarchar", "nvarchar", "int", "int"}, r)
            Case 4
                For Each d In tables
                    ' The source text is returned in one pair of parentheses. SQL Server returns
                    ' its own normalized form, with bracketed names and extra parentheses, so the
                    ' two texts can differ.
                    For Each c In d.Cols.Where(Function(x) x.Computed IsNot Nothing) : r.Add({d.Name, c.Name, "(" & c.Computed & ")"}) : Next
                Next
                Result({"table_name", "name", "definition"}, {"nvarchar", "nvarchar", "nvarchar"}, r)
            Case 5
                For Each d In tables
                    For Each ix In d.Idx.OrderBy(Function(x) If(x.Pk, 0, 1))
                        For Each c In ix.Cols.OrderBy(Function(x) If(x.Included, 0, 1))
                            ' filter_definition is the raw text after WHERE, not SQL Server's
                            ' normalized form. Indexes are listed primary key first, not by
                            ' index_id.
                            r.Add({d.Name, ix.Name, ix.Pk, ix.Pk OrElse ix.Unique, ix.Filter, c.Name, c.Desc, c.Included})
                        Next
                    Next
                Next
                Result({"table_name", "name", "is_primary_key", "is_unique", "filter_definition", "column_name", "is_descending_key", "is_included_column"},
                       {"nvarchar", "nvarchar", "bit", "bit", "nvarchar", "nvarchar", "bit", "bit"}, r)
            Case 6 : r = Server.LoginNames().Select(Function(n) New Object() {n}).ToList()
                Result({"name"}, {"nvarchar"}, r)
            ' Only stored rows are returned; SQL Server also lists built-in memberships such as
            ' dbo in db_owner.
            Case 7 : r = Db.Query("SELECT role, member FROM __roles ORDER BY role, member")
                Result({"role_name", "member_name"}, {"nvarchar", "nvarchar"}, r)
            Case 8
                ' No foreign keys are kept, so this result is always empty.
                Result({"table_name", "name", "referenced_table", "column_name", "referenced_column"}, {"nvarchar", "nvarchar", "nvarchar", "nvarchar", "nvarchar"}, r)
        End Select
        Return r.Count
    End Function
End Class
