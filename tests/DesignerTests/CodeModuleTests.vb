''' <summary>Issue 7: code modules (VT$CodeModule, VP$CodeModuleDesigner, SaveSource, CodeModuleFetch, CodeModuleRename) and PageRename.</summary>
<Collection("Installed")>
Public Class CodeModuleTests

    ''' <summary>
    ''' Shared Installed fixture from the "Installed" collection; the tests read its SA session and
    ''' its database through it.
    ''' </summary>
    Private ReadOnly m_f As Installed

    Public Sub New(ByVal f As Installed)
        m_f = f
    End Sub

    ''' <summary>
    ''' Returns the MetaData column of the one object row with that Type and Name, read through the
    ''' fixture's Scalar, so the tests can look for fragments of the saved markup.
    ''' </summary>
    Private Shared Function Meta(ByVal f As Installed, ByVal type As String, ByVal name As String) As String
        Return CStr(f.Scalar("SELECT [MetaData] FROM [Xpress Object] WHERE [Type]='" & type & "' AND [Name]='" & name & "'"))
    End Function

    <Fact>
    Public Sub DesignedModuleIsSavedFetchedMinifiedAndRenamed()
        ' NewModule runs on the fixture's site under the SA session and seeds the CODE object and
        ' the Old Page that the renames below act on.
        Assert.Equal("ok", m_f.Site.Run(AddressOf NewModule, m_f.Session("SA")))
        ' The extra spaces and the line comment let the two fetches differ: the design fetch keeps
        ' "// sums", while the other returns function add(n,t){return n+t}.
        Dim src As String = "function  add ( a, b ) {\n    // sums\n    return a + b;\n}"
        Assert.Equal("true", m_f.Query("SaveSource", "SA", """type_"":""CODE"",""id_"":""Designed Code"",""code_"":[""" & src & """]"))
        Dim rec As String = """rec_"":{""Table"":""VT$CodeModule"",""NewRecord"":false,""Fields"":[{""Name"":""Name"",""Type"":""Text"",""Caption"":"""",""Value"":""Designed Code""}]}"
        Assert.Equal("true", m_f.Query("BeginTransaction", "SA"))
        ' The save action is sent with a record holding only Name and returns an empty JSON
        ' string; it must run inside the open transaction that is committed next.
        Assert.Equal("""""", m_f.Query("PageRunAction", "SA", rec & ",""page_"":{""Name"":""VP$CodeModuleDesigner""},""action_"":{""Name"":""Save Code Module""}"))
        Assert.Equal("true", m_f.Query("CommitTransaction", "SA"))
        Assert.Contains("return a + b;", Meta(m_f, "CODE", "Designed Code"))
        ' NewModule's edit set LicensePart=00002 and Startup=True, and a count of exactly 1 shows
        ' the save kept both on the single row.
        Assert.Equal(1, CInt(m_f.Scalar("SELECT COUNT(*) FROM [Xpress Object] WHERE [Type]='CODE' AND [Name]='Designed Code' AND [Version]='00002' AND [Startup]=1")))
        Assert.Contains("// sums", m_f.Query("CodeModuleFetch", "SA", """name_"":""Designed Code"",""design_"":true"))
        Dim minified As String = m_f.Query("CodeModuleFetch", "SA", """name_"":""Designed Code"",""design_"":false")
        Assert.Contains("""Code"":""function add(n,t){return n+t}""", minified)
        Assert.Equal("true", m_f.Query("BeginTransaction", "SA"))
        ' Both renames share one transaction, and the checks below still find the rows by their
        ' old names, so only the Name inside MetaData changes.
        Assert.Equal("true", m_f.Query("CodeModuleRename", "SA", """code_"":{""Name"":""Renamed Code""},""oldName_"":""Designed Code"""))
        Assert.Equal("true", m_f.Query("PageRename", "SA", """page_"":{""Name"":""Renamed Page""},""oldName_"":""Old Page"""))
        Assert.Equal("true", m_f.Query("CommitTransaction", "SA"))
        Assert.Contains("<Name>Renamed Code</Name>", Meta(m_f, "CODE", "Designed Code"))
        Assert.Contains("return a + b;", Meta(m_f, "CODE", "Designed Code"))
        Assert.Contains("<Name>Renamed Page</Name>", Meta(m_f, "PAGE", "Old Page"))
    End Sub

    <Fact>
    Public Sub UnreadableModuleIsRaisedNotReplacedByABlankOne()
        ' The row is created and then given MetaData that cannot be read, so listing VT$CodeModule
        ' for it must fail instead of returning a blank module.
        m_f.Insert("Xpress Object|Type=CODE|Name=Unreadable Code|Version=00002")
        m_f.Scalar("UPDATE [Xpress Object] SET [MetaData]='unreadable' WHERE [Type]='CODE' AND [Name]='Unreadable Code'")
        Dim l As String = m_f.Query("RecordSet", "SA", """table_"":""VT$CodeModule"",""view_"":""WHERE(Name=CONST(Unreadable Code))"",""reset_"":false,""calcfields_"":[],""groupFilters_"":[],""lookupCols_"":[],""group_"":false")
        ' Error replies arrive as a JSON object that starts with Message.
        Assert.StartsWith("{""Message"":", l)
    End Sub

    ''' <summary>
    ''' Inserts the CODE object and a compiled Card page in one committed transaction, then lists
    ''' the module and changes its licence part and startup flag through Edit.
    ''' </summary>
    Private Shared Function NewModule(ByVal sid As String) As String
        Dim ws As WebService = Installed.Service(sid, "SA")
        ws.BeginTransaction()
        NewObject(ws, "CODE", "Designed Code", "00002")
        Dim page As New PageInfo With {.Name = "Old Page", .Caption = "Old", .LicensePart = "00002", .Type = "Card"}
        DataHelper.InsertObjectBLOB(ws.GetTransaction(), New ObjectInfo With {.Type = "PAGE", .Name = page.Name, .Modified = Now, .MetaData = CompilationHelper.CompilePageInfo(page, ws.MyLicense)}, "00002", "")
        ws.CommitTransaction()
        Const view As String = "WHERE(Name=CONST(Designed Code))"
        ws.RecordModify(Edit(ws, "VT$CodeModule", view, Records(ws, "VT$CodeModule", view)(0), "LicensePart=00002|Startup=True"))
        Return "ok"
    End Function

End Class
