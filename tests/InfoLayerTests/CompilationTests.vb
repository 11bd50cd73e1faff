<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test compiles an object with a newly constructed LicenseInfo, uncompiles the result with
''' another, and checks that the fields come back unchanged.
''' </summary>
Public Class CompilationTests

    <Fact>
    Public Sub TableInfoRoundTrip()
        ' Table-level text fields are set next to Name, so the round trip covers them as well as
        ' the columns.
        Dim table As New TableInfo With {.Name = "Customer", .LicensePart = "00002", .InsertCode = "x = 1", .Options = "nolock"}
        table.AddColumn(New ColumnInfo With {.Name = "No.", .Type = "Code", .Size = 20, .PrimaryKey = True, .Caption = "Number"})
        ' The FlowField contains embedded double quotes, so the test also checks that the quoting
        ' comes back exactly.
        table.AddColumn(New ColumnInfo With {.Name = "Balance", .Type = "Decimal", .FlowField = "SUM(""Entry"".Amount)", .Encrypt = True})
        table.TableKeys.Add(New TableKeyInfo("No.") With {.Unique = True})
        ' This key lists two columns joined by a comma and has an Included column. The test later
        ' checks that key order is kept and that Unique reads back False when it is not set.
        table.TableKeys.Add(New TableKeyInfo("Balance,No.") With {.Included = "Name"})
        table.Depends.Add("Entry")

        Dim back As TableInfo = CompilationHelper.UnCompileTableInfo(CompilationHelper.CompileTableInfo(table, New LicenseInfo), New LicenseInfo)

        Assert.Equal({"Customer", "00002", "x = 1", "nolock"}, {back.Name, back.LicensePart, back.InsertCode, back.Options})
        Assert.Equal(2, back.Columns.Length)
        ' Size and PrimaryKey go through CStr, so the whole first column can be compared in one
        ' array assertion.
        Assert.Equal({"No.", "Code", "20", "True", "Number"}, {back.Columns(0).Name, back.Columns(0).Type, CStr(back.Columns(0).Size), CStr(back.Columns(0).PrimaryKey), back.Columns(0).Caption})
        Assert.Equal("SUM(""Entry"".Amount)", back.Column("Balance").FlowField)
        Assert.True(CBool(back.Column("Balance").Encrypt))
        Assert.Equal({"No.", "Balance,No."}, back.TableKeys.Select(Function(k) k.Columns).ToArray)
        Assert.Equal({True, False}, back.TableKeys.Select(Function(k) k.Unique).ToArray)
        Assert.Equal("Name", back.TableKeys(1).Included)
        Assert.Equal({"Entry"}, back.Depends.ToArray)
    End Sub

    <Fact>
    Public Sub PageInfoRoundTrip()
        ' The View carries SORTING and a WHERE with CONST(false), and it is compared verbatim
        ' after the round trip.
        Dim page As New PageInfo With {.Name = "Customer Card", .Caption = "Customer", .SourceID = "Customer", .Type = "Card", .View = "SORTING(No.) WHERE(Blocked=CONST(false))", .InsertAllowed = True}
        ' A fractional IncrementDelta checks that decimals survive. The later comparison against
        ' "1.5" goes through CStr.
        page.AddField(New PageFieldInfo With {.Name = "No.", .Editable = True, .Width = 10, .TabName = "General", .IncrementDelta = 1.5D})
        page.AddField(New PageFieldInfo With {.Name = "Name", .Hidden = True})
        page.AddAction(New PageActionInfo With {.Name = "Ledger", .Type = "Page", .ReferencePage = "Entries", .ActionView = "WHERE(No.=FIELD(No.))", .RecordRequired = True})
        ' From these positional arguments the test expects Name General, ID T1 and Sort 2 to read
        ' back.
        page.AddTab(New PageTabInfo("General", "", "T1", "", 2))
        ' OpenAction is a separate property from the action list. Only its ActionCode is checked
        ' afterwards.
        page.OpenAction = New PageActionInfo With {.Name = "Open", .ActionCode = "init()"}

        Dim back As PageInfo = CompilationHelper.UnCompilePageInfo(CompilationHelper.CompilePageInfo(page, New LicenseInfo), New LicenseInfo)

        Assert.Equal({"Customer Card", "Customer", "Customer", "Card", page.View, "True"}, {back.Name, back.Caption, back.SourceID, back.Type, back.View, CStr(back.InsertAllowed)})
        ' The fields must come back in the order they were added.
        Assert.Equal({"No.", "Name"}, back.Fields.Cast(Of PageFieldInfo).Select(Function(f) f.Name).ToArray)
        Dim f0 As PageFieldInfo = back.GetField("No.")
        Assert.Equal({"True", "10", "General", "1.5", "False"}, {CStr(f0.Editable), CStr(f0.Width), f0.TabName, CStr(f0.IncrementDelta), CStr(f0.Hidden)})
        Assert.True(back.GetField("Name").Hidden)
        Dim a As PageActionInfo = back.GetAction("Ledger")
        Assert.Equal({"Page", "Entries", "WHERE(No.=FIELD(No.))", "True"}, {a.Type, a.ReferencePage, a.ActionView, CStr(a.RecordRequired)})
        Dim t As PageTabInfo = back.TabList(0)
        Assert.Equal({"General", "T1", "2"}, {t.Name, t.ID, CStr(t.Sort)})
        Assert.Equal("init()", back.OpenAction.ActionCode)
    End Sub

    <Fact>
    Public Sub CodeModuleInfoRoundTrip()
        ' The code mixes <, &&, quoted markup and a line feed, so the round trip checks that these
        ' characters come back exactly.
        Dim code As New CodeModuleInfo With {.Name = "Posting", .LicensePart = "00001", .Code = "if (a < b && c) { x = ""<y>""; }" & vbLf & "done();", .Startup = True}
        Dim back As CodeModuleInfo = CompilationHelper.UnCompileCodeModuleInfo(CompilationHelper.CompileCodeModuleInfo(code, New LicenseInfo), New LicenseInfo)
        Assert.Equal({code.Name, code.LicensePart, code.Code, "True"}, {back.Name, back.LicensePart, back.Code, CStr(back.Startup)})
    End Sub

    <Fact>
    Public Sub LicenseTextMustBeALicence()
        ' Plain text, unencrypted LicenseInfo XML and an encrypted string that is not a licence
        ' must all raise an error. ThrowsAny accepts any exception type.
        Assert.ThrowsAny(Of Exception)(Function() CompilationHelper.UnCompileLicenseInfo("not a licence"))
        Assert.ThrowsAny(Of Exception)(Function() CompilationHelper.UnCompileLicenseInfo("<?xml version=""1.0""?><LicenseInfo><Code>1</Code></LicenseInfo>"))
        Assert.ThrowsAny(Of Exception)(Function() CompilationHelper.UnCompileLicenseInfo(InfoHelper.EncryptString("hello")))
    End Sub

End Class
