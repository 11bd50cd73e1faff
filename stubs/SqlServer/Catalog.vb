' Stand-in (see Program.vb): logins, one shared SQLite connection per database, and the stand-in's own catalog of
' declared SQL Server types, identity, computed columns and indexes (kept as JSON in table __tables of each database).
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text.Json

Public Class ColDef
    Public Name, Type As String
    Public Len, Prec, Scale As Integer
    Public Nullable As Boolean = True
    Public Seed, Inc As Long
    Public Computed As String
    Function Decl() As String
        Select Case Type
            Case "nvarchar", "varchar", "char", "nchar", "varbinary" : Return Type & "_" & If(Len < 0, "max", CStr(Len))
            Case "decimal", "numeric" : Return "decimal_" & Prec & "_" & Scale
            Case "rowversion" : Return "timestamp"
        End Select
        Return Type
    End Function
    Function IsText() As Boolean
        Return Type = "nvarchar" OrElse Type = "varchar" OrElse Type = "char" OrElse Type = "nchar"
    End Function
End Class

Public Class IdxCol
    Public Name As String
    Public Desc, Included As Boolean
End Class

Public Class IdxDef
    Public Name, Filter As String
    Public Pk, Unique As Boolean
    Public Cols As New List(Of IdxCol)
End Class

Public Class TableDef
    Public Name As String
    Public Cols As New List(Of ColDef)
    Public Idx As New List(Of IdxDef)
    Function Col(n As String) As ColDef
        Return Cols.Find(Function(c) String.Equals(c.Name, n, StringComparison.OrdinalIgnoreCase))
    End Function
    Function Index(n As String) As IdxDef
        Return Idx.Find(Function(c) String.Equals(c.Name, n, StringComparison.OrdinalIgnoreCase))
    End Function
End Class

Public Module Server
    Public DataDir As String
    Private Logins As SqliteConnection
    Private ReadOnly Dbs As New Dictionary(Of String, Database)(StringComparer.OrdinalIgnoreCase)

    Sub Init(dir As String, admin As String, pw As String)
        DataDir = Path.GetFullPath(dir)
        Directory.CreateDirectory(DataDir)
        Logins = New SqliteConnection(New SqliteConnectionStringBuilder With {.DataSource = Path.Combine(DataDir, "_logins.sqlite3")}.ToString())
        Logins.Open()
        Run(Logins, "CREATE TABLE IF NOT EXISTS logins (name TEXT PRIMARY KEY COLLATE NOCASE, salt BLOB, hash BLOB)")
        If LoginExists(admin) Then SetPassword(admin, pw) Else AddLogin(admin, pw)
    End Sub

    Function Run(c As SqliteConnection, sql As String, ParamArray ps() As Object) As Integer
        Using cmd = c.CreateCommand()
            cmd.CommandText = sql
            For i = 0 To ps.Length - 1 : cmd.Parameters.AddWithValue("@p" & i, If(ps(i), DBNull.Value)) : Next
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    Function Rows(c As SqliteConnection, sql As String, ParamArray ps() As Object) As List(Of Object())
        Dim r As New List(Of Object())
        Using cmd = c.CreateCommand()
            cmd.CommandText = sql
            For i = 0 To ps.Length - 1 : cmd.Parameters.AddWithValue("@p" & i, If(ps(i), DBNull.Value)) : Next
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    Dim v(rd.FieldCount - 1) As Object
                    rd.GetValues(v)
                    r.Add(v)
                End While
            End Using
        End Using
        Return r
    End Function

    Private Function Hash(salt As Byte(), pw As String) As Byte()
        Return SHA256.HashData(salt.Concat(Encoding.UTF8.GetBytes(pw)).ToArray())
    End Function

    Function LoginExists(u As String) As Boolean
        SyncLock Logins
            Return Rows(Logins, "SELECT 1 FROM logins WHERE name = @p0", u).Count > 0
        End SyncLock
    End Function

    Function LoginNames() As List(Of String)
        SyncLock Logins
            Return Rows(Logins, "SELECT name FROM logins ORDER BY name").Select(Function(r) CStr(r(0))).ToList()
        End SyncLock
    End Function

    Sub AddLogin(u As String, pw As String)
        Dim salt = RandomNumberGenerator.GetBytes(16)
        SyncLock Logins
            Run(Logins, "INSERT INTO logins (name, salt, hash) VALUES (@p0, @p1, @p2)", u, salt, Hash(salt, pw))
        End SyncLock
    End Sub

    Sub SetPassword(u As String, pw As String)
        Dim salt = RandomNumberGenerator.GetBytes(16)
        SyncLock Logins
            Run(Logins, "UPDATE logins SET salt = @p1, hash = @p2 WHERE name = @p0", u, salt, Hash(salt, pw))
        End SyncLock
    End Sub

    Function CheckLogin(u As String, pw As String) As Boolean
        SyncLock Logins
            Dim r = Rows(Logins, "SELECT salt, hash FROM logins WHERE name = @p0", u)
            Return r.Count = 1 AndAlso CType(r(0)(1), Byte()).SequenceEqual(Hash(CType(r(0)(0), Byte()), pw))
        End SyncLock
    End Function

    Function OpenDb(name As String) As Database
        SyncLock Dbs
            Dim d As Database = Nothing
            If Not Dbs.TryGetValue(name, d) Then
                Dim safe = New String(name.ToLowerInvariant().Select(Function(ch) If(Char.IsLetterOrDigit(ch) OrElse ch = "_"c OrElse ch = "-"c, ch, "_"c)).ToArray())
                d = New Database(name, Path.Combine(DataDir, safe & ".db"))
                Dbs(name) = d
            End If
            Return d
        End SyncLock
    End Function
End Module

Public Class Database
    Public Name As String
    Public Conn As SqliteConnection
    Public ReadOnly Lock As New Object
    Public ReadOnly Stack As New List(Of String)
    Shared ReadOnly JsonOpt As New JsonSerializerOptions With {.IncludeFields = True}

    Sub New(n As String, file As String)
        Name = n
        Conn = New SqliteConnection(New SqliteConnectionStringBuilder With {.DataSource = file, .Pooling = False}.ToString())
        Conn.Open()
        ' Text compares here by ordinal case-insensitive order with trailing spaces ignored, not
        ' by a SQL Server collation, so sort order can differ from a culture-aware SQL Server
        ' collation.
        Conn.CreateCollation("NOCASE", Function(a As String, b As String) String.Compare(a.TrimEnd(" "c), b.TrimEnd(" "c), StringComparison.OrdinalIgnoreCase))
        Conn.CreateFunction("like", Function(pattern As Object, value As Object) As Object
                                        If pattern Is Nothing OrElse value Is Nothing OrElse TypeOf pattern Is DBNull OrElse TypeOf value Is DBNull Then Return Nothing
                                        Return If(LikeRegex(CStr(pattern)).IsMatch(System.Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)), 1L, 0L)
                                    End Function)
        Exec("PRAGMA legacy_alter_table=ON")
        Exec("CREATE TABLE IF NOT EXISTS __tables (name TEXT PRIMARY KEY COLLATE NOCASE, def TEXT)")
        Exec("CREATE TABLE IF NOT EXISTS __ident (tbl TEXT PRIMARY KEY COLLATE NOCASE, seed INTEGER, inc INTEGER, cur INTEGER)")
        Exec("CREATE TABLE IF NOT EXISTS __rv (v INTEGER)")
        If CLng(Scalar("SELECT count(*) FROM __rv")) = 0 Then Exec("INSERT INTO __rv VALUES (2000)")
        Exec("CREATE TABLE IF NOT EXISTS __views (name TEXT PRIMARY KEY COLLATE NOCASE, def TEXT, types TEXT)")
        Exec("CREATE TABLE IF NOT EXISTS __roles (role TEXT COLLATE NOCASE, member TEXT COLLATE NOCASE)")
        Exec("CREATE TABLE IF NOT EXISTS __grants (obj TEXT COLLATE NOCASE, perms TEXT, grantee TEXT COLLATE NOCASE)")
    End Sub

    Shared ReadOnly Likes As New Concurrent.ConcurrentDictionary(Of String, RegularExpressions.Regex)
    ' SQL Server LIKE (% _ [set] [^set]), case-insensitive, trailing spaces of the value ignored
    Shared Function LikeRegex(p As String) As RegularExpressions.Regex
        Return Likes.GetOrAdd(p, Function(x)
                                     Dim sb As New StringBuilder("^")
                                     Dim i = 0
                                     While i < x.Length
                                         Dim c = x(i)
                                         If c = "%"c Then
                                             sb.Append(".*")
                                         ElseIf c = "_"c Then
                                             sb.Append("."c)
                                         ElseIf c = "["c AndAlso x.IndexOf("]"c, i + 1) > i + 1 Then
                                             Dim e = x.IndexOf("]"c, i + 1)
                                             Dim body = x.Substring(i + 1, e - i - 1)
                                             Dim neg = body.StartsWith("^")
                                             If neg Then body = body.Substring(1)
                                             sb.Append("[" & If(neg, "^", "") & body.Replace("\", "\\").Replace("[", "\[") & "]")
                                             i = e
                                         Else
                                             sb.Append(RegularExpressions.Regex.Escape(c.ToString()))
                                         End If
                                         i += 1
                                     End While
                                     Return New RegularExpressions.Regex(sb.Append(" *$").ToString(), RegularExpressions.RegexOptions.IgnoreCase Or RegularExpressions.RegexOptions.Singleline Or RegularExpressions.RegexOptions.CultureInvariant)
                                 End Function)
    End Function

    Function Exec(sql As String, ParamArray ps() As Object) As Integer
        Return Server.Run(Conn, sql, ps)
    End Function
    Function Query(sql As String, ParamArray ps() As Object) As List(Of Object())
        Return Server.Rows(Conn, sql, ps)
    End Function
    Function Scalar(sql As String, ParamArray ps() As Object) As Object
        Dim r = Query(sql, ps)
        Return If(r.Count = 0, Nothing, r(0)(0))
    End Function

    ' --- savepoint stack shared by all sessions ---
    Sub Push(sp As String)
        Exec("SAVEPOINT " & sp)
        Stack.Add(sp)
    End Sub
    Sub Release(sp As String)
        Dim i = Stack.IndexOf(sp)
        If i < 0 Then Return
        Exec("RELEASE " & sp)
        Dim rest = Stack.GetRange(i + 1, Stack.Count - i - 1)
        Stack.RemoveRange(i, Stack.Count - i)
        For Each r In rest : Push(r) : Next
    End Sub
    Sub RollbackTo(sp As String, keep As Boolean, drop As ICollection(Of String))
        Dim i = Stack.IndexOf(sp)
        If i < 0 Then Return
        Exec("ROLLBACK TO " & sp)
        Dim rest = Stack.GetRange(i + 1, Stack.Count - i - 1)
        Stack.RemoveRange(i + 1, Stack.Count - i - 1)
        If Not keep Then Exec("RELEASE " & sp) : Stack.RemoveAt(i)
        For Each r In rest
            If drop Is Nothing OrElse Not drop.Contains(r) Then Push(r)
        Next
    End Sub

    ' --- catalog ---
    Function GetTable(n As String) As TableDef
        Dim j = Scalar("SELECT def FROM __tables WHERE name = @p0", n)
        If j Is Nothing Then Return Nothing
        Return JsonSerializer.Deserialize(Of TableDef)(CStr(j), JsonOpt)
    End Function
    Function Tables() As List(Of TableDef)
        Return Query("SELECT def FROM __tables ORDER BY name").Select(Function(r) JsonSerializer.Deserialize(Of TableDef)(CStr(r(0)), JsonOpt)).ToList()
    End Function
    Function ViewName(n As String) As String
        Return CStr(Scalar("SELECT name FROM sqlite_master WHERE type = 'view' AND name = @p0 COLLATE NOCASE", n))
    End Function
    Function ViewNames() As List(Of String)
        Return Query("SELECT name FROM sqlite_master WHERE type = 'view' ORDER BY name").Select(Function(r) CStr(r(0))).ToList()
    End Function
    Function ObjectName(n As String) As String
        Return CStr(Scalar("SELECT name FROM sqlite_master WHERE type IN ('table','view') AND name = @p0 COLLATE NOCASE", n))
    End Function

    Shared Function Q(n As String) As String
        Return """" & n.Replace("""", """""") & """"
    End Function

    Private Function CreateSql(d As TableDef, n As String) As String
        Dim parts As New List(Of String)
        Dim scope = d.Cols.Where(Function(c) c.Computed Is Nothing).ToDictionary(Function(c) c.Name, Function(c) Conv.FromDecl(c.Decl()), StringComparer.OrdinalIgnoreCase)
        For Each c In d.Cols
            If c.Computed IsNot Nothing Then
                parts.Add(Q(c.Name) & " AS (" & Tsql.Expr(c.Computed, scope) & ") VIRTUAL")
            Else
                parts.Add(Q(c.Name) & " " & c.Decl() & If(Not c.Nullable AndAlso c.Inc = 0, " NOT NULL", "") & If(c.IsText(), " COLLATE NOCASE", ""))
            End If
        Next
        Return "CREATE TABLE " & Q(n) & " (" & String.Join(", ", parts) & ")"
    End Function

    Sub CreateIndex(d As TableDef, ix As IdxDef)
        Dim keys = ix.Cols.Where(Function(c) Not c.Included).Select(Function(c) Q(c.Name) & If(c.Desc, " DESC", "")).ToList()
        Exec("CREATE " & If(ix.Pk OrElse ix.Unique, "UNIQUE ", "") & "INDEX " & Q(d.Name & "$" & ix.Name) & " ON " & Q(d.Name) &
             " (" & String.Join(", ", keys) & ")" & If(ix.Filter Is Nothing, "", " WHERE " & Tsql.Expr(ix.Filter)))
    End Sub

    Private Sub CreateExtras(d As TableDef)
        For Each ix In d.Idx : CreateIndex(d, ix) : Next
        Dim lit = "'" & d.Name.Replace("'", "''") & "'"
        For Each c In d.Cols
            ' The trigger fills the identity column only when the insert leaves it null, so
            ' explicit values are accepted without IDENTITY_INSERT and never move the counter in
            ' __ident, whereas SQL Server rejects them unless IDENTITY_INSERT is on and then moves
            ' the current identity past a larger value.
            If c.Inc <> 0 Then
                Exec("CREATE TRIGGER " & Q(d.Name & "$ident") & " AFTER INSERT ON " & Q(d.Name) & " FOR EACH ROW WHEN NEW." & Q(c.Name) & " IS NULL BEGIN " &
                     "UPDATE __ident SET cur = CASE WHEN cur IS NULL THEN seed ELSE cur + inc END WHERE tbl = " & lit & "; " &
                     "UPDATE " & Q(d.Name) & " SET " & Q(c.Name) & " = (SELECT cur FROM __ident WHERE tbl = " & lit & ") WHERE rowid = NEW.rowid; END")
            End If
            If c.Type = "timestamp" OrElse c.Type = "rowversion" Then
                For Each ev In {"INSERT", "UPDATE"}
                    Exec("CREATE TRIGGER " & Q(d.Name & "$rv" & ev) & " AFTER " & ev & " ON " & Q(d.Name) & " FOR EACH ROW BEGIN " &
                         "UPDATE __rv SET v = v + 1; UPDATE " & Q(d.Name) & " SET " & Q(c.Name) & " = (SELECT v FROM __rv) WHERE rowid = NEW.rowid; END")
                Next
            End If
        Next
    End Sub

    ' Creates (old Nothing) or rebuilds a table from its new definition; map: new column name -> old column name.
    Sub Rebuild(old As TableDef, nw As TableDef, Optional map As Dictionary(Of String, String) = Nothing)
        If old Is Nothing Then
            Exec(CreateSql(nw, nw.Name))
        Else
            Exec(CreateSql(nw, "__rebuild"))
            Dim dst As New List(Of String), src As New List(Of String)
            For Each c In nw.Cols
                If c.Computed IsNot Nothing Then Continue For
                Dim o As String = Nothing
                If map Is Nothing OrElse Not map.TryGetValue(c.Name, o) Then o = c.Name
                Dim oc = old.Col(o)
                If oc Is Nothing OrElse oc.Computed IsNot Nothing Then Continue For
                dst.Add(Q(c.Name)) : src.Add(Q(oc.Name))
            Next
            If dst.Count > 0 Then Exec("INSERT INTO __rebuild (" & String.Join(", ", dst) & ") SELECT " & String.Join(", ", src) & " FROM " & Q(old.Name))
            Exec("DROP TABLE " & Q(old.Name))
            Exec("ALTER TABLE __rebuild RENAME TO " & Q(nw.Name))
            Exec("DELETE FROM __tables WHERE name = @p0", old.Name)
            Exec("UPDATE __ident SET tbl = @p1 WHERE tbl = @p0", old.Name, nw.Name)
        End If
        CreateExtras(nw)
        For Each c In nw.Cols.Where(Function(x) x.Type = "timestamp")
            Exec("UPDATE " & Q(nw.Name) & " SET " & Q(c.Name) & " = NULL WHERE " & Q(c.Name) & " IS NULL")
        Next
        Dim idc = nw.Cols.Find(Function(c) c.Inc <> 0)
        If idc Is Nothing Then
            Exec("DELETE FROM __ident WHERE tbl = @p0", nw.Name)
        ElseIf Scalar("SELECT 1 FROM __ident WHERE tbl = @p0", nw.Name) Is Nothing Then
            Exec("INSERT INTO __ident (tbl, seed, inc, cur) VALUES (@p0, @p1, @p2, NULL)", nw.Name, idc.Seed, idc.Inc)
        End If
        Exec("INSERT OR REPLACE INTO __tables (name, def) VALUES (@p0, @p1)", nw.Name, JsonSerializer.Serialize(nw, JsonOpt))
    End Sub

    Sub SaveDef(d As TableDef)
        Exec("INSERT OR REPLACE INTO __tables (name, def) VALUES (@p0, @p1)", d.Name, JsonSerializer.Serialize(d, JsonOpt))
    End Sub

    Sub DropTable(d As TableDef)
        Exec("DROP TABLE " & Q(d.Name))
        Exec("DELETE FROM __tables WHERE name = @p0", d.Name)
        Exec("DELETE FROM __ident WHERE tbl = @p0", d.Name)
    End Sub

    ' Objects a view reads from (names after FROM/JOIN that are tables or views).
    Function DirectDeps(view As String) As List(Of String)
        Dim r As New List(Of String)
        Dim def = Scalar("SELECT def FROM __views WHERE name = @p0", view)
        If def Is Nothing Then Return r
        Dim t = Tsql.Tokenize(CStr(def))
        For i = 0 To t.Count - 2
            If t(i).Kind = "W" AndAlso (t(i).Up = "FROM" OrElse t(i).Up = "JOIN") Then
                Dim j = i + 1
                If j + 1 < t.Count AndAlso t(j).Name.Equals("dbo", StringComparison.OrdinalIgnoreCase) AndAlso t(j + 1).Text = "." Then j += 2
                If j < t.Count AndAlso (t(j).Kind = "W" OrElse t(j).Kind = "I") Then
                    Dim n = ObjectName(t(j).Name)
                    If n IsNot Nothing AndAlso Not r.Contains(n, StringComparer.OrdinalIgnoreCase) Then r.Add(n)
                End If
            End If
        Next
        Return r
    End Function
End Class
