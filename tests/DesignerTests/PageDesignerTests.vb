''' <summary>Issue 7: the page designer and customizer (VT$Page, VT$PageFields, VT$PageActions, VT$PageTabs, VP$PageDesigner…).</summary>
<Collection("Installed")>
Public Class PageDesignerTests

    Private ReadOnly m_f As Installed

    Public Sub New(ByVal f As Installed)
        m_f = f
    End Sub

    ''' <summary>
    ''' View shared by the field, action and tab tables, which tie their rows to the owning page
    ''' through PageName.
    ''' </summary>
    Private Const Pg As String = "WHERE(PageName=CONST(Designed Page))"

    Private Shared Function Meta(ByVal f As Installed, ByVal type As String, ByVal name As String) As String
        Return CStr(f.Scalar("SELECT [MetaData] FROM [Xpress Object] WHERE [Type]='" & type & "' AND [Name]='" & name & "'"))
    End Function

    <Fact>
    Public Sub DesignedPageIsSavedWithItsFieldsActionsAndTabs()
        ' DesignPage fills the virtual page tables in the SA session; the save action below then
        ' writes them into the stored PAGE object.
        Assert.Equal("ok", m_f.Site.Run(AddressOf DesignPage, m_f.Session("SA")))
        ' The record carries only Name, yet the saved markup has the caption, fields, actions and
        ' tabs, so the save reads them from the virtual tables filled earlier.
        Dim save As String = """rec_"":{""Table"":""VT$Page"",""NewRecord"":false,""Fields"":[{""Name"":""Name"",""Type"":""Text"",""Caption"":"""",""Value"":""Designed Page""}]},""page_"":{""Name"":""VP$PageDesigner""},""action_"":{""Name"":""Save Page""}"
        Assert.Equal("true", m_f.Query("BeginTransaction", "SA"))
        Assert.Equal("""""", m_f.Query("PageRunAction", "SA", save))
        Assert.Equal("true", m_f.Query("CommitTransaction", "SA"))
        Dim meta As String = PageDesignerTests.Meta(m_f, "PAGE", "Designed Page")
        Assert.Contains("<Caption>Designed</Caption>", meta)
        ' Host was inserted after ID and then moved to the start, so its name must come before ID
        ' in the markup.
        Assert.True(meta.IndexOf("<Name>Host</Name>") < meta.IndexOf("<Name>ID</Name>"))
        ' Second was inserted after First and then moved up.
        Assert.True(meta.IndexOf("<Name>Second</Name>") < meta.IndexOf("<Name>First</Name>"))
        Assert.Contains("<Name>Hosts Tab</Name>", meta)
        Assert.Contains("<ActionCode>return 1;</ActionCode>", meta)
        ' Spare was inserted and deleted before the save, so it must not reach the stored
        ' definition.
        Assert.DoesNotContain("<Name>Spare</Name>", meta)
        Assert.Contains("""Name"":""Second""", m_f.Query("PageFetch", "SA", """id_"":""Designed Page"",""cache_"":false"))
    End Sub

    ''' <summary>
    ''' Only creating the object row needs a transaction; the page, field, action and tab edits
    ''' after it are sent without one.
    ''' </summary>
    Private Shared Function DesignPage(ByVal sid As String) As String
        Dim ws As WebService = Installed.Service(sid, "SA")
        ws.BeginTransaction()
        NewObject(ws, "PAGE", "Designed Page", "00002")
        ws.CommitTransaction()
        Records(ws, "VT$Page", "WHERE(Name=CONST(Designed Page))")
        ws.RecordModify(Rec(ws, "VT$Page", "WHERE(Name=CONST(Designed Page))", "Name=Designed Page|Caption=Designed|SourceID=Xpress Hosts|LicensePart=00002|Type=List|InsertAllowed=True|DeleteAllowed=False|OnOpen=False|OnClose=False"))
        ws.RecordInsert(Rec(ws, "VT$PageFields", Pg, "Name=ID|Caption=ID|Type=Integer"), False)
        ws.RecordInsert(Rec(ws, "VT$PageFields", Pg, "Name=Host|Caption=Host|Type=Text"), False)
        ws.RecordInsert(Rec(ws, "VT$PageActions", Pg, "Name=First|Type=Custom Action|ActionCode=return 1;"), False)
        ws.RecordInsert(Rec(ws, "VT$PageActions", Pg, "Name=Second|Type=Custom Action"), False)
        ws.RecordInsert(Rec(ws, "VT$PageTabs", Pg, "Name=Hosts Tab"), False)
        ' Move to Start runs on the Host field record, taken as the only match of its view.
        Run(ws, "VP$PageFieldsDesigner", "Move to Start", Records(ws, "VT$PageFields", "WHERE(PageName=CONST(Designed Page),Name=CONST(Host))")(0))
        ws.RecordInsert(Rec(ws, "VT$PageFields", Pg, "Name=Spare|Caption=Spare|Type=Text"), False)
        Dim spare As RecordSetInfo = Rec(ws, "VT$PageFields", "WHERE(PageName=CONST(Designed Page),Name=CONST(Spare))", "")
        ' The delete is built from RecordInit, not from a listed record, so NewRecord is cleared
        ' to make it count as an existing row; only the view names Spare.
        spare.Record.NewRecord = False
        ws.RecordDelete(spare)
        ' Second is picked by name from the listed actions, because Move Up changes the order of
        ' that list.
        Run(ws, "VP$PageActionsDesigner", "Move Up", Records(ws, "VT$PageActions", Pg).First(Function(r) r.GetValue("Name") = "Second"))
        Return "ok"
    End Function

    <Fact>
    Public Sub CustomizerSavesWithoutDeveloperPartOthersAreRefused()
        Dim sa As String = m_f.Session("SA")
        m_f.Site.Run(AddressOf AddCustomizer, sa)
        ' CUST logs in with a licence in which every part has Developer set to false.
        Dim sid As String = m_f.Site.Run(AddressOf LoginWithoutDeveloper, "CUST")
        ' Each of the three refused calls in Customize adds the same message, and the messages are
        ' joined with bars.
        Assert.Equal(NoDev & "|" & NoDev & "|" & NoDev, m_f.Site.Run(AddressOf Customize, sid))
        Assert.Contains("<Caption>Customized</Caption>", Meta(m_f, "PAGE", "Custom Page"))
    End Sub

    Private Const NoDev As String = "You are not authorized to develop this solution."

    ''' <summary>
    ''' Stores a compiled Card page for CUST, then creates the user, its role and security role, and
    ''' security lines granting all four rights on VT$Page, VT$Table and Xpress Object.
    ''' </summary>
    Private Shared Function AddCustomizer(ByVal sid As String) As String
        Dim ws As WebService = Installed.Service(sid, "SA")
        ws.BeginTransaction()
        Dim page As New PageInfo With {.Name = "Custom Page", .Caption = "Custom", .LicensePart = "00002", .Type = "Card", .SourceID = "Xpress Hosts"}
        DataHelper.InsertObjectBLOB(ws.GetTransaction(), New ObjectInfo With {.Type = "PAGE", .Name = page.Name, .Modified = Now, .MetaData = CompilationHelper.CompilePageInfo(page, ws.MyLicense)}, "00002", "")
        ws.CommitTransaction()
        ' Each record in the InsertAs text ends with a semicolon; the last line has it trimmed, so
        ' the text carries no trailing separator.
        Dim line As String = "|AllowSelect=true|AllowInsert=true|AllowModify=true|AllowDelete=true;"
        ' The text before # is the session under which the rows are inserted.
        Return Installed.InsertAs(sid & "#Xpress User|Username=CUST|Full Name=Customizer|Enabled=true|Login Type=Login|Password=x;" &
            "Xpress User Role|Username=CUST|Role=CUSTOMIZER;Xpress User Security Role|Username=CUST|Role=CUSTSEC;" &
            "Xpress Security Line|Role=CUSTSEC|ObjectType=TABL|ObjectName=VT$Page" & line &
            "Xpress Security Line|Role=CUSTSEC|ObjectType=TABL|ObjectName=VT$Table" & line &
            "Xpress Security Line|Role=CUSTSEC|ObjectType=TABL|ObjectName=Xpress Object" & line.TrimEnd(";"c))
    End Function

    'The developer check refuses VT$Page without the customizer view, VT$Table and a new object; the customizer view edits and saves.
    Private Shared Function Customize(ByVal sid As String) As String
        Dim ws As WebService = Installed.Service(sid, "CUST")
        Dim refused As New List(Of String)
        ' Each attempt has its own Try, so one refusal does not skip the next, and the messages
        ' keep the order of the attempts.
        For Each a As Action In {Sub() Records(ws, "VT$Page", "WHERE(Name=CONST(Custom Page))"), Sub() Records(ws, "VT$Table", "WHERE(Name=CONST(Xpress Hosts))"), Sub() NewObject(ws, "PAGE", "Not Mine", "00002")}
            Try
                a()
            Catch ex As Exception
                refused.Add(ex.Message)
            End Try
        Next
        ' Adding Customizer=CONST(True) to the view is what lets this user without developer
        ' rights list VT$Page.
        Const view As String = "WHERE(Name=CONST(Custom Page),Customizer=CONST(True))"
        Dim r As RecordInfo = Records(ws, "VT$Page", view)(0)
        ' The caption is changed outside a transaction; only the save action runs inside one, on
        ' the record r as it was listed before the edit.
        ws.RecordModify(Edit(ws, "VT$Page", view, r, "Caption=Customized"))
        ws.BeginTransaction()
        Run(ws, "VP$PageDesignerCustomizer", "Save Page", r)
        ws.CommitTransaction()
        Return String.Join("|", refused)
    End Function

End Class
