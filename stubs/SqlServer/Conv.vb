' Stand-in (see Program.vb): SQLite values to the SQL Server types of result columns.
Imports System.Globalization

Public Module Conv
    ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

    ' "nvarchar_30", "decimal_10_2", "int" ... (declared types of the stand-in's tables) to a result column type
    Function FromDecl(decl As String) As ColInfo
        If String.IsNullOrEmpty(decl) Then Return Nothing
        Dim p = decl.ToLowerInvariant().Split("_"c)
        Dim c As New ColInfo With {.Type = p(0)}
        Select Case p(0)
            Case "nvarchar", "varchar", "char", "nchar", "varbinary"
                If p.Length < 2 Then Return Nothing
                c.Len = If(p(1) = "max", -1, CInt(p(1)))
                ' Non-Unicode char and varchar come out as nchar and nvarchar here, whereas SQL
                ' Server reports them as char and varchar.
                c.Type = If(p(0) = "varbinary", "varbinary", If(p(0).EndsWith("char") AndAlso Not p(0).Contains("var"), "nchar", "nvarchar"))
            Case "decimal"
                If p.Length < 3 Then Return Nothing
                c.Prec = CInt(p(1)) : c.Scale = CInt(p(2))
            Case "image" : c.Type = "varbinary" : c.Len = -1
            Case "smalldatetime" : c.Type = "datetime"
            Case "rowversion" : c.Type = "timestamp"
            Case "int", "tinyint", "smallint", "bigint", "bit", "datetime", "uniqueidentifier", "timestamp", "float"
            Case Else : Return Nothing
        End Select
        Return c
    End Function

    ' a result column type from a T-SQL type name and its (n|max[, s]) arguments
    Function FromTypeName(name As String, a1 As String, a2 As String) As ColInfo
        Dim n = name.ToLowerInvariant()
        ' date and real become datetime and float here, while in SQL Server date has no time part
        ' and real is a four-byte float.
        Select Case n
            Case "numeric" : n = "decimal"
            Case "real" : n = "float"
            Case "sysname" : n = "nvarchar" : a1 = "128"
            Case "date" : n = "datetime"
        End Select
        Dim d = n
        If n = "decimal" Then
            d = "decimal_" & If(a1, "18") & "_" & If(a2, "0")
        ElseIf {"nvarchar", "varchar", "char", "nchar", "varbinary"}.Contains(n) Then
            d = n & "_" & If(a1 Is Nothing, "30", a1.ToLowerInvariant())
        End If
        Return FromDecl(d)
    End Function

    Function Fail(v As Object, c As ColInfo) As SqlErr
        Return New SqlErr(245, 16, 1, "Conversion failed when converting the nvarchar value '" & CStr(v) & "' to data type " & c.Type & ".", True)
    End Function

    Function ToWire(v As Object, c As ColInfo) As Object
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return Nothing
        If (TypeOf v Is Date AndAlso c.Type = "datetime") OrElse (TypeOf v Is Guid AndAlso c.Type = "uniqueidentifier") Then Return v
        Select Case c.Type
            Case "int", "tinyint", "smallint", "bigint"
                If TypeOf v Is Long Then Return v
                If TypeOf v Is Double Then Return CLng(Math.Truncate(CDbl(v)))
                If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
                ' A string such as '1.5' is truncated to 1 here and no tinyint, smallint or int
                ' range is checked, while SQL Server fails with a conversion error or an
                ' arithmetic overflow.
                Dim l As Long, dd As Double
                If Long.TryParse(CStr(v).Trim(), NumberStyles.Integer, Inv, l) Then Return l
                If Double.TryParse(CStr(v).Trim(), NumberStyles.Float, Inv, dd) Then Return CLng(Math.Truncate(dd))
                Throw Fail(v, c)
            Case "bit"
                If TypeOf v Is Long OrElse TypeOf v Is Double Then Return CDbl(v) <> 0
                If TypeOf v Is Boolean Then Return v
                Dim s = CStr(v).Trim().ToLowerInvariant()
                If s = "1" OrElse s = "true" Then Return True
                If s = "0" OrElse s = "false" Then Return False
                Throw Fail(v, c)
            Case "float"
                If TypeOf v Is String Then
                    Dim dd As Double
                    If Double.TryParse(CStr(v), NumberStyles.Float, Inv, dd) Then Return dd
                    Throw Fail(v, c)
                End If
                Return CDbl(v)
            Case "decimal"
                If TypeOf v Is Long Then Return CDec(v)
                If TypeOf v Is Double Then Return Math.Round(CDec(CDbl(v)), Math.Min(c.Scale, 28))
                Dim m As Decimal
                If Decimal.TryParse(CStr(v).Trim(), NumberStyles.Float, Inv, m) Then Return m
                Throw Fail(v, c)
            Case "datetime"
                If TypeOf v Is String Then
                    Dim d = Tsql.ParseDate(CStr(v))
                    If d Is Nothing Then Throw New SqlErr(241, 16, 1, "Conversion failed when converting date and/or time from character string.", True)
                    Return d.Value
                End If
                ' A number gives null here, unlike SQL Server, which reads it as a count of days
                ' from its base date.
                Return Nothing
            Case "uniqueidentifier"
                If TypeOf v Is Byte() AndAlso CType(v, Byte()).Length = 16 Then Return New Guid(CType(v, Byte()))
                Dim g As Guid
                If Guid.TryParse(CStr(v), g) Then Return g
                Throw New SqlErr(8169, 16, 2, "Conversion failed when converting from a character string to uniqueidentifier.", True)
            Case "timestamp"
                If TypeOf v Is Long Then
                    Dim b = BitConverter.GetBytes(CLng(v))
                    Array.Reverse(b)
                    Return b
                End If
                Return If(TypeOf v Is Byte(), v, Nothing)
            Case "varbinary"
                If TypeOf v Is Byte() Then Return v
                If TypeOf v Is String Then Return Encoding.UTF8.GetBytes(CStr(v))
                Return BitConverter.GetBytes(CLng(v))
            Case "nchar"
                Dim s = If(TypeOf v Is Double, CDbl(v).ToString("R", Inv), System.Convert.ToString(v, Inv))
                Return If(c.Len > 0, s.PadRight(c.Len), s)
            Case Else
                If TypeOf v Is Double Then Return CDbl(v).ToString("R", Inv)
                If TypeOf v Is Byte() Then Return "0x" & System.Convert.ToHexString(CType(v, Byte()))
                Return System.Convert.ToString(v, Inv)
        End Select
    End Function

    ' type of a result column that has no declared type: from its values
    Function FromValues(rows As List(Of Object()), i As Integer) As ColInfo
        For Each r In rows
            Dim v = r(i)
            If TypeOf v Is Long Then
                Dim big = rows.Any(Function(x) TypeOf x(i) Is Long AndAlso (CLng(x(i)) > Integer.MaxValue OrElse CLng(x(i)) < Integer.MinValue))
                Dim real = rows.Any(Function(x) TypeOf x(i) Is Double)
                Return New ColInfo With {.Type = If(real, "float", If(big, "bigint", "int"))}
            End If
            If TypeOf v Is Double Then Return New ColInfo With {.Type = "float"}
            If TypeOf v Is Byte() Then Return New ColInfo With {.Type = "varbinary", .Len = -1}
            If TypeOf v Is String Then Return New ColInfo With {.Type = "nvarchar", .Len = -1}
        Next
        Return New ColInfo With {.Type = "int"}
    End Function
End Module
