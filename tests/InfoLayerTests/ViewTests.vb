Imports System.Globalization

''' <summary>
''' Turns view strings (SORTING, ORDER, TOP, OFFSET, FETCH, DISTINCT, RECORDLOCK, WHERE) into SQL
''' fragments. It also checks filter parsing, validation and value-to-literal conversion against a
''' fixed five-column table.
''' </summary>
Public Class ViewTests

    Private Shared Function Table() As TableInfo
        Dim t As New TableInfo With {.Name = "Customer"}
        For Each c In {"No.:Integer", "Name:Text", "Blocked:Boolean", "Posted:Date", "Amount:Decimal"}
            ' Each entry is Name:Type split on the colon. No. is an Integer and Amount a Decimal,
            ' which is why text filters on them are rejected.
            t.AddColumn(New ColumnInfo With {.Name = c.Split(":"c)(0), .Type = c.Split(":"c)(1)})
        Next
        Return t
    End Function

    Private Shared Function Sql(ByVal view_ As String) As String
        ' Parses the WHERE filters and renders them against the fixed table. The column No.
        ' appears as [No_] in the output.
        Return InfoHelper.GetSQLFilterString(InfoHelper.GetFilters(view_), Table())
    End Function

    Public Sub New()
        ' The invariant culture fixes decimal points and date parsing for every assertion. xUnit
        ' builds a new instance for each test, so this runs before each one.
        AppCulture = CultureInfo.InvariantCulture
    End Sub

    <Fact>
    Public Sub ViewTurnsIntoSqlClauses()
        ' AddFilter adds No. after the existing Name filter. In the SQL, the CONST on Name comes
        ' first, then 10..20|30 as a BETWEEN ORed with an equality.
        Dim view As String = InfoHelper.AddFilter("SORTING(No.) ORDER(Descending) TOP(5) OFFSET(10) FETCH(20) WHERE(Name=CONST(A*))", "No.", "10..20|30")
        ' GetSorting returns SORTING and ORDER with the exact spacing shown. TOP, OFFSET and FETCH
        ' each become their own SQL fragment.
        Assert.Equal("SORTING(No.)  ORDER(Descending) ", InfoHelper.GetSorting(view))
        Assert.Equal("TOP(5) ", InfoHelper.GetTop(view))
        Assert.Equal(" OFFSET 10 ROWS", InfoHelper.GetOffset(view))
        Assert.Equal(" FETCH NEXT 20 ROWS ONLY", InfoHelper.GetFetch(view))
        Assert.Equal("", InfoHelper.GetDistinct(view) & InfoHelper.GetRecordLock(view))
        ' DISTINCT and RECORDLOCK become a DISTINCT keyword and a ROWLOCK XLOCK hint, and each
        ' gives an empty string when absent.
        Assert.Equal("DISTINCT  WITH (ROWLOCK XLOCK)", InfoHelper.GetDistinct("DISTINCT RECORDLOCK") & InfoHelper.GetRecordLock("DISTINCT RECORDLOCK"))
        ' With no WHERE present, AddFilter appends one at the end and wraps the value as
        ' FILTER(A).
        Assert.Equal("DISTINCT RECORDLOCK SORTING(No.) WHERE(Name=FILTER(A))", InfoHelper.AddFilter("DISTINCT RECORDLOCK SORTING(No.)", "Name", "A"))
        Assert.Equal("(([Name] = 'A*')) AND (([No_] BETWEEN '10' AND '20') OR ([No_] = '30'))", Sql(view))
    End Sub

    <Fact>
    Public Sub AddFilterReplacesAndClears()
        Dim view As String = InfoHelper.AddFilter("SORTING(Name) WHERE(Name=FILTER(A),No.=FILTER(1))", "Name", "B")
        Assert.Equal("1", InfoHelper.GetFilter("No.", view))
        Assert.Equal(2, InfoHelper.GetFilters(view).Count)
        ' Replacing Name moves it after No., as the order of the AND terms shows.
        Assert.Equal("(([No_] = '1')) AND (([Name] = 'B'))", Sql(view))
        ' An empty value removes the filter entirely, and the SORTING clause is untouched.
        view = InfoHelper.AddFilter(view, "Name", "")
        Assert.Equal("", InfoHelper.GetFilter("Name", view))
        Assert.Equal("SORTING(Name) ", InfoHelper.GetSorting(view))
        Assert.Equal("(([No_] = '1'))", Sql(view))
    End Sub

    <Fact>
    Public Sub FilterRules()
        ' FILTER turns * into LIKE with %. Under CONST the whole value is literal, so =, & and |
        ' are not operators there, and the * in the first test stays as it is.
        Assert.Equal("(([Name] LIKE 'A%'))", Sql("WHERE(Name=FILTER(A*))"))
        ' Single quotes in a value are doubled.
        Assert.Equal("(([Name] = 'O''Brien'))", Sql("WHERE(Name=FILTER(O'Brien))"))
        Assert.Equal("(([Name] = 'a=b&c|d'))", Sql("WHERE(Name=CONST(a=b&c|d))"))
        ' & joins conditions with AND and | joins them with OR. The operators >=, <, <>, > and <=
        ' pass through.
        Assert.Equal("(([No_] >= '5') AND ([No_] < '9'))", Sql("WHERE(No.=FILTER(>=5&<9))"))
        Assert.Equal("(([No_] <> '5') OR ([No_] > '7') OR ([No_] <= '1'))", Sql("WHERE(No.=FILTER(<>5|>7|<=1))"))
        ' An empty FILTER means IS NULL, and <>null means IS NOT NULL.
        Assert.Equal("(([Name] IS NULL))", Sql("WHERE(Name=FILTER())"))
        Assert.Equal("(([Name] IS NOT NULL))", Sql("WHERE(Name=FILTER(<>null))"))
        ' Booleans compare as 1 and 0, and false also matches NULL.
        Assert.Equal("(([Blocked] = '1'))", Sql("WHERE(Blocked=CONST(true))"))
        Assert.Equal("((([Blocked] = '0') OR ([Blocked] IS NULL)))", Sql("WHERE(Blocked=CONST(false))"))
        Assert.Equal("(([Amount] = '1.5'))", Sql("WHERE(Amount=FILTER(1.5))"))
        Assert.Equal("(([Amount] BETWEEN '1.5' AND '2.5'))", Sql("WHERE(Amount=FILTER(1.5..2.5))"))
        ' The column is cast to Date and the literal goes through CONVERT. Both yyyy-MM-dd and the
        ' invariant MM/dd/yyyy form parse, and a range becomes BETWEEN.
        Assert.Equal("((CAST([Posted] AS Date) = CONVERT(DATETIME, '2020/01/31 00:00:00', 102)))", Sql("WHERE(Posted=FILTER(2020-01-31))"))
        Assert.Equal("((CAST([Posted] AS Date) BETWEEN CONVERT(DATETIME, '2020/01/01 00:00:00', 102) AND CONVERT(DATETIME, '2020/01/31 00:00:00', 102)))", Sql("WHERE(Posted=FILTER(01/01/2020..01/31/2020))"))
        ' The third argument True adds OR IS NULL to the condition.
        Assert.Equal("((([Name] = 'x') OR ([Name] IS NULL)))", InfoHelper.GetSQLFilterString(InfoHelper.GetFilters("WHERE(Name=FILTER(x))"), Table(), True))
    End Sub

    <Fact>
    Public Sub BadFiltersThrow()
        ' Values that don't parse for the column type throw, as do an open-ended range and an
        ' unknown column. The unknown-column message contains "does not exist".
        Assert.Throws(Of Exception)(Function() Sql("WHERE(No.=FILTER(abc))"))
        Assert.Throws(Of Exception)(Function() Sql("WHERE(Amount=FILTER(x1))"))
        Assert.Throws(Of Exception)(Function() Sql("WHERE(Blocked=FILTER(maybe))"))
        Assert.Throws(Of Exception)(Function() Sql("WHERE(No.=FILTER(5..))"))
        Assert.Contains("does not exist", Assert.Throws(Of Exception)(Function() Sql("WHERE(Nope=FILTER(1))")).Message)
        ' Each side of a range is validated: x fails for an Integer column, while the operator
        ' form >=5 after the dots is accepted.
        Assert.Throws(Of Exception)(Sub() InfoHelper.CheckSQLFilterValue(New ColumnInfo With {.Type = "Integer"}, "1..x"))
        InfoHelper.CheckSQLFilterValue(New ColumnInfo With {.Type = "Integer"}, "1..>=5")
    End Sub

    <Fact>
    Public Sub AddFilterKeepsParentheses()
        ' Parentheses inside the value survive AddFilter and the later parsing of the FILTER
        ' clause.
        Assert.Equal("(([Name] = 'ACME (UK)'))", Sql(InfoHelper.AddFilter("", "Name", "ACME (UK)")))
    End Sub

    <Fact>
    Public Sub BadDateFilterThrows()
        ' Day 32 and non-date text both throw for a Date column.
        Assert.Throws(Of Exception)(Function() Sql("WHERE(Posted=FILTER(32/01/2020))"))
        Assert.Throws(Of Exception)(Function() Sql("WHERE(Posted=FILTER(abc))"))
    End Sub

    <Fact>
    Public Sub FlowFieldDefinitionAndFieldFilters()
        ' The definition splits into the function, the table name with its quotes kept, the field
        ' and the WHERE clause. GetFilterStrings splits that clause on its top-level commas. A
        ' FIELD filter keeps the referenced field name as its Value.
        Dim parts() As String = InfoHelper.SplitFlowFieldDefinition("SUM(""Sales Line"".Amount WHERE(Document No.=FIELD(No.),Type=CONST(Item)))")
        Assert.Equal({"SUM", """Sales Line""", "Amount", "WHERE(Document No.=FIELD(No.),Type=CONST(Item))"}, parts)
        Assert.Equal({"Document No.=FIELD(No.)", "Type=CONST(Item)"}, InfoHelper.GetFilterStrings(parts(3)).ToArray)
        Dim f As RecordFieldInfo = InfoHelper.GetFilters(parts(3))(0)
        Assert.Equal("Document No.", f.Name)
        Assert.Equal("No.", f.Value)
    End Sub

    <Fact>
    Public Sub ValuesBecomeSqlLiterals()
        ' Nothing and an empty string become the NULL keyword, and Booleans become 1 or 0. Numbers
        ' are left unquoted.
        Assert.Equal("NULL", InfoHelper.ConvertObjectToString(Nothing, "Text"))
        Assert.Equal("NULL", InfoHelper.ConvertObjectToString("", "Integer"))
        Assert.Equal("1", InfoHelper.ConvertObjectToString(True, "Boolean"))
        Assert.Equal("0", InfoHelper.ConvertObjectToString(False, "Boolean"))
        Assert.Equal("42", InfoHelper.ConvertObjectToString(42, "Integer"))
        Assert.Equal("1.5", InfoHelper.ConvertObjectToString(1.5D, "Decimal"))
        ' The default object for a Decimal column renders as 0.
        Assert.Equal("0", InfoHelper.ConvertObjectToString(InfoHelper.ConvertColumnInfoTypeToObject(New ColumnInfo With {.Type = "Decimal"}), "Decimal"))
        Assert.Equal("'6f9619ff-8b86-d011-b42d-00cf4fc964ff'", InfoHelper.ConvertObjectToString(New Guid("6f9619ff-8b86-d011-b42d-00cf4fc964ff"), "GUID"))
        ' Text is trimmed at the end and its quotes doubled, while Code is upper-cased. BigText
        ' gets the N prefix and keeps its trailing space.
        Assert.Equal("'O''Brien'", InfoHelper.ConvertObjectToString("O'Brien  ", "Text"))
        Assert.Equal("'AB-1'", InfoHelper.ConvertObjectToString("ab-1", "Code"))
        Assert.Equal("N'x'' '", InfoHelper.ConvertObjectToString("x' ", "BigText"))
        ' Date drops the time, and Time keeps only the time on 1900-01-01. A date-like string
        ' typed as Text is quoted but not reformatted.
        Assert.Equal("'2020-01-31 00:00:00'", InfoHelper.ConvertObjectToString("2020-01-31 13:14:15", "Date"))
        Assert.Equal("'1900-01-01 13:14:15'", InfoHelper.ConvertObjectToString("2020-01-31 13:14:15", "Time"))
        Assert.Equal("'2020-01-31 13:14:15'", InfoHelper.ConvertObjectToString(New Date(2020, 1, 31, 13, 14, 15), "DateTime"))
        Assert.Equal("'2020-01-31'", InfoHelper.ConvertObjectToString("2020-01-31", "Text"))
        ' A BLOB value is sent as base64 and decoded on the server through an XML value() call
        ' into VARBINARY(MAX).
        Assert.Equal("CAST(N'' AS XML).value('xs:base64Binary(""QQ=="")','VARBINARY(MAX)')", InfoHelper.ConvertObjectToString("QQ==", "BLOB"))
        ' Text is sanitized like SanitizeString unless the third argument True skips it.
        Assert.Equal("'<b>x</b>'", InfoHelper.ConvertObjectToString("<script>alert(1)</script><b>x</b>", "Text"))
        Assert.Equal("'<script>x</script>'", InfoHelper.ConvertObjectToString("<script>x</script>", "Text", True))
        Assert.Equal(0, InfoHelper.ConvertColumnInfoTypeToObject(New ColumnInfo With {.Type = "Integer"}))
    End Sub

End Class
