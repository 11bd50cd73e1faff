' Stand-in (see Program.vb): runs the statements of a batch against the session's SQLite database.
Imports System.Globalization

Partial Public Class Session
    Private TranCount As Integer
    Private Wrote As Boolean ' the open transaction ran more than SELECTs
    Private TranDesc As Long
    Private ReadOnly Saves As New List(Of String()) ' {user name, savepoint}
    Private SpSeq As Integer
    Private LastIdentity As Object
    Private Vars As Dictionary(Of String, RpcParam) ' parameters of the running sp_executesql

    Class Hint
        Public Col As ColInfo
        Public Named As Boolean
        Public AliasName As String
    End Class

    ' inProc: the statements of an RPC call (DONEINPROC); False when a statement failed
    Private Function RunBatch(sql As String, Optional inProc As Boolean = False) As Boolean
        Dim stmts As New List(Of List(Of Tok))
        Dim tok = If(inProc, &HFF, &HFD), ok = True
        Try
            Dim toks = Tsql.Tokenize(sql)
            Dim cur As New List(Of Tok)
            Dim d = 0
            For Each t In toks
                If t.Kind = "P" AndAlso t.Text = "(" Then d += 1
                If t.Kind = "P" AndAlso t.Text = ")" Then d -= 1
                ' Statements here are split only at semicolons outside parentheses, so two
                ' statements with no semicolon between them reach Statement as one. SQL Server
                ' does not need semicolons to tell statements apart.
                If d = 0 AndAlso t.Kind = "P" AndAlso t.Text = ";" AndAlso Not IsViewDdl(cur) Then
                    If cur.Count > 0 Then stmts.Add(cur)
                    cur = New List(Of Tok)
                Else
                    cur.Add(t)
                End If
            Next
            If cur.Count > 0 Then stmts.Add(cur)
        Catch e As SqlErr
            SendError(e) : Done(2, 0, 0, tok) : Return False
        End Try
        If stmts.Count = 0 Then Done(0, 0, 0, tok) : Return True
        For n = 0 To stmts.Count - 1
            Dim more = If(inProc OrElse n < stmts.Count - 1, 1, 0)
            Dim mark = Out.Length
            Try
                Dim cnt = Statement(stmts(n), sql)
                Dim cmd = Array.IndexOf({"SELECT", "INSERT", "DELETE", "UPDATE"}, stmts(n)(0).Up())
                Done(more Or If(cnt >= 0, &H10, 0), If(cmd < 0, 0, {&HC1, &HC3, &HC4, &HC5}(Math.Max(cmd, 0))), Math.Max(cnt, 0), tok)
            Catch ex As Exception
                Out.SetLength(mark) : Out.Position = mark
                Dim e = If(TryCast(ex, SqlErr), MapError(ex, stmts(n)))
                SendError(e) : ok = False
                If e.AbortBatch AndAlso TranCount > 0 Then EndTran(False) : EnvEnd(False, TranDesc)
                Done(If(e.AbortBatch, 0, more) Or 2, &HC1, 0, tok)
                If e.AbortBatch Then Exit For
            End Try
        Next
        Return ok
    End Function

    Private Shared Function IsViewDdl(t As List(Of Tok)) As Boolean
        Return t.Count >= 2 AndAlso (t(0).Up() = "CREATE" OrElse t(0).Up() = "ALTER") AndAlso t(1).Up() = "VIEW"
    End Function

    Private Function MapError(ex As Exception, st As List(Of Tok)) As SqlErr
        Dim m = ex.Message
        Dim se = TryCast(ex, SqliteException)
        If se Is Nothing Then
            Console.Error.WriteLine("session " & Spid & ": " & ex.ToString())
            Return New SqlErr(50000, 16, 1, m)
        End If
        m = m.Replace("SQLite Error " & se.SqliteErrorCode & ": ", "").Trim().TrimEnd("."c).Trim("'"c)
        If st.Count > 2 AndAlso st(0).Up() = "ALTER" Then m = m.Replace("__rebuild", ObjName(st, 2))
        Dim rx = Function(p As String) Text.RegularExpressions.Regex.Match(m, p)
        Dim g As Text.RegularExpressions.Match
        g = rx("no such table: (?:main\.)?(.+)$")
        If g.Success Then Return New SqlErr(208, 16, 1, "Invalid object name '" & g.Groups(1).Value & "'.")
        g = rx("no such column: (.+)$")
        If g.Success Then
            Dim c = g.Groups(1).Value
            If c.Contains("."c) Then Return New SqlErr(4104, 16, 1, "The multi-part identifier """ & c & """ could not be bound.")
            Return New SqlErr(207, 16, 1, "Invalid column name '" & c & "'.")
        End If
        g = rx("near ""(.*)"": syntax error")
        If g.Success Then Return New SqlErr(102, 15, 1, "Incorrect syntax near '" & g.Groups(1).Value & "'.")
        If m.Contains("incomplete input") Then Return New SqlErr(102, 15, 1, "Incorrect syntax near '" & st.Last().Text & "'.")
        g = rx("UNIQUE constraint failed: ([^.]+)\.(.+)$")
        If g.Success Then Return DupKey(g.Groups(1).Value, g.Groups(2).Value.Split(","c).Select(Function(x) x.Trim().Substring(x.Trim().IndexOf("."c) + 1)).ToList(), st)
        g = rx("NOT NULL constraint failed: ([^.]*)\.(.+)$")
        If g.Success Then
            Dim verb = If(st(0).Up() = "INSERT", "INSERT", "UPDATE")
            Return New SqlErr(515, 16, 2, "Cannot insert the value NULL into column '" & g.Groups(2).Value & "', table '" & Db.Name & ".dbo." & g.Groups(1).Value & "'; column does not allow nulls. " & verb & " fails.")
        End If
        g = rx("(?:table|view|index|trigger) (?:""?)(.+?)(?:""?) already exists")
        If g.Success Then Return New SqlErr(2714, 16, 6, "There is already an object named '" & g.Groups(1).Value & "' in the database.")
        g = rx("no such function: (.+)$")
        If g.Success Then Return New SqlErr(195, 15, 10, "'" & g.Groups(1).Value & "' is not a recognized built-in function name.")
        Return New SqlErr(50000, 16, 1, m)
    End Function

    Private Function DupKey(tbl As String, cols As List(Of String), st As List(Of Tok)) As SqlErr
        Dim d = Db.GetTable(tbl)
        Dim ix As IdxDef = Nothing
        If d IsNot Nothing Then
            Dim cands = d.Idx.Where(Function(x) (x.Pk OrElse x.Unique) AndAlso x.Cols.Where(Function(c) Not c.Included).Select(Function(c) c.Name.ToLowerInvariant()).SequenceEqual(cols.Select(Function(c) c.ToLowerInvariant()))).ToList()
            ix = If(cands.Find(Function(x) x.Pk), cands.FirstOrDefault())
        End If
        Dim vals = String.Join(", ", cols.Select(Function(c) If(ValueOf(st, c), "?")))
        Dim nm = If(d IsNot Nothing, d.Name, tbl)
        If st(0).Up() = "CREATE" OrElse (st(0).Up() = "ALTER" AndAlso st.Any(Function(x) x.Up() = "CONSTRAINT")) Then
            Dim k = st.FindIndex(Function(x) x.Up() = "INDEX" OrElse x.Up() = "CONSTRAINT")
            Dim q = String.Join(", ", cols.Select(Function(c) Database.Q(c)))
            Dim dup = Db.Query("SELECT " & q & " FROM " & Database.Q(nm) & " GROUP BY " & q & " HAVING count(*) > 1 LIMIT 1")
            If dup.Count > 0 Then vals = String.Join(", ", dup(0).Select(Function(v) If(TypeOf v Is DBNull, "<NULL>", System.Convert.ToString(v, CultureInfo.InvariantCulture))))
            Return New SqlErr(1505, 16, 1, "The CREATE UNIQUE INDEX statement terminated because a duplicate key was found for the object name 'dbo." & nm & "' and the index name '" & st(k + 1).Name & "'. The duplicate key value is (" & vals & ").")
        End If
        If ix IsNot Nothing AndAlso ix.Pk Then
            Return New SqlErr(2627, 14, 1, "Violation of PRIMARY KEY constraint '" & ix.Name & "'. Cannot insert duplicate key in object 'dbo." & nm & "'. The duplicate key value is (" & vals & ").")
        End If
        Return New SqlErr(2601, 14, 1, "Cannot insert duplicate key row in object 'dbo." & nm & "' with unique index '" & If(ix?.Name, "?") & "'. The duplicate key value is (" & vals & ").")
    End Function

    ' the literal given for a column in INSERT ... (cols) VALUES (...) or UPDATE ... SET col = lit
    Private Shared Function ValueOf(st As List(Of Tok), col As String) As String
        Try
            If st(0).Up() = "INSERT" Then
                Dim p = st.FindIndex(Function(x) x.Text = "(")
                Dim cols = Tsql.SplitCommas(st, p + 1, Tsql.Match(st, p))
                Dim v = st.FindIndex(Function(x) x.Up() = "VALUES")
                Dim vals = Tsql.SplitCommas(st, v + 2, Tsql.Match(st, v + 1))
                For k = 0 To cols.Count - 1
                    If cols(k).Count = 1 AndAlso cols(k)(0).Name.Equals(col, StringComparison.OrdinalIgnoreCase) AndAlso vals(k).Count = 1 Then Return vals(k)(0).Name
                Next
            ElseIf st(0).Up() = "UPDATE" Then
                For k = 0 To st.Count - 3
                    If st(k).IsIdent() AndAlso st(k).Name.Equals(col, StringComparison.OrdinalIgnoreCase) AndAlso st(k + 1).Text = "=" AndAlso (st(k + 2).Kind = "S" OrElse st(k + 2).Kind = "N") Then Return st(k + 2).Name
                Next
            End If
        Catch
        End Try
        Return Nothing
    End Function

    ' --- transactions ---
    Private Function NewSp() As String
        SpSeq += 1
        Return "t" & Spid & "_" & SpSeq
    End Function

    Private Sub BeginTran(name As String)
        If TranCount > 0 Then TranCount += 1 : Return
        Dim sp = NewSp()
        Db.Push(sp)
        Saves.Clear() : Saves.Add({If(name, ""), sp})
        TranCount = 1 : TranDesc = NewDescriptor() : Wrote = False
        EnvBegin(TranDesc)
    End Sub

    Private Sub CommitTran()
        If TranCount = 0 Then Throw New SqlErr(3902, 16, 1, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.")
        TranCount -= 1
        If TranCount > 0 Then Return
        DropSaves(1)
        Db.Release(Saves(0)(1))
        Saves.Clear()
        EnvEnd(True, TranDesc)
    End Sub

    Private Sub DropSaves(from As Integer)
        For k = Saves.Count - 1 To from Step -1
            Db.Stack.Remove(Saves(k)(1)) ' released together with the savepoint below it
            Saves.RemoveAt(k)
        Next
    End Sub

    Private Sub RollbackTran(name As String)
        If TranCount = 0 Then Throw New SqlErr(3903, 16, 1, "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.")
        ' Transaction and savepoint names are matched without regard to case in this stub. SQL
        ' Server treats transaction names as case sensitive even on a case-insensitive instance.
        If name <> "" AndAlso Not name.Equals(Saves(0)(0), StringComparison.OrdinalIgnoreCase) Then
            Dim k = Saves.FindLastIndex(Function(s) s(0).Equals(name, StringComparison.OrdinalIgnoreCase))
            If k <= 0 Then Throw New SqlErr(6401, 16, 1, "Cannot roll back " & name & ". No transaction or savepoint of that name was found.")
            Dim later = Saves.Skip(k + 1).Select(Function(s) s(1)).ToList()
            Db.RollbackTo(Saves(k)(1), True, later)
            Saves.RemoveRange(k + 1, Saves.Count - k - 1)
            Return
        End If
        EndTran(False)
        EnvEnd(False, TranDesc)
    End Sub

    Private Sub SaveTran(name As String)
        If TranCount = 0 Then Throw New SqlErr(628, 16, 0, "Cannot issue SAVE TRANSACTION when there is no active transaction.")
        Dim sp = NewSp()
        Db.Push(sp)
        Saves.Add({name, sp})
    End Sub

    ' rolls back the session's transaction (no ENVCHANGE); one that only read is released, so it keeps what other sessions committed inside it
    Private Sub EndTran(commit As Boolean)
        If TranCount = 0 Then Return
        If Not Wrote Then DropSaves(1) : Db.Release(Saves(0)(1)) : Saves.Clear() : TranCount = 0 : Return
        Db.RollbackTo(Saves(0)(1), False, Saves.Select(Function(s) s(1)).ToList())
        Saves.Clear()
        TranCount = 0
    End Sub

    ' --- statements ---
    Private Function W0(st As List(Of Tok), i As Integer) As String
        Return If(i < st.Count, st(i).Up(), "")
    End Function

    ' @@TRANCOUNT and the RPC parameters as literals
    Private Function Bind(st As List(Of Tok)) As List(Of Tok)
        Dim r As New List(Of Tok)
        For Each t In st
            Dim x As RpcParam = Nothing
            If t.Kind = "V" AndAlso t.Text.Equals("@@TRANCOUNT", StringComparison.OrdinalIgnoreCase) Then
                r.Add(New Tok With {.Kind = "N", .Text = CStr(TranCount), .Name = CStr(TranCount), .Pos = t.Pos, .EndPos = t.EndPos})
            ElseIf t.Kind = "V" AndAlso Vars IsNot Nothing AndAlso Vars.TryGetValue(t.Text, x) Then
                r.Add(LitTok(x.Value, t))
            Else
                r.Add(t)
            End If
        Next
        Return r
    End Function

    Private Shared Function LitTok(v As Object, at As Tok) As Tok
        Dim inv = CultureInfo.InvariantCulture
        Dim s As String = Nothing, k As Tok
        If TypeOf v Is String Then
            s = CStr(v)
        ElseIf TypeOf v Is Date Then
            s = CDate(v).ToString(If(CDate(v).Millisecond = 0, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.fff"), inv)
        ElseIf TypeOf v Is Guid Then
            s = v.ToString().ToUpperInvariant()
        End If
        If s IsNot Nothing Then
            k = Tok.Make("S", Tsql.Lit(s), True) : k.Name = s
        ElseIf v Is Nothing Then
            k = Tok.Make("W", "NULL")
        ElseIf TypeOf v Is Byte() Then
            k = Tok.Make("B", "X'" & System.Convert.ToHexString(CType(v, Byte())) & "'")
        ElseIf TypeOf v Is Boolean Then
            k = Tok.Make("N", If(CBool(v), "1", "0"))
        ElseIf TypeOf v Is Double Then
            k = Tok.Make("N", CDbl(v).ToString("R", inv))
        Else
            k = Tok.Make("N", System.Convert.ToString(v, inv))
        End If
        k.Pos = at.Pos : k.EndPos = at.EndPos
        Return k
    End Function

    Private Function Statement(st0 As List(Of Tok), src As String) As Long
        Dim target As RpcParam = Nothing
        If W0(st0, 0) = "SET" AndAlso st0.Count > 3 AndAlso st0(1).Kind = "V" AndAlso st0(2).Text = "=" AndAlso Vars IsNot Nothing AndAlso Vars.TryGetValue(st0(1).Text, target) Then
            Dim e = Bind(st0.GetRange(3, st0.Count - 3))
            target.Value = Conv.ToWire(Db.Scalar("SELECT " & Tsql.Emit(Tsql.Translate(e, ScopeColumns(e)))), target.Col)
            Return -1
        End If
        Dim st = Bind(st0)
        Select Case W0(st, 0)
            Case "BEGIN"
                If W0(st, 1) = "TRAN" OrElse W0(st, 1) = "TRANSACTION" Then BeginTran(If(st.Count > 2, st(2).Name, "")) : Return -1
            Case "COMMIT"
                CommitTran() : Return -1
            Case "ROLLBACK"
                Dim nm = If(st.Count > 2, st(2).Name, If(st.Count = 2 AndAlso W0(st, 1) <> "TRAN" AndAlso W0(st, 1) <> "TRANSACTION", st(1).Name, ""))
                RollbackTran(nm) : Return -1
            Case "SAVE"
                SaveTran(st(st.Count - 1).Name) : Return -1
            ' Every SET option and every PRINT is accepted and has no effect in this stub. In SQL
            ' Server, SET NOCOUNT ON, for example, leaves the row count out of DONE tokens, and
            ' PRINT sends an informational message to the client.
            Case "SET", "PRINT"
                Return -1
        End Select
        If W0(st, 0) <> "SELECT" OrElse st.Exists(Function(x) x.Up() = "INTO") Then Wrote = True
        Dim sp = "s" & Spid
        Db.Push(sp)
        Try
            Dim r = Run(st, src)
            Db.Release(sp)
            Return r
        Catch
            Db.RollbackTo(sp, False, Nothing)
            Throw
        End Try
    End Function

    Private Function Run(st As List(Of Tok), src As String) As Long
        Select Case W0(st, 0)
            Case "SELECT", "WITH"
                Dim c = Catalog(st)
                If c >= -1 Then Return c
                ' SCOPE_IDENTITY() and @@IDENTITY both return LastIdentity here, and only Insert
                ' sets that value. In SQL Server, @@IDENTITY also picks up identities generated in
                ' other scopes, such as triggers, while SCOPE_IDENTITY() does not.
                If st.Count >= 4 AndAlso (W0(st, 1) = "SCOPE_IDENTITY" OrElse st(1).Text = "@@IDENTITY") Then
                    SendColumns(New List(Of ColInfo) From {New ColInfo With {.Type = "decimal", .Prec = 38, .Scale = 0, .Name = ""}})
                    SendRow(New List(Of ColInfo) From {New ColInfo With {.Type = "decimal", .Prec = 38}}, {LastIdentity})
                    Return 1
                End If
                Return Query(st)
            Case "INSERT" : Return Insert(st)
            Case "UPDATE", "DELETE"
                If W0(st, 0) = "DELETE" Then CheckTarget(st, If(W0(st, 1) = "FROM", 2, 1)) Else CheckTarget(st, 1)
                Dim scope = ScopeColumns(st)
                CheckLiterals(st, scope)
                If W0(st, 0) = "UPDATE" Then
                    Dim d = Db.GetTable(ObjName(st, 1))
                    Dim k = st.FindIndex(Function(x) x.Up() = "SET") + 1
                    While d IsNot Nothing AndAlso k > 0 AndAlso k + 2 < st.Count AndAlso st(k).Up() <> "WHERE"
                        If st(k).Text = "(" Then k = Tsql.Match(st, k)
                        Dim cd = If(st(k).IsIdent(), d.Col(st(k).Name), Nothing)
                        If cd IsNot Nothing AndAlso cd.Type <> "image" AndAlso st(k + 1).Text = "=" AndAlso st(k + 2).Kind = "S" Then FixLiteral(st(k + 2), Conv.FromDecl(cd.Decl()), d.Name & "', column '" & cd.Name)
                        k += 1
                    End While
                End If
                Return Db.Exec(Tsql.Emit(Tsql.Translate(st, scope)))
            Case "CREATE", "ALTER", "DROP" : Return Ddl(st, src)
            Case "EXEC", "EXECUTE" : Return Proc(st)
            Case "GRANT"
                Dim onAt = st.FindIndex(Function(x) x.Up() = "ON"), toAt = st.FindIndex(Function(x) x.Up() = "TO")
                Db.Exec("INSERT INTO __grants (obj, perms, grantee) VALUES (@p0, @p1, @p2)", st(toAt - 1).Name, Tsql.Emit(st.GetRange(1, onAt - 1)), st(toAt + 1).Name)
                Return -1
        End Select
        If st(0).Kind = "W" AndAlso st.Count = 1 Then Throw New SqlErr(2812, 16, 62, "Could not find stored procedure '" & st(0).Text & "'.")
        Throw New SqlErr(102, 15, 1, "Incorrect syntax near '" & st(0).Text & "'.")
    End Function

    Private Sub CheckTarget(st As List(Of Tok), i As Integer)
        Dim n = ObjName(st, i)
        If Db.ObjectName(n) Is Nothing Then Throw New SqlErr(208, 16, 1, "Invalid object name '" & n & "'.")
    End Sub

    ' last part of [dbo].[T] / dbo.T / T at i; i moves past it
    Private Shared Function ObjName(st As List(Of Tok), ByRef i As Integer) As String
        Dim n = st(i).Name
        i += 1
        While i + 1 < st.Count AndAlso st(i).Text = "." AndAlso st(i + 1).IsIdent()
            n = st(i + 1).Name : i += 2
        End While
        Return n
    End Function

    Private Function Insert(st As List(Of Tok)) As Long
        Dim i = If(W0(st, 1) = "INTO", 2, 1)
        Dim n = ObjName(st, i)
        Dim d = Db.GetTable(n)
        If d Is Nothing AndAlso Db.ViewName(n) Is Nothing Then Throw New SqlErr(208, 16, 1, "Invalid object name '" & n & "'.")
        Dim t = New List(Of Tok)(st)
        If i < t.Count AndAlso t(i).Text = "(" Then
            Dim m = Tsql.Match(t, i)
            If d IsNot Nothing Then
                Dim cols = Tsql.SplitCommas(t, i + 1, m)
                For Each c In cols
                    Dim cd = If(c.Count = 1, d.Col(c(0).Name), Nothing)
                    ' Set options are ignored in this stub, so naming an identity column in the
                    ' column list always fails. SQL Server accepts explicit identity values once
                    ' SET IDENTITY_INSERT is ON for the table.
                    If cd IsNot Nothing AndAlso cd.Inc <> 0 Then Throw New SqlErr(544, 16, 1, "Cannot insert explicit value for identity column in table '" & d.Name & "' when IDENTITY_INSERT is set to OFF.")
                Next
                If W0(t, m + 1) = "VALUES" AndAlso W0(t, m + 2) = "(" Then
                    Dim vals = Tsql.SplitCommas(t, m + 3, Tsql.Match(t, m + 2))
                    For k = 0 To Math.Min(cols.Count, vals.Count) - 1
                        Dim cd = If(cols(k).Count = 1, d.Col(cols(k)(0).Name), Nothing)
                        If cd IsNot Nothing AndAlso cd.Computed Is Nothing AndAlso cd.Type <> "image" AndAlso vals(k).Count = 1 AndAlso vals(k)(0).Kind = "S" Then FixLiteral(vals(k)(0), Conv.FromDecl(cd.Decl()), d.Name & "', column '" & cd.Name)
                    Next
                End If
            End If
            If m + 1 < t.Count AndAlso t(m + 1).Text = "(" AndAlso m + 2 < t.Count AndAlso t(m + 2).Up() = "SELECT" AndAlso Tsql.Match(t, m + 1) = t.Count - 1 Then
                t.RemoveAt(t.Count - 1) : t.RemoveAt(m + 1)
            End If
        End If
        Dim cnt = Db.Exec(Tsql.Emit(Tsql.Translate(t, ScopeColumns(t))))
        If d IsNot Nothing AndAlso cnt > 0 AndAlso d.Cols.Any(Function(c) c.Inc <> 0) Then
            Dim v = Db.Scalar("SELECT cur FROM __ident WHERE tbl = @p0", d.Name)
            LastIdentity = If(v Is Nothing OrElse TypeOf v Is DBNull, Nothing, CObj(CDec(v)))
        End If
        Return cnt
    End Function

    ' SQL Server converts a string literal compared with or assigned to a typed column; a failure aborts the batch
    Private Sub CheckLiterals(st As List(Of Tok), scope As Dictionary(Of String, ColInfo))
        Dim ops = {"=", "<>", "!=", "<", ">", "<=", ">="}
        For k = 0 To st.Count - 1
            If st(k).Kind <> "S" Then Continue For
            Dim col As Tok = Nothing
            If k >= 2 AndAlso ops.Contains(st(k - 1).Text) AndAlso st(k - 2).IsIdent() Then
                col = st(k - 2)
            ElseIf k + 2 < st.Count AndAlso ops.Contains(st(k + 1).Text) AndAlso st(k + 2).IsIdent() AndAlso (k + 3 >= st.Count OrElse st(k + 3).Text <> ".") Then
                col = st(k + 2)
            ElseIf k >= 2 AndAlso st(k - 1).Up() = "BETWEEN" AndAlso st(k - 2).IsIdent() Then
                col = st(k - 2)
            ElseIf k >= 4 AndAlso st(k - 1).Up() = "AND" AndAlso st(k - 3).Up() = "BETWEEN" AndAlso st(k - 4).IsIdent() Then
                col = st(k - 4)
            End If
            Dim c As ColInfo = Nothing
            If col IsNot Nothing AndAlso scope.TryGetValue(col.Name, c) AndAlso c IsNot Nothing Then FixLiteral(st(k), c)
        Next
    End Sub

    Private Sub FixLiteral(t As Tok, c As ColInfo, Optional target As String = Nothing)
        Dim v = t.Name.Trim()
        Dim inv = CultureInfo.InvariantCulture
        If c Is Nothing Then Return
        Select Case c.Type
            Case "varbinary"
                If target IsNot Nothing Then Throw New SqlErr(257, 16, 3, "Implicit conversion from data type varchar to varbinary" & If(c.Len > 0, "(" & c.Len & ")", "(max)") & " is not allowed. Use the CONVERT function to run this query.")
            Case "nvarchar", "nchar"
                If target IsNot Nothing AndAlso c.Len > 0 AndAlso t.Name.Length > c.Len Then
                    Throw New SqlErr(2628, 16, 1, "String or binary data would be truncated in table '" & Db.Name & ".dbo." & target & "'. Truncated value: '" & t.Name.Substring(0, c.Len) & "'.")
                End If
            Case "int", "tinyint", "smallint", "bigint"
                Dim l As Long
                ' Every integer type is parsed as a Long, so only text that is not an integer
                ' fails here; '300' for a tinyint column passes. SQL Server also rejects a value
                ' outside the range of the column's own type.
                If Not Long.TryParse(v, NumberStyles.Integer, inv, l) Then Throw New SqlErr(245, 16, 1, "Conversion failed when converting the varchar value '" & t.Name & "' to data type " & c.Type & ".", True)
                t.Text = l.ToString(inv)
            Case "decimal", "float"
                Dim m As Double
                ' Decimal and float columns share this numeric message in this stub. SQL Server
                ' names float in the message when the target is float ("to float"), and for
                ' decimal it also enforces the column's precision.
                If Not Double.TryParse(v, NumberStyles.Float, inv, m) Then Throw New SqlErr(8114, 16, 5, "Error converting data type varchar to numeric.", True)
                t.Text = m.ToString("R", inv)
            Case "bit"
                Select Case v.ToLowerInvariant()
                    Case "true" : t.Text = "1"
                    Case "false" : t.Text = "0"
                    Case "1", "0"
                    Case Else : Throw New SqlErr(245, 16, 1, "Conversion failed when converting the varchar value '" & t.Name & "' to data type bit.", True)
                End Select
            Case "datetime"
                Dim d = Tsql.ParseDate(v)
                If d Is Nothing Then Throw New SqlErr(241, 16, 1, "Conversion failed when converting date and/or time from character string.", True)
                t.Text = Tsql.Lit(d.Value.ToString(If(d.Value.Millisecond = 0, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.fff"), inv))
            Case "uniqueidentifier"
                Dim g As Guid
                If Not Guid.TryParse(v, g) Then Throw New SqlErr(8169, 16, 2, "Conversion failed when converting from a character string to uniqueidentifier.", True)
                t.Text = Tsql.Lit(g.ToString().ToUpperInvariant())
        End Select
    End Sub

    ' --- queries ---
    Private Function Query(st As List(Of Tok)) As Long
        Dim hints = SelectHints(st)
        Dim scope = ScopeColumns(st)
        CheckLiterals(st, scope)
        Return SendQuery(Tsql.Emit(Tsql.Translate(st, scope)), hints, scope)
    End Function

    Private Function SendQuery(sql As String, hints As List(Of Hint), scope As Dictionary(Of String, ColInfo)) As Long
        Dim rows As New List(Of Object())
        Dim cols As New List(Of ColInfo)
        Using cmd = Db.Conn.CreateCommand()
            cmd.CommandText = sql
            Using rd = cmd.ExecuteReader()
                Dim n = rd.FieldCount
                Dim decl(n - 1) As String, names(n - 1) As String
                For i = 0 To n - 1
                    names(i) = rd.GetName(i)
                    Try
                        decl(i) = rd.GetDataTypeName(i)
                    Catch
                    End Try
                Next
                While rd.Read()
                    Dim v(n - 1) As Object
                    rd.GetValues(v)
                    rows.Add(v)
                End While
                Dim useHints = hints IsNot Nothing AndAlso hints.Count = n
                For i = 0 To n - 1
                    Dim c = Conv.FromDecl(decl(i))
                    If c Is Nothing AndAlso useHints Then c = hints(i).Col
                    If c Is Nothing AndAlso Not useHints AndAlso scope.ContainsKey(names(i)) Then c = scope(names(i))
                    If c Is Nothing Then c = Conv.FromValues(rows, i)
                    c = New ColInfo With {.Type = c.Type, .Len = c.Len, .Prec = c.Prec, .Scale = c.Scale, .Name = If(useHints AndAlso Not hints(i).Named, "", names(i))}
                    cols.Add(c)
                Next
            End Using
        End Using
        SendRows(cols, rows)
        Return rows.Count
    End Function

    Private Sub SendRows(cols As List(Of ColInfo), rows As List(Of Object()))
        SendColumns(cols)
        For Each r In rows : SendRow(cols, r) : Next
    End Sub

    ' SQL Server types of the top-level select items, where the item is an expression SQLite gives no declared type for
    Private Function SelectHints(t As List(Of Tok), Optional allowStar As Boolean = False) As List(Of Hint)
        Try
            Dim items = SelectItems(t, allowStar)
            If items Is Nothing Then Return Nothing
            Dim scope = ScopeColumns(t)
            Return items.Select(Function(it) ItemHint(it, scope)).ToList()
        Catch
            Return Nothing
        End Try
    End Function

    Friend Shared Function SelectItems(t As List(Of Tok), Optional allowStar As Boolean = False) As List(Of List(Of Tok))
        Dim s = t.FindIndex(Function(x) x.Up() = "SELECT")
        If s < 0 Then Return Nothing
        Dim k = s + 1
        If k < t.Count AndAlso (t(k).Up() = "DISTINCT" OrElse t(k).Up() = "ALL") Then k += 1
        If k < t.Count AndAlso t(k).Up() = "TOP" Then
            k = If(t(k + 1).Text = "(", Tsql.Match(t, k + 1) + 1, k + 2)
        End If
        Dim e = k
        While e < t.Count
            If t(e).Text = "(" Then e = Tsql.Match(t, e) + 1 : Continue While
            If {"FROM", "INTO", "WHERE", "GROUP", "ORDER", "UNION", "HAVING"}.Contains(t(e).Up()) Then Exit While
            e += 1
        End While
        Dim items = Tsql.SplitCommas(t, k, e)
        If allowStar Then items.RemoveAll(Function(it) it.Count = 0 OrElse it.Last().Text = "*")
        If items.Any(Function(it) it.Count = 0 OrElse it.Last().Text = "*") Then Return Nothing
        Return items
    End Function

    Friend Function ScopeColumns(t As List(Of Tok)) As Dictionary(Of String, ColInfo)
        Dim r As New Dictionary(Of String, ColInfo)(StringComparer.OrdinalIgnoreCase)
        Dim subq As New Stack(Of Boolean)
        subq.Push(False)
        For k = 0 To t.Count - 2
            If t(k).Text = "(" Then subq.Push(subq.Peek() OrElse (t(k + 1).Up() = "SELECT" AndAlso Not (k > 0 AndAlso {"FROM", "JOIN"}.Contains(t(k - 1).Up()))))
            If t(k).Text = ")" AndAlso subq.Count > 1 Then subq.Pop()
            If Not subq.Peek() AndAlso {"FROM", "JOIN", "UPDATE", "INTO"}.Contains(t(k).Up()) Then
                Dim j = k + 1
                If Not t(j).IsIdent() Then Continue For
                Dim n = Db.ObjectName(ObjName(t, j))
                If n Is Nothing Then Continue For
                Dim vt = Db.Scalar("SELECT types FROM __views WHERE name = @p0", n)
                Dim stored = If(vt Is Nothing OrElse TypeOf vt Is DBNull, New Dictionary(Of String, ColInfo), Text.Json.JsonSerializer.Deserialize(Of Dictionary(Of String, ColInfo))(CStr(vt), New Text.Json.JsonSerializerOptions With {.IncludeFields = True}))
                For Each row In Db.Query("SELECT name, type FROM pragma_table_info(@p0)", n)
                    Dim c = Conv.FromDecl(CStr(row(1)))
                    If c Is Nothing AndAlso stored.ContainsKey(CStr(row(0))) Then c = stored(CStr(row(0)))
                    Dim o As ColInfo = Nothing
                    If Not r.TryGetValue(CStr(row(0)), o) Then
                        r(CStr(row(0))) = c
                    ElseIf o IsNot Nothing AndAlso (c Is Nothing OrElse c.Type <> o.Type) Then
                        r(CStr(row(0))) = Nothing
                    End If
                Next
            End If
        Next
        For k = 0 To t.Count - 3
            If t(k).IsIdent() AndAlso t(k + 1).Up() = "AS" AndAlso t(k + 2).IsIdent() AndAlso r.ContainsKey(t(k).Name) AndAlso Not r.ContainsKey(t(k + 2).Name) AndAlso (k = 0 OrElse t(k - 1).Text <> "]") Then r(t(k + 2).Name) = r(t(k).Name)
        Next
        Return r
    End Function

    Private Function ItemHint(item As List(Of Tok), scope As Dictionary(Of String, ColInfo)) As Hint
        Dim it = item
        Dim named = False
        If it.Count >= 3 AndAlso it(it.Count - 2).Up() = "AS" Then
            it = it.Take(it.Count - 2).ToList() : named = True
        ElseIf it.Count >= 2 AndAlso it.Last().IsIdent() AndAlso it(it.Count - 2).Text <> "." Then
            it = it.Take(it.Count - 1).ToList() : named = True
        End If
        If it.All(Function(x) x.IsIdent() OrElse x.Text = ".") Then named = True
        Return New Hint With {.Col = TypeOf_(it, scope), .Named = named, .AliasName = If(named, item.Last().Name, Nothing)}
    End Function

    Private Function TypeOf_(it As List(Of Tok), scope As Dictionary(Of String, ColInfo)) As ColInfo
        If it.Count = 0 Then Return Nothing
        Dim f = it(0)
        If f.Kind = "W" AndAlso it.Count > 1 AndAlso it(1).Text = "(" Then
            Dim m = Tsql.Match(it, 1)
            If m <> it.Count - 1 Then Return Nothing
            Dim args = Tsql.SplitCommas(it, 2, m)
            Select Case f.Up()
                Case "CAST"
                    Dim a = it.FindLastIndex(m, Function(x) x.Up() = "AS")
                    Return TypeName(it, a + 1)
                Case "CONVERT" : Return TypeName(args(0), 0)
                Case "COUNT", "LEN", "DATALENGTH", "IS_SRVROLEMEMBER" : Return New ColInfo With {.Type = "int"}
                ' The type of the first argument is used for COALESCE here as well. SQL Server
                ' gives COALESCE the type of highest precedence among all its arguments; only
                ' ISNULL takes its first argument's type.
                Case "ISNULL", "IFNULL", "COALESCE", "MAX", "MIN" : Return TypeOf_(args(0), scope)
                Case "SUM", "AVG"
                    Dim h = TypeOf_(args(0), scope)
                    If h Is Nothing Then Return Nothing
                    If h.Type = "decimal" Then Return New ColInfo With {.Type = "decimal", .Prec = 38, .Scale = If(f.Up() = "AVG", Math.Max(h.Scale, 6), h.Scale)}
                    ' SUM and AVG over a bit column are typed int here. SQL Server rejects bit as
                    ' an operand of SUM and AVG.
                    If h.Type = "tinyint" OrElse h.Type = "smallint" OrElse h.Type = "bit" Then Return New ColInfo With {.Type = "int"}
                    Return h
                Case "SCOPE_IDENTITY" : Return New ColInfo With {.Type = "decimal", .Prec = 38}
                ' These functions are always typed nvarchar(max) here. SQL Server returns a
                ' character type that follows the input, so UPPER over a varchar(10) column gives
                ' varchar(10).
                Case "UPPER", "LOWER", "LTRIM", "RTRIM", "SUBSTRING", "REPLACE", "USER_NAME" : Return New ColInfo With {.Type = "nvarchar", .Len = -1}
            End Select
            Return Nothing
        End If
        If f.Text = "(" AndAlso Tsql.Match(it, 0) = it.Count - 1 Then
            Dim inner = it.GetRange(1, it.Count - 2)
            If inner.Count > 0 AndAlso inner(0).Up() = "SELECT" Then
                Dim items = SelectItems(inner)
                If items Is Nothing OrElse items.Count = 0 Then Return Nothing
                Dim h = ItemHint(items(0), ScopeColumns(inner))
                Return h.Col
            End If
            Return TypeOf_(inner, scope)
        End If
        ' Every string literal is typed nvarchar here. SQL Server types 'abc' as varchar(3) and
        ' only N'abc' as nvarchar(3).
        If it.Count = 1 AndAlso f.Kind = "S" Then Return New ColInfo With {.Type = "nvarchar", .Len = Math.Max(1, f.Name.Length)}
        If it.Count = 1 AndAlso f.Kind = "N" Then
            If Not f.Text.Contains("."c) Then Return New ColInfo With {.Type = "int"}
            ' SQL Server sizes a literal's precision to its digits, so 1.50 is numeric(3,2) there,
            ' while it becomes decimal(38,2) here. Likewise, a literal without a point that is too
            ' large for int is numeric in SQL Server, but int here.
            Return New ColInfo With {.Type = "decimal", .Prec = 38, .Scale = f.Text.Length - f.Text.IndexOf("."c) - 1}
        End If
        If it.All(Function(x) x.IsIdent() OrElse x.Text = ".") Then
            Dim c As ColInfo = Nothing
            If scope.TryGetValue(it.Last().Name, c) Then Return c
        End If
        Return Nothing
    End Function

    Private Shared Function TypeName(t As List(Of Tok), i As Integer) As ColInfo
        If i >= t.Count Then Return Nothing
        Dim a1 As String = Nothing, a2 As String = Nothing
        If i + 2 < t.Count AndAlso t(i + 1).Text = "(" Then
            a1 = t(i + 2).Text
            If i + 4 < t.Count AndAlso t(i + 3).Text = "," Then a2 = t(i + 4).Text
        End If
        Return Conv.FromTypeName(t(i).Name, a1, a2)
    End Function
End Class
