''' <summary>Issue 6: session jobs, definitions and QueryHandler's gate.</summary>
<Collection("Installed")>
Public Class SessionJobTests

    Private ReadOnly m_f As Installed
    ''' <summary>
    ''' Only the opening of the error JSON is kept, so StartsWith matches whatever advice follows
    ''' the word "restart".
    ''' </summary>
    Private Const Expired As String = "{""Message"":""The connection to the database was lost. Please restart "

    Public Sub New(ByVal f As Installed)
        m_f = f
    End Sub

    <Fact>
    Public Sub DefinitionsAndCache()
        ' With cache_ true the definition is held in the cache; ClearCache then drops it by the
        ' same table name, and the test expects the literal JSON null back.
        Dim t As String = m_f.Query("TableFetch", "SA", """name_"":""Xpress Hosts"",""cache_"":true")
        Assert.Contains("""Name"":""Xpress Hosts""", t)
        Assert.Contains("""Host""", t)
        Assert.Equal("null", m_f.Query("ClearCache", "SA", """id_"":""Xpress Hosts"""))
        ' Only the shape of the answer is checked: LoadMainMenu must return a JSON array.
        Assert.StartsWith("[", m_f.Query("LoadMainMenu", "SA"))
    End Sub

    <Fact>
    Public Sub PageFetchChecksTheLicenceParts()
        ' AddPages runs inside the site's application domain with SA's session id, so both pages
        ' exist before PageFetch; cache_ false makes each fetch read the stored row rather than a
        ' cached copy.
        m_f.Site.Run(AddressOf AddPages, m_f.Session("SA"))
        Assert.Contains("""Name"":""Licensed Page""", m_f.Query("PageFetch", "SA", """id_"":""Licensed Page"",""cache_"":false"))
        ' Small Page is stored under part 00009, which allows no pages, so this fetch answers with
        ' the licence-count message instead of the definition.
        Assert.Contains("The number of", m_f.Query("PageFetch", "SA", """id_"":""Small Page"",""cache_"":false"))
    End Sub

    'Two pages stored as the designer stores objects: one under part 00002, one under 00009 which allows no pages.
    Private Shared Function AddPages(ByVal sid As String) As String
        ' Both pages are inserted inside one transaction, committed once after the loop.
        Dim ws As WebService = Installed.Service(sid, "SA")
        ws.BeginTransaction()
        For Each p As String() In {New String() {"Licensed Page", "00002"}, New String() {"Small Page", "00009"}}
            Dim page As New PageInfo With {.Name = p(0), .LicensePart = p(1), .Type = "Card"}
            ' Each definition is compiled against the session's licence and stored as a PAGE
            ' object row under its own part; the last argument is empty here, whereas
            ' AddLookupTable passes "System".
            DataHelper.InsertObjectBLOB(ws.GetTransaction(), New ObjectInfo With {.Type = "PAGE", .Name = p(0), .Modified = Now, .MetaData = CompilationHelper.CompilePageInfo(page, ws.MyLicense)}, p(1), "")
        Next
        ws.CommitTransaction()
        ' Site.Run needs a String result; the caller ignores it, so Nothing is enough.
        Return Nothing
    End Function

    <Fact>
    Public Sub TableFetchBlanksALookupPageOnlyInTheAnswerOfAUserWhoMayNotOpenIt()
        m_f.Site.Run(AddressOf AddLookupTable, m_f.Session("SA"))
        Dim fetch As String = """name_"":""Lookup Table"",""cache_"":true"
        ' The third fetch, again as SA and with the cache on, shows that blanking the page in
        ' CLERK's answer did not change the cached definition SA gets.
        Assert.Contains("""LookupAdvanced"":""Lookup Page""", m_f.Query("TableFetch", "SA", fetch))
        Assert.DoesNotContain("Lookup Page", m_f.Query("TableFetch", "CLERK", fetch))
        Assert.Contains("""LookupAdvanced"":""Lookup Page""", m_f.Query("TableFetch", "SA", fetch))
    End Sub

    'A page of the enabled System solution, and a table whose column has it as its advanced lookup page.
    Private Shared Function AddLookupTable(ByVal sid As String) As String
        Dim ws As WebService = Installed.Service(sid, "SA")
        Dim tbl As New TableInfo With {.Name = "Lookup Table", .LicensePart = "00002"}
        tbl.AddColumn(New ColumnInfo With {.Name = "Code", .Type = "Code", .Size = 20, .LookupAdvanced = "Lookup Page"})
        Dim page As New PageInfo With {.Name = "Lookup Page", .LicensePart = "00002", .Type = "Card"}
        ws.BeginTransaction()
        ' The page goes in before the table whose column names it, and both rows are committed
        ' together.
        DataHelper.InsertObjectBLOB(ws.GetTransaction(), New ObjectInfo With {.Type = "PAGE", .Name = page.Name, .Modified = Now, .MetaData = CompilationHelper.CompilePageInfo(page, ws.MyLicense)}, "00002", "System")
        DataHelper.InsertObjectBLOB(ws.GetTransaction(), New ObjectInfo With {.Type = "TABL", .Name = tbl.Name, .Modified = Now, .MetaData = CompilationHelper.CompileTableInfo(tbl, ws.MyLicense)}, "00002", "")
        ws.CommitTransaction()
        Return Nothing
    End Function

    <Fact>
    Public Sub NotificationReachesTheOtherUser()
        ' CLERK gets a live session before the notification is sent to it.
        m_f.Session("CLERK")
        Assert.Equal("null", m_f.Query("SendNotification", "SA", """user_"":""CLERK"",""message_"":""hi"",""options_"":"""",""skipUser_"":false,""sendFromCurrent_"":true"))
        Dim info As String = m_f.Query("GetServerInfo", "CLERK")
        ' The entry lists recipient, message, options and sender; once GetServerInfo has returned
        ' it, GetNotifications is expected to have nothing left.
        Assert.Contains("[[""CLERK"",""hi"","""",""SA""]]", info)
        Assert.Equal("[]", m_f.Query("GetNotifications", "CLERK"))
    End Sub

    <Fact>
    Public Sub DisconnectEndsTheSession()
        ' A session of its own from Installed.Login, passed to every query below, so the
        ' disconnect ends only this one.
        Dim sid As String = m_f.Site.Run(AddressOf Installed.Login, "SA")
        Assert.Equal("null", m_f.Query("Logout", "SA", "", sid))
        Assert.Equal("null", m_f.Query("Disconnect", "SA", """clearcookie_"":true", sid))
        ' The same sid is refused after Disconnect.
        Assert.StartsWith(Expired, m_f.Query("GetServerInfo", "SA", "", sid))
    End Sub

    <Fact>
    Public Sub MaintenanceModeKeepsNonOwnersOut()
        ' A raw Authorize body for CLERK with a throwaway password; only the refusal message is
        ' compared.
        Dim login As String = "{""auth"":{""Username"":""CLERK"",""Password"":""x"",""SessionID"":"""",""Instance"":""" & Installed.Instance & """,""Type"":0,""Remember"":false,""AppSecret"":"""",""ScreenType"":""desktop""}}"
        ' time_ is a JSON date in the \/Date(n)\/ form, here with n = 0.
        Assert.Equal("null", m_f.Query("StartMaintenanceMode", "SA", """msg_"":""Back soon"",""time_"":""\/Date(0)\/"""))
        Try
            Assert.Equal("{""Message"":""Back soon""}", m_f.Site.Query("Authorize", login))
        Finally
            Assert.Equal("null", m_f.Query("EndMaintenanceMode", "SA"))
        End Try
        ' With maintenance over, Authorize gets past the maintenance check and stops at the
        ' licence check instead.
        Assert.Equal("{""Message"":""License file not found. Please contact support""}", m_f.Site.Query("Authorize", login))
    End Sub

    <Fact>
    Public Sub GateRefusesWrongHostWrongAgentMissingParameterAndUnknownMethod()
        Dim sid As String = m_f.Session("SA")
        Dim auth As String = "{""auth"":" & Installed.Auth(sid, "SA")
        ' A valid SA auth, but the third argument names a host other than the site's, and the gate
        ' refuses it.
        Assert.Equal("{""Message"":""Invalid Request""}", m_f.Site.Query("GetServerInfo", auth & "}", "http://elsewhere.example/"))
        ' SA's session id presented under the username CLERK gets the same refusal.
        Assert.Equal("{""Message"":""Invalid Request""}", m_f.Site.Query("GetServerInfo", "{""auth"":" & Installed.Auth(sid, "CLERK") & "}"))
        ' RecordGet sent without filters_ answers with an error that names the missing parameter.
        Assert.Contains("filters_", m_f.Site.Query("RecordGet", auth & ",""table_"":""Xpress Hosts""}"))
        'No method of that name: GetArgs reads the parameters of Nothing (Mono's message has no full stop).
        Assert.Equal("{""Message"":""Object reference not set to an instance of an object""}", m_f.Site.Query("NoSuchMethod", auth & "}"))
    End Sub

End Class
