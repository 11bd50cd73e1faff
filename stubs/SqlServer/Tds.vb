' Stand-in (see Program.vb): the TDS 7.4 side of one client connection. No TLS, no MARS; RPC only for sp_executesql.
Imports System.IO
Imports System.Numerics

Public Class SqlErr
    Inherits Exception
    Public Number, Cls, State As Integer
    Public AbortBatch As Boolean
    Sub New(number As Integer, cls As Integer, state As Integer, msg As String, Optional abortBatch As Boolean = False)
        MyBase.New(msg)
        Me.Number = number : Me.Cls = cls : Me.State = state : Me.AbortBatch = abortBatch
    End Sub
End Class

Public Class ColInfo
    Public Name, Type As String
    Public Len, Prec, Scale As Integer
End Class

Partial Public Class Session
    Shared NextSpid As Integer = 50
    Shared NextDesc As Long = 0
    Private ReadOnly Client As TcpClient
    Private ReadOnly Ns As NetworkStream
    Private PacketSize As Integer = 4096
    Public Spid As Integer
    Public Db As Database
    Public LoginName As String
    Private Out As New MemoryStream
    Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Sub New(c As TcpClient)
        Client = c : Ns = c.GetStream()
        Spid = Threading.Interlocked.Increment(NextSpid)
    End Sub

    Sub Run()
        Try
            Do
                Dim typ As Integer
                Dim msg = ReadMessage(typ)
                If msg Is Nothing Then Exit Do
                Select Case typ
                    Case 18 : Prelogin()
                    Case 16 : If Not Login7(msg) Then Exit Do
                    Case 1 : Batch(msg)
                    Case 14 : TransMgr(msg)
                    Case 3 : Rpc(msg)
                    Case 6 : Done(&H20, 0, 0) : Flush()
                    Case Else
                        SendError(New SqlErr(102, 15, 1, "Unsupported request type " & typ & "."))
                        Done(2, 0, 0) : Flush()
                End Select
            Loop
        Catch ex As IOException
        Catch ex As ObjectDisposedException
        Catch ex As Exception
            Console.Error.WriteLine("session " & Spid & ": " & ex.ToString())
        End Try
        Try
            If Db IsNot Nothing Then SyncLock Db.Lock : EndTran(False) : End SyncLock
        Catch ex As Exception
            Console.Error.WriteLine("session " & Spid & " close: " & ex.Message)
        End Try
        Client.Close()
    End Sub

    Private Function ReadMessage(ByRef typ As Integer) As Byte()
        Dim ms As New MemoryStream
        Dim hdr(7) As Byte
        Do
            If Not ReadFull(hdr, 8) Then Return Nothing
            typ = hdr(0)
            Dim len = (CInt(hdr(2)) << 8) Or hdr(3)
            Dim body(len - 9) As Byte
            If len > 8 AndAlso Not ReadFull(body, len - 8) Then Return Nothing
            ms.Write(body, 0, len - 8)
            If (hdr(1) And 1) = 1 Then Return ms.ToArray()
        Loop
    End Function

    Private Function ReadFull(buf As Byte(), n As Integer) As Boolean
        Dim got = 0
        While got < n
            Dim r = Ns.Read(buf, got, n - got)
            If r <= 0 Then Return False
            got += r
        End While
        Return True
    End Function

    Private Sub Flush()
        Dim data = Out.ToArray()
        Out = New MemoryStream
        Dim pos = 0, id = 1
        Dim max = PacketSize - 8
        Do
            Dim n = Math.Min(max, data.Length - pos)
            Dim last = pos + n >= data.Length
            Dim pk(n + 7) As Byte
            pk(0) = 4 : pk(1) = If(last, 1, 0)
            pk(2) = CByte((n + 8) >> 8) : pk(3) = CByte((n + 8) And 255)
            pk(4) = CByte(Spid >> 8) : pk(5) = CByte(Spid And 255) : pk(6) = CByte(id And 255)
            Array.Copy(data, pos, pk, 8, n)
            Ns.Write(pk, 0, pk.Length)
            pos += n : id += 1
            If last Then Exit Do
        Loop
    End Sub

    ' --- token writing ---
    Private Sub W(b As Integer)
        Out.WriteByte(CByte(b And 255))
    End Sub
    Private Sub W16(v As Integer)
        W(v) : W(v >> 8)
    End Sub
    Private Sub W32(v As Long)
        For i = 0 To 3 : W(CInt((v >> (8 * i)) And 255)) : Next
    End Sub
    Private Sub W64(v As Long)
        For i = 0 To 7 : W(CInt((v >> (8 * i)) And 255)) : Next
    End Sub
    Private Sub WInt(v As Long, n As Integer)
        For k = 0 To n - 1 : W(CInt((v >> (8 * k)) And 255)) : Next
    End Sub
    Private Sub WB(b As Byte())
        Out.Write(b, 0, b.Length)
    End Sub
    Private Sub BVar(s As String)
        s = If(s, "")
        W(s.Length) : WB(Encoding.Unicode.GetBytes(s))
    End Sub
    Private Sub UsVar(s As String)
        s = If(s, "")
        W16(s.Length) : WB(Encoding.Unicode.GetBytes(s))
    End Sub
    Private Sub Token(tok As Integer, body As Byte())
        W(tok) : W16(body.Length) : WB(body)
    End Sub
    Private Function Sub_(act As Action) As Byte()
        Dim saved = Out
        Out = New MemoryStream
        act()
        Dim r = Out.ToArray()
        Out = saved
        Return r
    End Function

    Private Sub EnvChange(typ As Integer, newV As Byte(), oldV As Byte())
        Token(&HE3, Sub_(Sub()
                             W(typ) : W(newV.Length) : WB(newV) : W(oldV.Length) : WB(oldV)
                         End Sub))
    End Sub
    Private Sub EnvChangeStr(typ As Integer, newV As String, oldV As String)
        Token(&HE3, Sub_(Sub()
                             W(typ) : BVar(newV) : BVar(oldV)
                         End Sub))
    End Sub
    Public Sub Done(status As Integer, curCmd As Integer, count As Long, Optional tok As Integer = &HFD)
        W(tok) : W16(status) : W16(curCmd) : W64(count)
    End Sub
    Public Sub SendError(e As SqlErr, Optional tok As Integer = &HAA)
        Token(tok, Sub_(Sub()
                            ' The server name in each ERROR token is a fixed string and the line
                            ' number is always 1 here, whereas SQL Server sends its own instance
                            ' name and the line of the batch that failed.
                            W32(e.Number) : W(e.State) : W(e.Cls) : UsVar(e.Message) : BVar("BRAVOSQL") : BVar("") : W32(1)
                        End Sub))
    End Sub

    ' --- login ---
    Private Sub Prelogin()
        Dim opts = {New Byte() {0, 15, 0, 7, &HD0, 0, 0}, New Byte() {1, 2}, New Byte() {2, 0}, New Byte() {3}, New Byte() {4, 0}}
        ' each: token, data...
        Dim off = opts.Length * 5 + 1
        For Each o In opts
            Dim dl = o.Length - 1
            W(o(0)) : W(off >> 8) : W(off And 255) : W(dl >> 8) : W(dl And 255)
            off += dl
        Next
        W(&HFF)
        For Each o In opts : Out.Write(o, 1, o.Length - 1) : Next
        Flush()
    End Sub

    Private Shared Function LStr(m As Byte(), at As Integer) As String
        Dim ib = BitConverter.ToUInt16(m, at), cch = BitConverter.ToUInt16(m, at + 2)
        Return Encoding.Unicode.GetString(m, ib, cch * 2)
    End Function

    Private Function Login7(m As Byte()) As Boolean
        Dim ps = BitConverter.ToInt32(m, 8)
        If ps >= 512 AndAlso ps <= 32767 Then PacketSize = ps
        Dim user = LStr(m, 40)
        Dim ib = BitConverter.ToUInt16(m, 44), cch = BitConverter.ToUInt16(m, 46)
        Dim pwb(cch * 2 - 1) As Byte
        For i = 0 To cch * 2 - 1
            Dim b = m(ib + i) Xor &HA5
            pwb(i) = CByte(((b << 4) And &HF0) Or (b >> 4))
        Next
        Dim pw = Encoding.Unicode.GetString(pwb)
        Dim dbName = LStr(m, 68)
        If dbName = "" Then dbName = "master"
        If Not Server.CheckLogin(user, pw) Then
            SendError(New SqlErr(18456, 14, 1, "Login failed for user '" & user & "'."))
            Done(2, 0, 0) : Flush()
            Return False
        End If
        LoginName = user
        Db = Server.OpenDb(dbName)
        EnvChangeStr(1, Db.Name, "master")
        EnvChange(7, Collation, New Byte() {})
        Token(&HAD, Sub_(Sub()
                             W(1) : W(&H74) : W(0) : W(0) : W(4) : BVar("Microsoft SQL Server") : W(15) : W(0) : W(7) : W(&HD0)
                         End Sub))
        EnvChangeStr(4, PacketSize.ToString(), "4096")
        Done(0, 0, 0)
        Flush()
        Return True
    End Function

    ' --- requests ---
    Private Shared Function SkipHeaders(m As Byte()) As Integer
        ' A request whose first four bytes do not read as an ALL_HEADERS length below 1000 is
        ' parsed from offset 0 in this stub, while SQL Server requires the ALL_HEADERS prefix on
        ' these requests from TDS 7.2 on.
        If m.Length >= 4 Then
            Dim total = BitConverter.ToInt32(m, 0)
            If total >= 4 AndAlso total <= m.Length AndAlso total < 1000 Then Return total
        End If
        Return 0
    End Function

    Private Sub Batch(m As Byte())
        Dim off = SkipHeaders(m)
        Dim sql = Encoding.Unicode.GetString(m, off, m.Length - off)
        SyncLock Db.Lock
            RunBatch(sql)
        End SyncLock
        Flush()
    End Sub

    Private Sub TransMgr(m As Byte())
        Dim p = SkipHeaders(m)
        Dim req = BitConverter.ToUInt16(m, p) : p += 2
        Dim name = ""
        Try
            SyncLock Db.Lock
                Select Case req
                    Case 5
                        p += 1
                        If p < m.Length Then name = Encoding.Unicode.GetString(m, p + 1, m(p))
                        BeginTran(name)
                    Case 7, 8, 9
                        If p < m.Length Then name = Encoding.Unicode.GetString(m, p + 1, m(p))
                        If req = 7 Then
                            CommitTran()
                        ElseIf req = 8 Then
                            RollbackTran(name)
                        Else
                            SaveTran(name)
                        End If
                    Case Else
                        Throw New SqlErr(8509, 16, 1, "Distributed transactions are not supported.")
                End Select
            End SyncLock
            Done(0, 0, 0)
        Catch e As SqlErr
            SendError(e)
            Done(2, 0, 0)
        End Try
        Flush()
    End Sub

    Class RpcParam
        Public Name As String
        Public Output As Boolean
        Public Col As ColInfo
        Public Value As Object
    End Class

    ' RPC request: sp_executesql @stmt, @params, values... (one call per request)
    Private Sub Rpc(m As Byte())
        Dim p = SkipHeaders(m)
        Dim nl = BitConverter.ToUInt16(m, p), name As String
        If nl = &HFFFF Then
            Dim id = BitConverter.ToUInt16(m, p + 2)
            name = If(id = 10, "sp_executesql", "#" & id) : p += 4
        Else
            name = Encoding.Unicode.GetString(m, p + 2, nl * 2) : p += 2 + nl * 2
        End If
        p += 2
        Dim ps As New List(Of RpcParam)
        Try
            If Not name.ToLowerInvariant().EndsWith("sp_executesql") Then Throw New SqlErr(2812, 16, 62, "Could not find stored procedure '" & name & "'.")
            While p < m.Length AndAlso m(p) <> &H80 AndAlso m(p) <> &HFF
                ps.Add(ReadParam(m, p))
            End While
            If ps.Count = 0 OrElse TypeOf ps(0).Value IsNot String Then Throw New SqlErr(214, 16, 2, "Procedure expects parameter '@statement' of type 'ntext/nchar/nvarchar'.")
        Catch e As SqlErr
            SendError(e) : Done(2, 0, 0, &HFE) : Flush()
            Return
        End Try
        Vars = New Dictionary(Of String, RpcParam)(StringComparer.OrdinalIgnoreCase)
        ' The @params definition string is never parsed here: each value keeps the type it arrived
        ' with and is bound only by name, whereas SQL Server checks the values against the types
        ' declared in @params.
        For Each x In ps.Skip(2) : Vars(x.Name) = x : Next
        Dim ok As Boolean
        Try
            SyncLock Db.Lock
                ok = RunBatch(CStr(ps(0).Value), True)
            End SyncLock
        Finally
            Vars = Nothing
        End Try
        W(&H79) : W32(0)
        For k = 2 To ps.Count - 1
            If Not ps(k).Output Then Continue For
            W(&HAC) : W16(k) : BVar(ps(k).Name) : W(1) : W32(0) : W16(1)
            TypeInfo(ps(k).Col) : Value(ps(k).Col, Conv.ToWire(ps(k).Value, ps(k).Col))
        Next
        Done(If(ok, 0, 2), &HE0, 0, &HFE)
        Flush()
    End Sub

    Private Shared Function ReadParam(m As Byte(), ByRef p As Integer) As RpcParam
        Dim r As New RpcParam With {.Col = New ColInfo}
        r.Name = Encoding.Unicode.GetString(m, p + 1, m(p) * 2) : p += 1 + m(p) * 2
        r.Output = (m(p) And 1) = 1
        Dim typ = m(p + 1) : p += 2
        Dim max = 0, n = 0, plp = False
        Select Case typ
            Case &H26, &H68, &H6D, &H6F, &H24, &H6A, &H6C
                max = m(p) : p += 1
                If typ = &H6A OrElse typ = &H6C Then r.Col.Prec = m(p) : r.Col.Scale = m(p + 1) : p += 2
                n = m(p) : p += 1
            Case &H30, &H32, &H34, &H38, &H7F, &H3D, &H3E
                n = {1, 1, 2, 4, 8, 8, 8}(Array.IndexOf({&H30, &H32, &H34, &H38, &H7F, &H3D, &H3E}, CInt(typ))) : max = n
            Case &HA5, &HAD, &HE7, &HEF, &HA7, &HAF
                max = BitConverter.ToUInt16(m, p) : p += 2
                If typ <> &HA5 AndAlso typ <> &HAD Then p += 5
                plp = max = &HFFFF
                If Not plp Then
                    n = BitConverter.ToUInt16(m, p) : p += 2
                    If n = &HFFFF Then n = 0 : r.Value = DBNull.Value
                End If
            Case &H63, &H23, &H22
                max = -1 : p += 4
                If typ <> &H22 Then p += 5
                n = BitConverter.ToInt32(m, p) : p += 4
                If n = -1 Then n = 0 : r.Value = DBNull.Value
            Case Else
                ' Parameter types outside the cases above, such as date, time, datetime2,
                ' datetimeoffset, money or xml, are refused here with error 8016, while SQL Server
                ' accepts them.
                Throw New SqlErr(8016, 16, 1, "The incoming RPC protocol stream is incorrect: parameter " & r.Name & " has data type 0x" & typ.ToString("X2") & ", which is not supported.")
        End Select
        Dim b As Byte()
        If plp Then
            Dim ms As New IO.MemoryStream
            If BitConverter.ToInt64(m, p) = -1 Then r.Value = DBNull.Value
            p += 8
            Do While r.Value Is Nothing
                Dim cl = BitConverter.ToInt32(m, p) : p += 4
                If cl = 0 Then Exit Do
                ms.Write(m, p, cl) : p += cl
            Loop
            b = ms.ToArray()
        Else
            b = New Byte(n - 1) {}
            Array.Copy(m, p, b, 0, n) : p += n
        End If
        Dim c = r.Col
        Select Case typ
            Case &H26, &H30, &H34, &H38, &H7F
                c.Type = {"tinyint", "smallint", "int", "bigint"}(Array.IndexOf({1, 2, 4, 8}, max))
                Select Case n
                    Case 1 : r.Value = CLng(b(0))
                    Case 2 : r.Value = CLng(BitConverter.ToInt16(b, 0))
                    Case 4 : r.Value = CLng(BitConverter.ToInt32(b, 0))
                    Case 8 : r.Value = BitConverter.ToInt64(b, 0)
                End Select
            Case &H68, &H32
                c.Type = "bit"
                If n > 0 Then r.Value = b(0) <> 0
            Case &H6D, &H3E
                c.Type = "float"
                If n > 0 Then r.Value = If(n = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
            Case &H6A, &H6C
                c.Type = "decimal"
                If n > 0 Then
                    Dim d(16) As Byte
                    Array.Copy(b, d, n)
                    r.Value = New Decimal(BitConverter.ToInt32(d, 1), BitConverter.ToInt32(d, 5), BitConverter.ToInt32(d, 9), d(0) = 0, CByte(c.Scale))
                End If
            Case &H6F, &H3D
                c.Type = "datetime"
                If n = 8 Then r.Value = New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) * 10 / 3.0))
                If n = 4 Then r.Value = New Date(1900, 1, 1).AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2))
            Case &H24
                c.Type = "uniqueidentifier"
                If n > 0 Then r.Value = New Guid(b)
            Case &HA5, &HAD, &H22
                c.Type = "varbinary" : c.Len = If(max > 0 AndAlso max <= 8000, max, -1)
                If r.Value Is Nothing Then r.Value = b
            Case Else
                Dim wide = typ = &HE7 OrElse typ = &HEF OrElse typ = &H63
                c.Type = "nvarchar" : c.Len = If(max > 0 AndAlso max < &HFFFF, If(wide, max \ 2, max), -1)
                ' Non-Unicode character values are decoded as Latin-1 whatever collation the five
                ' skipped bytes carry, where SQL Server uses that collation's code page; they are
                ' also typed as nvarchar rather than varchar.
                If r.Value Is Nothing Then r.Value = If(wide, Encoding.Unicode.GetString(b), Encoding.Latin1.GetString(b))
        End Select
        If TypeOf r.Value Is DBNull Then r.Value = Nothing
        Return r
    End Function

    ' --- transaction ENVCHANGEs ---
    Public Sub EnvBegin(desc As Long)
        EnvChange(8, BitConverter.GetBytes(desc), New Byte() {})
    End Sub
    Public Sub EnvEnd(commit As Boolean, desc As Long)
        EnvChange(If(commit, 9, 10), New Byte() {}, BitConverter.GetBytes(desc))
    End Sub
    Public Shared Function NewDescriptor() As Long
        Return Threading.Interlocked.Increment(NextDesc)
    End Function

    ' --- results ---
    Public Sub SendColumns(cols As List(Of ColInfo))
        W(&H81) : W16(cols.Count)
        For Each c In cols
            ' Every column goes out with user type 0 and only the nullable flag set, whereas SQL
            ' Server sets nullability and the other flags from the column's definition.
            W32(0) : W16(1)
            TypeInfo(c)
            BVar(c.Name)
        Next
    End Sub

    Private Sub TypeInfo(c As ColInfo)
        Select Case c.Type
            Case "int" : W(&H26) : W(4)
            Case "tinyint" : W(&H26) : W(1)
            Case "smallint" : W(&H26) : W(2)
            Case "bigint" : W(&H26) : W(8)
            Case "bit" : W(&H68) : W(1)
            Case "float" : W(&H6D) : W(8)
            Case "decimal" : W(&H6A) : W(17) : W(c.Prec) : W(c.Scale)
            Case "datetime" : W(&H6F) : W(8)
            Case "uniqueidentifier" : W(&H24) : W(16)
            Case "timestamp" : W(&HAD) : W16(8)
            Case "varbinary"
                W(&HA5) : W16(If(c.Len > 0 AndAlso c.Len <= 8000, c.Len, &HFFFF))
            Case Else
                W(If(c.Type = "nchar", &HEF, &HE7))
                W16(If(c.Len > 0 AndAlso c.Len <= 4000, c.Len * 2, &HFFFF))
                WB(Collation)
        End Select
    End Sub

    Private Function IsPlp(c As ColInfo) As Boolean
        Select Case c.Type
            Case "varbinary" : Return Not (c.Len > 0 AndAlso c.Len <= 8000)
            Case "nvarchar", "nchar" : Return Not (c.Len > 0 AndAlso c.Len <= 4000)
        End Select
        Return False
    End Function

    Public Sub SendRow(cols As List(Of ColInfo), row As Object())
        W(&HD1)
        For i = 0 To cols.Count - 1
            Value(cols(i), Conv.ToWire(row(i), cols(i)))
        Next
    End Sub

    Private Sub Value(c As ColInfo, v As Object)
        Dim isNull = v Is Nothing
        Select Case c.Type
            Case "int", "tinyint", "smallint", "bigint"
                Dim n = {4, 1, 2, 8}(Array.IndexOf({"int", "tinyint", "smallint", "bigint"}, c.Type))
                If isNull Then W(0) Else W(n) : WInt(CLng(v), n)
            Case "bit"
                If isNull Then W(0) Else W(1) : W(If(CBool(v), 1, 0))
            Case "float"
                If isNull Then W(0) Else W(8) : WB(BitConverter.GetBytes(CDbl(v)))
            Case "decimal"
                If isNull Then W(0) Else W(17) : WriteDecimal(CDec(v), c.Scale)
            Case "datetime"
                If isNull Then
                    W(0)
                Else
                    Dim d = CDate(v)
                    Dim days = (d.Date - New Date(1900, 1, 1)).Days
                    Dim ticks = CLng(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3))
                    W(8) : W32(days) : W32(ticks)
                End If
            Case "uniqueidentifier"
                If isNull Then W(0) Else W(16) : WB(CType(v, Guid).ToByteArray())
            Case Else
                Dim b As Byte() = Nothing
                If Not isNull Then b = If(TypeOf v Is Byte(), CType(v, Byte()), Encoding.Unicode.GetBytes(CStr(v)))
                If IsPlp(c) Then
                    If isNull Then
                        W64(-1)
                    Else
                        W64(b.Length)
                        If b.Length > 0 Then W32(b.Length) : WB(b)
                        W32(0)
                    End If
                Else
                    If isNull Then W16(&HFFFF) Else W16(b.Length) : WB(b)
                End If
        End Select
    End Sub

    Private Sub WriteDecimal(d As Decimal, scale As Integer)
        Dim bits = Decimal.GetBits(d)
        Dim mant = (New BigInteger(CUInt(bits(2))) << 64) + (New BigInteger(CUInt(bits(1))) << 32) + New BigInteger(CUInt(bits(0)))
        Dim s0 = (bits(3) >> 16) And 255
        If scale >= s0 Then
            mant *= BigInteger.Pow(10, scale - s0)
        Else
            Dim div = BigInteger.Pow(10, s0 - scale)
            Dim q = BigInteger.Divide(mant, div), r = mant - q * div
            If r * 2 >= div Then q += 1
            mant = q
        End If
        W(If(d < 0, 0, 1))
        Dim mb = mant.ToByteArray()
        For k = 0 To 15 : W(If(k < mb.Length, mb(k), 0)) : Next
    End Sub
End Class
