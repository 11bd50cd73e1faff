''' <summary>Issue 6: jobs by view (RecordModifyAll, RecordDeleteAll, Multiset, RecordSet's options), code modules, messages, Application_End and SOAP over HTTP.</summary>
<Collection("Installed")>
Public Class ViewJobTests

    Private ReadOnly m_f As Installed

    Public Sub New(ByVal f As Installed)
        m_f = f
    End Sub

    ''' <summary>
    ''' Reads a count straight from the database, bypassing the web service, so the tests check what
    ''' the jobs really committed.
    ''' </summary>
    Private Function Rows(ByVal sql As String) As Integer
        Return CInt(m_f.Scalar(sql))
    End Function

    'The record set as the client holds it after RecordInit, with a view.
    Private Shared Function Hosts(ByVal view As String) As String
        ' Builds the rec_ argument as the client holds it: a record set on Xpress Hosts with the
        ' given view and an empty new record of ID and Host. An empty view leaves the set
        ' unfiltered, as the CLERK refusals use it.
        Return """rec_"":{""Table"":""Xpress Hosts"",""View"":""" & view & """,""Record"":{""Table"":""Xpress Hosts"",""NewRecord"":true,""Fields"":[{""Name"":""ID"",""Type"":""Integer"",""Value"":null},{""Name"":""Host"",""Type"":""Text"",""Value"":null}]}}"
    End Function

    <Fact>
    Public Sub ModifyAllAndDeleteAllByView()
        ' One string seeds three rows; records are split by ";", fields by "|", and the first item
        ' names the table.
        m_f.Insert("Xpress Hosts|ID=70|Host=all.a;Xpress Hosts|ID=71|Host=all.b;Xpress Hosts|ID=72|Host=all.c")
        Assert.Equal("true", m_f.Query("BeginTransaction", "SA"))
        ' FILTER(70..71) covers both 70 and 71, so two rows get Host all.modified; CONST(72) below
        ' picks out the third row alone for deletion.
        Assert.Equal("true", m_f.Query("RecordModifyAll", "SA", Hosts("WHERE(ID=FILTER(70..71))") & ",""col_"":""Host"",""value_"":""all.modified"""))
        Assert.Equal("true", m_f.Query("RecordDeleteAll", "SA", Hosts("WHERE(ID=CONST(72))")))
        ' Both jobs run in one explicit transaction and are checked only after the commit, through
        ' direct SQL counts.
        Assert.Equal("true", m_f.Query("CommitTransaction", "SA"))
        Assert.Equal(2, Rows("SELECT COUNT(*) FROM [Xpress Hosts] WHERE [ID] IN (70,71) AND [Host]='all.modified'"))
        Assert.Equal(0, Rows("SELECT COUNT(*) FROM [Xpress Hosts] WHERE [ID]=72"))
        ' CLERK may neither delete from nor modify the table, so each job answers with a Message
        ' object instead of true.
        Assert.Equal("{""Message"":""You do not have permission to delete from Table Xpress Hosts""}", m_f.Query("RecordDeleteAll", "CLERK", Hosts("")))
        Assert.Equal("{""Message"":""You do not have permission to modify Table Xpress Hosts""}", m_f.Query("RecordModifyAll", "CLERK", Hosts("") & ",""col_"":""Host"",""value_"":""x"""))
    End Sub

    <Fact>
    Public Sub MultisetFetchesTableTemplateRecordsAndCount()
        ' Builds one multiset entry whose view picks out record 1; only the flags differ between
        ' the two entries.
        Dim arg As Func(Of String, String) = Function(flags) "{""Table"":""Xpress Hosts"",""View"":""WHERE(ID=CONST(1))"",""Reset"":false,""Calcfields"":[],""GroupFilters"":[],""LookupCols"":[]," & flags & "}"
        ' The first entry asks for the table definition and the record set. The second sets Group
        ' true and fetches neither, so its Obj is expected to be the count of matching records, 1.
        Dim r As String = m_f.Query("Multiset", "SA", """multisetargs_"":[" & arg("""Group"":false,""Fetchtable"":true,""Fetchrecordset"":true") & "," & arg("""Group"":true,""Fetchtable"":false,""Fetchrecordset"":false") & "]")
        Assert.StartsWith("[{""TableInfo"":{""Name"":""Xpress Hosts""", r)
        Assert.Contains("""RecordSetInfo"":{""Table"":""Xpress Hosts""", r)
        Assert.Contains("""Obj"":[{""Table"":""Xpress Hosts"",""RecID"":""Xpress Hosts: 1""", r)
        ' Results keep the order of the arguments, so the grouped entry comes last, with both
        ' infos null.
        Assert.EndsWith(",{""TableInfo"":null,""RecordSetInfo"":null,""Obj"":1}]", r)
    End Sub

    <Fact>
    Public Sub StoredCodeModuleIsFetchedAndRecordSetNarrowsColumnsAndRows()
        m_f.Site.Run(AddressOf AddModule, m_f.Session("SA"))
        ' design_ true returns the stored source unchanged, its line feeds written as \n in the
        ' JSON.
        Assert.Equal("{""Name"":""Test Module"",""LicensePart"":""00002"",""Code"":""function add(first, second) {\n    return first + second;\n}"",""Startup"":false}", m_f.Query("CodeModuleFetch", "SA", """name_"":""Test Module"",""design_"":true"))
        ' design_ false returns a compacted form, with shorter parameter names and no whitespace.
        Assert.Contains("""Code"":""function add(n,t){return n+t}""", m_f.Query("CodeModuleFetch", "SA", """name_"":""Test Module"",""design_"":false"))
        ' Builds RecordSet parameters from a view, calc fields, group filters and lookup columns;
        ' grouping itself stays off.
        Dim opts As Func(Of String, String, String, String, String) = Function(view, calc, group, lookup) """table_"":""Xpress Object"",""view_"":""" & view & """,""reset_"":false,""calcfields_"":[" & calc & "],""groupFilters_"":[" & group & "],""lookupCols_"":[" & lookup & "],""group_"":false"
        ' Filtered by view to CODE rows and with no calc fields, the set includes Version but
        ' leaves the MetaData blob out.
        Dim plain As String = m_f.Query("RecordSet", "SA", opts("WHERE(Type=CONST(CODE))", "", "", ""))
        Assert.Contains("""Name"":""Version""", plain)
        Assert.DoesNotContain("MetaData", plain)
        ' Here the view is empty and the CODE filter comes as a group filter. MetaData is asked
        ' for as a calc field, and the lookup columns narrow the fields to Name and MetaData, so
        ' Version disappears and no row of Xpress Hosts comes back.
        Dim r As String = m_f.Query("RecordSet", "SA", opts("", """MetaData""", "{""Name"":""Type"",""Value"":""CODE""}", """Name"",""MetaData"""))
        Assert.StartsWith("[{""Table"":""Xpress Object"",""RecID"":""Xpress Object: Test Module"",""NewRecord"":false,""Fields"":[{""Name"":""Name""", r)
        Assert.Contains("return first + second;", r)
        Assert.DoesNotContain("""Version""", r)
        Assert.DoesNotContain("Xpress Hosts", r)
    End Sub

    'A code module stored as the designer stores objects (CompileCodeModuleInfo into [Xpress Object]).
    Private Shared Function AddModule(ByVal sid As String) As String
        Dim ws As WebService = Installed.Service(sid, "SA")
        ws.BeginTransaction()
        ' The source uses bare line feeds, which the design fetch must give back as \n.
        Dim code As New CodeModuleInfo With {.Name = "Test Module", .LicensePart = "00002", .Code = "function add(first, second) {" & vbLf & "    return first + second;" & vbLf & "}"}
        DataHelper.InsertObjectBLOB(ws.GetTransaction(), New ObjectInfo With {.Type = "CODE", .Name = code.Name, .Modified = Now, .MetaData = CompilationHelper.CompileCodeModuleInfo(code, ws.MyLicense)}, "00002", "")
        ws.CommitTransaction()
        Return Nothing
    End Function

    <Fact>
    Public Sub LongOperationMessageStatusBarAndApplicationMessage()
        ' A separate session, so the message and the notifications read below belong to it alone.
        Dim sid As String = m_f.Site.Run(AddressOf Installed.Login, "SA")
        ' Progress sets MyMessage on this session's service object inside the domain; GetMessage
        ' then returns that text as a JSON string.
        m_f.Site.Run(AddressOf Progress, sid)
        Assert.Equal("""Processing row: 12""", m_f.Query("GetMessage", "SA", "", sid))
        Assert.Equal("null", m_f.Query("StatusBar", "SA", """msg_"":""Saving"",""color_"":""#FFFFA6""", sid))
        Assert.Equal("null", m_f.Query("ApplicationMessage", "SA", """msg_"":""Done"",""callback_"":""go()"",""title_"":""It's over""", sid))
        Assert.Equal("[[""SA"",""Saving"",""statusbar: true, statuscolor: \u0027#FFFFA6\u0027"",""""],[""SA"",""Done"",""messagebox: true, messagetitle: \u0027It\\\u0027s over\u0027, messagecallback: \u0027go()\u0027"",""""]]", m_f.Query("GetNotifications", "SA", "", sid))
    End Sub

    'What ImportData writes while it runs.
    Private Shared Function Progress(ByVal sid As String) As String
        Installed.Service(sid, "SA").MyMessage = "Processing row: 12"
        Return Nothing
    End Function

    <Fact>
    Public Sub ApplicationEndLogsEverySessionOut()
        ' A second site of its own, so ending its application leaves the shared fixture's site
        ' running.
        Dim w As New Web
        Try
            ' The instance files are copied so the new site connects to the same instances and
            ' database.
            Directory.CreateDirectory(Path.Combine(w.Root, "Instances"))
            For Each f As String In Directory.GetFiles(Path.Combine(m_f.Site.Root, "Instances"))
                File.Copy(f, Path.Combine(w.Root, "Instances", Path.GetFileName(f)))
            Next
            ' The first request starts the new application before anyone logs in.
            w.Send("GET", "")
            w.Run(AddressOf Installed.Login, "SA")
            Dim clerk As String = w.Run(AddressOf Installed.Login, "CLERK")
            'The stand-in's sessions share one transaction scope: CLERK's open login transaction, rolled back when
            'Application_End closes it, would take SA's committed logout row with it.
            Assert.Equal("true", w.Query("CommitTransaction", "{""auth"":" & Installed.Auth(clerk, "CLERK") & "}"))
            ' EndApplication triggers Application_End, which is expected to log each session out
            ' with the reason Platform Reset.
            w.Run(AddressOf EndApplication)
        Finally
            ' Dispose sits in Finally, so the domain is unloaded even when an assertion fails.
            w.Dispose()
        End Try
        ' The logouts are counted afterwards in the shared database: one row each for SA and
        ' CLERK.
        Assert.Equal(2, Rows("SELECT COUNT(*) FROM [Xpress Session Event] WHERE [Event]='Logout' AND [Reason]='Platform Reset' AND [Username] IN ('SA','CLERK')"))
    End Sub

    'What Mono's HttpRuntime does when the application is recycled, before the domain unloads (Web.Dispose unloads it).
    Private Shared Function EndApplication(ByVal s As String) As String
        ' Reflection reaches a non-public static Dispose on an internal System.Web type and
        ' invokes it with no arguments.
        GetType(HttpRuntime).Assembly.GetType("System.Web.HttpApplicationFactory").GetMethod("Dispose", Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic).Invoke(Nothing, Nothing)
        Return Nothing
    End Function

    <Fact>
    Public Sub SoapResultsSerialiseOverHttp()
        ' The auth element is passed as the first body parameter, in the same order as in the JSON
        ' calls.
        Dim auth As String = "<auth_><SessionID>" & m_f.Session("SA") & "</SessionID><Username>SA</Username><Instance>" & Installed.Instance & "</Instance><Type>0</Type></auth_>"
        ' call_ posts a SOAP 1.1 envelope to Service.asmx, with the method as the body element and
        ' the quoted action URI as the last argument. It returns the status code and the body
        ' text.
        Dim call_ As Func(Of String, String, String()) = Function(m, args) m_f.Site.Send("POST", "Service.asmx", "", "<soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body><" & m & " xmlns=""http://www.services.example/"">" & auth & args & "</" & m & "></soap:Body></soap:Envelope>", Nothing, "text/xml; charset=utf-8", """http://www.services.example/" & m & """")
        Dim r As String() = call_("RecordSet", "<table_>Xpress User</table_><view_>WHERE(Username=CONST(SA))</view_><reset_>false</reset_>")
        Assert.Equal("200", r(0))
        ' Field values carry an xsi:type, so strings and booleans serialise as their own XML
        ' types.
        Assert.Contains("<RecordInfo><Table>Xpress User</Table><RecID>Xpress User: SA</RecID><NewRecord>false</NewRecord><Fields><anyType xsi:type=""RecordFieldInfo""><Name>Username</Name><Type>Code</Type><Value xsi:type=""xsd:string"">SA</Value>", r(1))
        Assert.Contains("<Value xsi:type=""xsd:boolean"">true</Value>", r(1))
        ' An image field with no value has no Value element, only its name, type and caption.
        Assert.Contains("<anyType xsi:type=""RecordFieldInfo""><Name>User Image</Name><Type>Image</Type><Caption>User Image</Caption></anyType>", r(1))
        r = call_("RecordInit", "<name_>Xpress User</name_><view_></view_>")
        Assert.Equal("200", r(0))
        ' A new record has an empty RecID and NewRecord true, and the table's key list names
        ' Username.
        Assert.Contains("<Record><Table>Xpress User</Table><RecID /><NewRecord>true</NewRecord><Fields><anyType xsi:type=""RecordFieldInfo""><Name>Username</Name><Type>Code</Type><Caption>Username</Caption></anyType>", r(1))
        Assert.Contains("<Keys><string>Username</string></Keys>", r(1))
    End Sub

End Class
