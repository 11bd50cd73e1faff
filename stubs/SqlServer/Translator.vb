' Stand-in (see Program.vb): T-SQL tokens and the few rewrites SQLite needs (TOP/OFFSET to LIMIT, hints dropped,
' ISNULL, CAST, CONVERT styles 10/102/108, + on strings, dbo. prefixes). No general T-SQL parser; no PIVOT beyond one shape.
Imports System.Globalization

Public Class Tok
    Public Kind As String ' W word, I quoted identifier, S string, N number, B blob, P punctuation, V variable
    Public Text, Name As String
    Public Pos, EndPos As Integer
    Public IsText As Boolean
    Function Up() As String
        Return If(Kind = "W", Text.ToUpperInvariant(), Text)
    End Function
    Function IsIdent() As Boolean
        Return Kind = "W" OrElse Kind = "I"
    End Function
    Shared Function Make(kind As String, text As String, Optional isText As Boolean = False) As Tok
        Return New Tok With {.Kind = kind, .Text = text, .Name = text, .IsText = isText}
    End Function
End Class

Public Module Tsql
    Function Tokenize(s As String) As List(Of Tok)
        Dim r As New List(Of Tok)
        Dim i = 0
        While i < s.Length
            Dim c = s(i)
            If Char.IsWhiteSpace(c) Then i += 1 : Continue While
            If c = "-"c AndAlso i + 1 < s.Length AndAlso s(i + 1) = "-"c Then
                While i < s.Length AndAlso s(i) <> vbLf : i += 1 : End While
                Continue While
            End If
            If c = "/"c AndAlso i + 1 < s.Length AndAlso s(i + 1) = "*"c Then
                Dim e = s.IndexOf("*/", i + 2)
                i = If(e < 0, s.Length, e + 2)
                Continue While
            End If
            Dim t As New Tok With {.Pos = i}
            ' Text in double quotes is always an identifier in this stub, as it is in SQL Server
            ' only while QUOTED_IDENTIFIER is ON.
            If c = "["c OrElse c = """"c Then
                Dim close = If(c = "["c, "]"c, """"c)
                Dim sb As New StringBuilder
                i += 1
                While i < s.Length
                    If s(i) = close Then
                        If i + 1 < s.Length AndAlso s(i + 1) = close Then sb.Append(close) : i += 2 : Continue While
                        i += 1 : Exit While
                    End If
                    sb.Append(s(i)) : i += 1
                End While
                t.Kind = "I" : t.Name = sb.ToString()
                t.Text = If(t.Name.Contains("]"), Database.Q(t.Name), "[" & t.Name & "]")
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso i + 1 < s.Length AndAlso s(i + 1) = "'"c) Then
                If c <> "'"c Then i += 1
                Dim sb As New StringBuilder
                i += 1
                While i < s.Length
                    If s(i) = "'"c Then
                        If i + 1 < s.Length AndAlso s(i + 1) = "'"c Then sb.Append("'"c) : i += 2 : Continue While
                        i += 1 : Exit While
                    End If
                    sb.Append(s(i)) : i += 1
                End While
                t.Kind = "S" : t.Name = sb.ToString() : t.Text = Lit(t.Name) : t.IsText = True
            ElseIf c = "0"c AndAlso i + 1 < s.Length AndAlso (s(i + 1) = "x"c OrElse s(i + 1) = "X"c) Then
                Dim j = i + 2
                While j < s.Length AndAlso Uri.IsHexDigit(s(j)) : j += 1 : End While
                t.Kind = "B" : t.Text = "X'" & s.Substring(i + 2, j - i - 2) & "'" : i = j
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < s.Length AndAlso Char.IsDigit(s(i + 1))) Then
                Dim j = i
                While j < s.Length AndAlso (Char.IsDigit(s(j)) OrElse s(j) = "."c) : j += 1 : End While
                If j < s.Length AndAlso (s(j) = "e"c OrElse s(j) = "E"c) Then
                    j += 1
                    If j < s.Length AndAlso (s(j) = "+"c OrElse s(j) = "-"c) Then j += 1
                    While j < s.Length AndAlso Char.IsDigit(s(j)) : j += 1 : End While
                End If
                t.Kind = "N" : t.Text = s.Substring(i, j - i) : i = j
            ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "@"c OrElse c = "#"c Then
                Dim j = i + 1
                While j < s.Length AndAlso (Char.IsLetterOrDigit(s(j)) OrElse "_$#@".Contains(s(j))) : j += 1 : End While
                t.Text = s.Substring(i, j - i) : t.Kind = If(c = "@"c, "V", "W") : t.Name = t.Text : i = j
            Else
                Dim two = If(i + 1 < s.Length, s.Substring(i, 2), "")
                If {"<=", ">=", "<>", "!=", "||", "!<", "!>"}.Contains(two) Then
                    t.Text = two : i += 2
                Else
                    t.Text = c : i += 1
                End If
                t.Kind = "P"
            End If
            If t.Name Is Nothing Then t.Name = t.Text
            t.EndPos = i
            r.Add(t)
        End While
        Return r
    End Function

    Function Lit(s As String) As String
        Return "'" & s.Replace("'", "''") & "'"
    End Function

    Function Emit(t As IEnumerable(Of Tok)) As String
        Dim sb As New StringBuilder
        Dim prevDot = True
        For Each x In t
            If Not prevDot AndAlso x.Text <> "." Then sb.Append(" "c)
            sb.Append(x.Text)
            prevDot = x.Text = "."
        Next
        Return sb.ToString()
    End Function

    ' index of the ")" matching the "(" at i
    Function Match(t As List(Of Tok), i As Integer) As Integer
        Dim d = 0
        For k = i To t.Count - 1
            If t(k).Text = "(" AndAlso t(k).Kind = "P" Then d += 1
            If t(k).Text = ")" AndAlso t(k).Kind = "P" Then d -= 1 : If d = 0 Then Return k
        Next
        Throw New SqlErr(102, 15, 1, "Incorrect syntax near '" & t(i).Text & "'.")
    End Function

    ' splits at depth-0 commas
    Function SplitCommas(t As List(Of Tok), a As Integer, b As Integer) As List(Of List(Of Tok))
        Dim r As New List(Of List(Of Tok)), cur As New List(Of Tok)
        Dim k = a
        While k < b
            If t(k).Text = "(" AndAlso t(k).Kind = "P" Then
                Dim m = Match(t, k)
                cur.AddRange(t.GetRange(k, m - k + 1)) : k = m + 1 : Continue While
            End If
            If t(k).Text = "," AndAlso t(k).Kind = "P" Then r.Add(cur) : cur = New List(Of Tok) Else cur.Add(t(k))
            k += 1
        End While
        If cur.Count > 0 OrElse r.Count > 0 Then r.Add(cur)
        Return r
    End Function

    Function Expr(s As String, Optional scope As Dictionary(Of String, ColInfo) = Nothing) As String
        Return Emit(Translate(Tokenize(s), scope))
    End Function

    ' textCols: columns in scope declared as character types, so that + between them concatenates
    Function Translate(t As List(Of Tok), Optional textCols As Dictionary(Of String, ColInfo) = Nothing) As List(Of Tok)
        Dim pt = Pivot(t)
        Dim r = Xl(pt, 0, pt.Count)
        Dim isText = Function(k As Integer) As Boolean
                         If r(k).IsText Then Return True
                         If k + 2 < r.Count AndAlso r(k + 1).Text = "." Then k += 2
                         Dim c As ColInfo = Nothing
                         Return textCols IsNot Nothing AndAlso r(k).IsIdent() AndAlso textCols.TryGetValue(r(k).Name, c) AndAlso c IsNot Nothing AndAlso (c.Type = "nvarchar" OrElse c.Type = "nchar")
                     End Function
        For k = 0 To r.Count - 1
            ' A + becomes || only when a neighbouring token is a string literal, a text CAST or
            ' CONVERT result, or a name in textCols; SQL Server decides from the operand types, so
            ' other text expressions keep + here.
            If r(k).Text = "+" AndAlso r(k).Kind = "P" AndAlso k > 0 AndAlso k + 1 < r.Count AndAlso (isText(k - 1) OrElse isText(k + 1)) Then
                r(k) = Tok.Make("P", "||")
                Dim e = k + 1
                If r(e).Text = "(" Then
                    e = Match(r, e)
                ElseIf e + 1 < r.Count AndAlso r(e + 1).Text = "(" Then
                    e = Match(r, e + 1)
                End If
                r(e).IsText = True
            End If
        Next
        Return r
    End Function

    ' (src) AS s PIVOT(agg(v) FOR c IN ([a],..)) AS p  ->  (SELECT others, agg(CASE WHEN c = 'a' THEN v END) AS [a], .. FROM (src) AS s GROUP BY others) AS p
    Private Function Pivot(t As List(Of Tok)) As List(Of Tok)
        Dim p = t.FindIndex(Function(x) x.Up() = "PIVOT")
        If p < 2 Then Return t
        Dim close = If(t(p - 2).Up() = "AS", p - 3, p - 2)
        Dim open = close, d = 0
        For j = close To 0 Step -1
            If t(j).Text = ")" Then d += 1
            If t(j).Text = "(" Then d -= 1
            If d = 0 Then open = j : Exit For
        Next
        Dim src = t.GetRange(open + 1, close - open - 1)
        Dim pe = Match(t, p + 1)
        Dim vm = Match(t, p + 3)
        Dim v = t.GetRange(p + 4, vm - p - 4)
        Dim c = t(vm + 2)
        Dim lst = SplitCommas(t, vm + 5, Match(t, vm + 4))
        Dim after = pe + 1
        If after < t.Count AndAlso t(after).Up() = "AS" Then after += 1
        Dim others = Session.SelectItems(src).Select(Function(it) it.Last()).Where(Function(x) Not x.Name.Equals(v.Last().Name, StringComparison.OrdinalIgnoreCase) AndAlso Not x.Name.Equals(c.Name, StringComparison.OrdinalIgnoreCase)).Select(Function(x) x.Text).ToList()
        Dim sb As New StringBuilder("(SELECT " & String.Join(", ", others))
        For Each it In lst
            sb.Append(", " & t(p + 2).Text & "(CASE WHEN " & c.Text & " = " & Lit(it(0).Name) & " THEN " & Emit(v) & " END) AS " & it(0).Text)
        Next
        sb.Append(" FROM (")
        If after >= t.Count Then Return t
        ' aggregates of the outer query inside its subqueries: SQLite rejects them, so they become window columns of the filtered rows
        Dim r As New List(Of Tok), aggs As New List(Of String)
        Dim inSub As New Stack(Of Boolean)
        inSub.Push(False)
        Dim k = 0
        While k < open
            Dim x = t(k)
            If x.Text = "(" Then inSub.Push(inSub.Peek() OrElse t(k + 1).Up() = "SELECT")
            If x.Text = ")" Then inSub.Pop()
            If inSub.Peek() AndAlso {"MAX", "MIN", "SUM", "AVG", "COUNT"}.Contains(x.Up()) AndAlso t(k + 1).Text = "(" AndAlso t(k + 2).IsIdent() AndAlso t(k + 3).Text = ")" Then
                aggs.Add(x.Text & "(" & t(k + 2).Text & ")")
                r.Add(t(after)) : r.Add(Tok.Make("P", ".")) : r.Add(Tok.Make("W", "__a" & aggs.Count))
                k += 4 : Continue While
            End If
            r.Add(x) : k += 1
        End While
        Dim rest = t.Skip(after + 1).ToList()
        Dim g = rest.FindIndex(Function(x) x.Up() = "GROUP")
        Dim inner = sb.ToString()
        If aggs.Count > 0 AndAlso g >= 0 Then
            Dim ge = rest.FindIndex(g, Function(x) x.Up() = "ORDER" OrElse x.Up() = "HAVING")
            If ge < 0 Then ge = rest.Count
            Dim part = Emit(rest.GetRange(g + 2, ge - g - 2))
            r.AddRange(Tokenize("(SELECT *" & String.Concat(aggs.Select(Function(x, n) ", " & x & " OVER (PARTITION BY " & part & ") AS __a" & (n + 1))) & " FROM " & inner))
            r.AddRange(src)
            r.AddRange(Tokenize(") AS " & t(p - 1).Text & " GROUP BY " & String.Join(", ", others) & ") AS " & t(after).Text))
            r.AddRange(rest.Take(g))
            r.AddRange(Tokenize(") AS " & t(after).Text))
            r.AddRange(rest.Skip(g))
            Return r
        End If
        r.AddRange(Tokenize(inner))
        r.AddRange(src)
        r.AddRange(Tokenize(") AS " & t(p - 1).Text & " GROUP BY " & String.Join(", ", others) & ") AS"))
        r.AddRange(t.Skip(after))
        Return r
    End Function

    Private ReadOnly Hints As String() = {"NOLOCK", "ROWLOCK", "XLOCK", "UPDLOCK", "HOLDLOCK", "READUNCOMMITTED", "NOWAIT", "TABLOCK", "TABLOCKX", "PAGLOCK", "READPAST", "READCOMMITTED", "SERIALIZABLE"}

    Private Function Xl(t As List(Of Tok), a As Integer, b As Integer, Optional scalar As Boolean = False) As List(Of Tok)
        Dim o As New List(Of Tok)
        Dim limit As List(Of Tok) = Nothing, offset As List(Of Tok) = Nothing
        Dim ordered = False
        Dim i = a
        While i < b
            Dim x = t(i)
            Dim nx = If(i + 1 < b, t(i + 1), Nothing)
            Dim callP = nx IsNot Nothing AndAlso nx.Text = "(" AndAlso x.Kind = "W"
            If x.IsIdent() AndAlso x.Name.Equals("dbo", StringComparison.OrdinalIgnoreCase) AndAlso nx IsNot Nothing AndAlso nx.Text = "." Then
                i += 2 : Continue While
            End If
            If x.IsIdent() AndAlso x.Name.Equals("sys", StringComparison.OrdinalIgnoreCase) AndAlso nx IsNot Nothing AndAlso nx.Text = "." AndAlso i + 2 < b Then
                ' These catalog views expose only name, object_id, type, type_desc and schema_id
                ' here, with object_id taken from the SQLite rowid, schema_id fixed at 1 and names
                ' beginning with two underscores left out, unlike SQL Server's sys views.
                Dim kinds = Array.IndexOf({"TABLES", "VIEWS", "OBJECTS"}, t(i + 2).Name.ToUpperInvariant())
                If kinds >= 0 Then
                    o.AddRange(Tokenize("(SELECT name, rowid AS object_id, CASE type WHEN 'view' THEN 'V' ELSE 'U' END AS type, CASE type WHEN 'view' THEN 'VIEW' ELSE 'USER_TABLE' END AS type_desc, 1 AS schema_id FROM sqlite_master WHERE " &
                                        {"type = 'table'", "type = 'view'", "type IN ('table', 'view')"}(kinds) & " AND name NOT LIKE '\_\_%' ESCAPE '\')"))
                    i += 3 : Continue While
                End If
            End If
            If x.Kind = "W" Then
                Select Case x.Up()
                    Case "WITH"
                        If nx IsNot Nothing AndAlso nx.Text = "(" AndAlso i + 2 < b AndAlso Hints.Contains(t(i + 2).Up()) Then i = Match(t, i + 1) + 1 : Continue While
                    Case "TOP"
                        If nx.Text = "(" Then
                            Dim m = Match(t, i + 1)
                            limit = Xl(t, i + 2, m) : i = m + 1
                        Else
                            limit = New List(Of Tok) From {nx} : i += 2
                        End If
                        ' With PERCENT the number is used as a plain row count in this stub,
                        ' whereas SQL Server returns that percentage of the rows.
                        If i < b AndAlso t(i).Up() = "PERCENT" Then i += 1
                        Continue While
                    Case "ORDER"
                        ordered = True
                    Case "OFFSET"
                        If Not ordered Then Throw New SqlErr(102, 15, 1, "Incorrect syntax near '" & nx.Text & "'.")
                        Dim k = i + 1
                        While k < b AndAlso t(k).Up() <> "ROWS" AndAlso t(k).Up() <> "ROW" : k += 1 : End While
                        offset = Xl(t, i + 1, k) : i = k + 1
                        If i < b AndAlso t(i).Up() = "FETCH" Then
                            k = i + 2
                            Dim e = k
                            While e < b AndAlso t(e).Up() <> "ROWS" AndAlso t(e).Up() <> "ROW" : e += 1 : End While
                            limit = Xl(t, k, e) : i = e + 2
                        End If
                        Continue While
                    Case "FETCH"
                        ' A FETCH not consumed by OFFSET, including a cursor FETCH statement,
                        ' raises this error here, while SQL Server supports cursor FETCH.
                        Throw New SqlErr(153, 15, 2, "Invalid usage of the option NEXT in the FETCH statement.")
                    Case "ISNULL"
                        If callP Then o.Add(Tok.Make("W", "IFNULL")) : i += 1 : Continue While
                    Case "CAST"
                        If callP Then
                            Dim m = Match(t, i + 1)
                            o.AddRange(Cast(t, i, m)) : i = m + 1
                            If i < b AndAlso t(i).Text = "." AndAlso i + 1 < b AndAlso t(i + 1).Up() = "VALUE" Then i = Match(t, i + 2) + 1
                            Continue While
                        End If
                    Case "CONVERT"
                        If callP Then
                            Dim m = Match(t, i + 1)
                            o.AddRange(Convert(t, i + 2, m)) : i = m + 1
                            Continue While
                        End If
                    Case "GETDATE"
                        If callP Then o.AddRange(Tokenize("strftime('%Y-%m-%d %H:%M:%f','now','localtime')")) : i = Match(t, i + 1) + 1 : Continue While
                    ' LEN maps to SQLite length, which counts the trailing spaces that SQL
                    ' Server's LEN leaves out.
                    Case "LEN"
                        If callP Then o.Add(Tok.Make("W", "length")) : i += 1 : Continue While
                End Select
            End If
            If x.Kind = "P" AndAlso x.Text = "(" Then
                Dim m = Match(t, i)
                Dim sc = i + 1 < b AndAlso t(i + 1).Up() = "SELECT" AndAlso Not (i > 0 AndAlso {"FROM", "JOIN", "IN", "EXISTS", "AS"}.Contains(t(i - 1).Up()))
                o.Add(x) : o.AddRange(Xl(t, i + 1, m, sc)) : o.Add(t(m))
                i = m + 1 : Continue While
            End If
            o.Add(x) : i += 1
        End While
        ' a scalar subquery gives its first row anyway; SQLite rejects outer aggregates in one with LIMIT
        If scalar AndAlso offset Is Nothing AndAlso limit IsNot Nothing AndAlso limit.Count = 1 AndAlso limit(0).Text = "1" Then limit = Nothing
        If limit IsNot Nothing OrElse offset IsNot Nothing Then
            o.Add(Tok.Make("W", "LIMIT"))
            If limit IsNot Nothing Then o.AddRange(limit) Else o.Add(Tok.Make("N", "-1"))
            If offset IsNot Nothing Then o.Add(Tok.Make("W", "OFFSET")) : o.AddRange(offset)
        End If
        Return o
    End Function

    Private Function Wrap(parts As IEnumerable(Of Object)) As List(Of Tok)
        Dim o As New List(Of Tok)
        For Each p In parts
            If TypeOf p Is String Then o.AddRange(Tokenize(CStr(p))) Else o.AddRange(CType(p, List(Of Tok)))
        Next
        Return o
    End Function

    Function BaseType(t As Tok) As String
        Dim n = t.Name.ToLowerInvariant()
        Select Case n
            Case "bit", "int", "tinyint", "smallint", "bigint" : Return "INTEGER"
            ' decimal, numeric and money map to SQLite REAL, a binary floating type, so values
            ' lose the exact decimal arithmetic SQL Server gives them.
            Case "decimal", "numeric", "float", "real", "money", "smallmoney" : Return "REAL"
            Case "nvarchar", "varchar", "char", "nchar", "ntext", "text", "sysname", "uniqueidentifier" : Return "TEXT"
            Case "varbinary", "binary", "image" : Return "BLOB"
        End Select
        Return n
    End Function

    Private Function Cast(t As List(Of Tok), i As Integer, m As Integer) As List(Of Tok)
        ' CAST(N'' AS XML).value('xs:base64Binary("...")','VARBINARY(MAX)')
        If m + 4 < t.Count AndAlso t(m - 1).Up() = "XML" AndAlso t(m + 1).Text = "." AndAlso t(m + 2).Up() = "VALUE" Then
            Dim arg = t(m + 4).Name
            Dim p1 = arg.IndexOf(""""), p2 = arg.LastIndexOf("""")
            Dim bytes = System.Convert.FromBase64String(arg.Substring(p1 + 1, p2 - p1 - 1))
            Return New List(Of Tok) From {Tok.Make("B", "X'" & System.Convert.ToHexString(bytes) & "'")}
        End If
        Dim asAt = -1, k = i + 2
        While k < m
            If t(k).Text = "(" Then k = Match(t, k)
            If t(k).Up() = "AS" Then asAt = k
            k += 1
        End While
        If asAt < 0 Then Throw New SqlErr(102, 15, 1, "Incorrect syntax near ')'.")
        Dim e = Xl(t, i + 2, asAt)
        Dim bt = BaseType(t(asAt + 1))
        Select Case bt
            ' CAST to date gives text ending in 00:00:00 and CAST to datetime passes the
            ' expression through unchanged here, while SQL Server returns typed values and rejects
            ' strings it cannot convert.
            Case "date" : Return Wrap({"(date(", e, ") || ' 00:00:00')"})
            Case "datetime", "smalldatetime" : Return Wrap({"(", e, ")"})
            Case "xml" : Return e
        End Select
        Dim r = Wrap({"CAST(", e, " AS " & bt & ")"})
        If bt = "TEXT" Then r(0).IsText = True : r(r.Count - 1).IsText = True
        Return r
    End Function

    Function ParseDate(s As String) As Date?
        Dim x = s.Trim().Replace("/"c, "-"c).Replace("."c, "-"c)
        Dim d As Date
        If Text.RegularExpressions.Regex.IsMatch(x, "^\d{1,2}:\d{2}(:\d{2})?") Then x = "1900-01-01 " & x
        Dim fm = {"yyyy-M-d H:m:s", "yyyy-M-d H:m:s-fff", "yyyy-M-d H:m:s-ff", "yyyy-M-d H:m:s-f", "yyyy-M-d", "yyyy-M-d H:m", "yyyyMMdd", "yyyy-M-dTH:m:s", "yyyy-M-dTH:m:s-fff", "yyyy-M-d H:m:s-fffffff"}
        If Date.TryParseExact(x, fm, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
        If Date.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
        Return Nothing
    End Function

    Private Function Convert(t As List(Of Tok), a As Integer, b As Integer) As List(Of Tok)
        Dim parts = SplitCommas(t, a, b)
        Dim ty = parts(0)(0)
        Dim bt = BaseType(ty)
        Dim e = Xl(parts(1), 0, parts(1).Count)
        Dim style = If(parts.Count > 2, CInt(parts(2)(0).Text), 0)
        Select Case bt
            Case "datetime", "smalldatetime", "date"
                If e.Count = 1 AndAlso e(0).Kind = "S" Then
                    Dim d = ParseDate(e(0).Name)
                    If d Is Nothing Then Throw New SqlErr(241, 16, 1, "Conversion failed when converting date and/or time from character string.", True)
                    Return New List(Of Tok) From {Tok.Make("S", Lit(d.Value.ToString(If(bt = "date", "yyyy-MM-dd 00:00:00", "yyyy-MM-dd HH:mm:ss"), CultureInfo.InvariantCulture)), True)}
                End If
                Return If(bt = "date", Wrap({"(date(", e, ") || ' 00:00:00')"}), e)
            Case "TEXT"
                Dim f As List(Of Tok)
                Select Case style
                    Case 10 : f = Wrap({"(strftime('%m-%d-', ", e, ") || substr(strftime('%Y', ", e, "), 3, 2))"})
                    Case 108 : f = Wrap({"strftime('%H:%M:%S', ", e, ")"})
                    Case 102 : f = Wrap({"strftime('%Y.%m.%d', ", e, ")"})
                    Case 103 : f = Wrap({"strftime('%d/%m/%Y', ", e, ")"})
                    Case 112 : f = Wrap({"strftime('%Y%m%d', ", e, ")"})
                    ' Styles other than the five above, such as 120 or 121, fall back to a plain
                    ' text cast here, where SQL Server formats each documented style its own way.
                    Case Else : f = Wrap({"CAST(", e, " AS TEXT)"})
                End Select
                Dim tl = parts(0)
                If tl.Count >= 4 AndAlso tl(2).Kind = "N" Then f = Wrap({"substr(", f, ", 1, " & tl(2).Text & ")"})
                f(0).IsText = True : f(f.Count - 1).IsText = True
                Return f
        End Select
        Return Wrap({"CAST(", e, " AS " & bt & ")"})
    End Function
End Module
