Imports System.Reflection

''' <summary>Issue 7: the built-in lists reached by name through WebService.HandleBuiltIn, called as the client calls them.</summary>
<Collection("Builtins")>
Public Class ListTests

    Private ReadOnly m_f As Builtins
    ''' <summary>
    ''' Prefix of the answer a session gets once it has been killed:
    ''' KillSessionEndsThatSessionAndNeedsDeleteRights expects GetServerInfo on the deleted session
    ''' to start with this text.
    ''' </summary>
    Private Const Expired As String = "{""Message"":""The connection to the database was lost. Please restart "

    Public Sub New(ByVal f As Builtins)
        m_f = f
    End Sub

    ''' <summary>
    ''' Fetches a page definition by id through the PageFetch query, as the given user, with caching
    ''' on.
    ''' </summary>
    Private Function Page(ByVal id As String, Optional ByVal user As String = "SA") As String
        Return m_f.Query("PageFetch", user, """id_"":""" & id & """,""cache_"":true")
    End Function

    <Fact>
    Public Sub KillSessionEndsThatSessionAndNeedsDeleteRights()
        ' Logs CLERK in on its own so the test holds a second session ID that it can list and then
        ' end.
        Dim victim As String = m_f.Site.Run(AddressOf Installed.Login, "CLERK")
        Assert.Contains("""Name"":""Kill Session"",""Type"":""Delete""", Page("VP$UserSessions"))
        ' The Instance filter scopes the session list. The fixture's own instance shows the
        ' victim, and an unknown instance gives an empty array.
        Assert.Contains(victim, m_f.List("VT$UserSession", "WHERE(Instance=CONST(" & Installed.Instance & "))"))
        Assert.Equal("[]", m_f.List("VT$UserSession", "WHERE(Instance=CONST(elsewhere))"))
        Dim kill As String = Builtins.Rec("VT$UserSession", "AuthID=" & victim, "Username=CLERK")
        ' CLERK is refused the delete that the Kill Session action maps to, so the session has to
        ' survive this step.
        Assert.Contains("You do not have permission to delete from Table VT$UserSession", m_f.Query("RecordDelete", "CLERK", kill))
        ' Before the kill, a call with the victim's session still answers normally with an empty
        ' notification array.
        Assert.Equal("[]", m_f.Query("GetNotifications", "CLERK", "", victim))
        Assert.Equal("true", m_f.Query("RecordDelete", "SA", kill))
        ' After SA deletes the record, the same session ID gets the lost-connection message, so
        ' the delete ended the live session and not just a list row.
        Assert.StartsWith(Expired, m_f.Query("GetServerInfo", "CLERK", "", victim))
        Assert.DoesNotContain(victim, m_f.List("VT$UserSession", ""))
    End Sub

    <Fact>
    Public Sub ResetLoginUnlocksTheUser()
        ' Five failed logins must leave the user's FailedLoginInfo marked as locked.
        Assert.Equal("True", m_f.Site.Run(AddressOf FailFiveTimes, "LOCKED"))
        Assert.Contains("""Name"":""Reset Login"",""Type"":""Delete""", Page("VP$FailedLogins"))
        Dim l As String = m_f.List("VT$FailedLogin", "")
        Assert.Contains("""RecID"":""VT$FailedLogin: LOCKED""", l)
        Assert.Contains("""Name"":""FailedCount"",""Type"":""Integer"",""Value"":5", l)
        ' Deleting the VT$FailedLogin record keyed by username is what Reset Login does, and it
        ' removes the row.
        Assert.Equal("true", m_f.Query("RecordDelete", "SA", Builtins.Rec("VT$FailedLogin", "Username=LOCKED")))
        Assert.DoesNotContain("LOCKED", m_f.List("VT$FailedLogin", ""))
        ' One further failure after the reset must not lock the user again. This shows the count
        ' started over from zero instead of going on from five.
        Assert.Equal("False", m_f.Site.Run(AddressOf FailFiveTimes, "-LOCKED"))
    End Sub

    'Five wrong passwords as Authorize counts them (WebService.InvalidLogin); "-user" counts one and reports the lock.
    Private Shared Function FailFiveTimes(ByVal user As String) As String
        ' A leading "-" switches from five calls to one. It is stripped again before the name is
        ' used.
        Dim once As Boolean = user.StartsWith("-")
        Dim ws As WebService = Installed.Service(Nothing, user.TrimStart("-"c))
        For i As Integer = 1 To If(once, 1, 5)
            Try
                ' InvalidLogin is non-public, so reflection calls it on a WebService built for the
                ' user. Each call is expected to throw the invalid-credentials message, wrapped in
                ' a TargetInvocationException.
                GetType(WebService).GetMethod("InvalidLogin", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(ws, Nothing)
            Catch ex As TargetInvocationException
                Assert.Equal("Your username or password is invalid.", ex.InnerException.Message)
            End Try
        Next
        ' Reads the user's FailedLoginInfo from the collection at index 5 of the application-wide
        ' GLOBALSESSION array, keyed by the bare username, and returns its Locked flag as "True"
        ' or "False".
        Return CType(CType(CType(HttpContext.Current.Application("GLOBALSESSION"), Object())(5), Collection)(user.TrimStart("-"c)), FailedLoginInfo).Locked.ToString()
    End Function

    <Fact>
    Public Sub ReloadExtensionsListsTheExtensionAssemblies()
        Dim dir As String = Path.Combine(m_f.Site.Root, "Extensions")
        Directory.CreateDirectory(dir)
        ' Two copies of test assemblies go under different file names. Extend.Sample.dll is
        ' expected in the list under its assembly name, xunit.abstractions, and Other.dll is
        ' expected to be left out.
        File.Copy(Path.Combine(m_f.Site.Root, "bin", "xunit.abstractions.dll"), Path.Combine(dir, "Extend.Sample.dll"), True)
        File.Copy(Path.Combine(m_f.Site.Root, "bin", "xunit.assert.dll"), Path.Combine(dir, "Other.dll"), True)
        Assert.Contains("""Name"":""Reload Extensions""", Page("VP$Extensions"))
        ' Reload Extensions answers with an empty JSON string.
        Assert.Equal("""""", m_f.RunAction("VP$Extensions", "Reload Extensions"))
        Dim l As String = m_f.List("VT$Extension", "")
        Assert.Contains("""Value"":""xunit.abstractions, Version=", l)
        Assert.DoesNotContain("xunit.assert", l)
    End Sub

    <Fact>
    Public Sub FilesListsTheUploadList()
        Assert.Contains("""SourceID"":""VT$FileInfo""", Page("VP$Files"))
        ' Registering an upload is enough to make the file appear in the list. The Size of 5 comes
        ' from length_, not from uploaded chunks.
        Assert.Contains("""Name"":""notes.txt""", m_f.Query("CreateFileForUpload", "SA", """name_"":""notes.txt"",""length_"":5,""chunkSize_"":5,""mime_"":""text/plain"""))
        Dim l As String = m_f.List("VT$FileInfo", "")
        Assert.Contains("""RecID"":""VT$FileInfo: notes.txt""", l)
        Assert.Contains("""Name"":""Size"",""Type"":""Integer"",""Value"":5", l)
        Assert.Contains("""Value"":""text/plain""", l)
    End Sub

    <Fact>
    Public Sub SkinsFontsIconsAndCustomControlsFromTheWebRoot()
        Dim skins As String = m_f.List("VT$Skin", "")
        Assert.Contains("""RecID"":""VT$Skin: classic""", skins)
        ' The skin rows carry the stylesheet text itself, while skins named with a mobile- prefix
        ' are left out.
        Assert.Contains("background-image: none;", skins)
        Assert.DoesNotContain("mobile-classic", skins)
        Assert.Contains("""Value"":""Sans-Serif""", m_f.List("VT$Font", ""))
        ' FILTER matches with wildcards: *use* finds users1, but a bare "us" matches no icon name
        ' exactly and gives an empty array.
        Assert.Contains("""RecID"":""VT$Icon: users1""", m_f.List("VT$Icon", "WHERE(Name=FILTER(*use*))"))
        Assert.Equal("[]", m_f.List("VT$Icon", "WHERE(Name=FILTER(us))"))
        Dim dir As String = Path.Combine(m_f.Site.Root, "Scripts", "UI", "CustomControls")
        Directory.CreateDirectory(dir)
        File.WriteAllText(Path.Combine(dir, "Report.js"), "")
        ' Control scripts whose names start with MOBILE are written too, so the test can check
        ' they are not listed.
        File.WriteAllText(Path.Combine(dir, "MOBILEWizard.js"), "")
        Dim controls As String = m_f.List("VT$CustomControl", "")
        Assert.Contains("""RecID"":""VT$CustomControl: Report""", controls)
        Assert.DoesNotContain("MOBILEWizard", controls)
    End Sub

    <Fact>
    Public Sub SavingTheInstanceBumpsItsVersion()
        Assert.Contains("""SourceID"":""VT$Instance""", Page("VP$InstanceEditor"))
        Dim before As String = m_f.Site.Run(AddressOf InstanceVersion)
        Dim rec As String = m_f.List("VT$Instance", "")
        ' The list is a one-record JSON array. Dropping its first and last characters leaves the
        ' record object, for example "[{...}]" becomes "{...}". Its title value, "New" followed by
        ' two spaces and "Site", is then renamed.
        rec = rec.Substring(1, rec.Length - 2).Replace("""Value"":""New  Site""", """Value"":""Renamed Site""")
        ' The edited record is sent as both Record and xRecord.
        Assert.Contains("Renamed Site", m_f.Query("RecordModify", "SA", """rec_"":{""Table"":""VT$Instance"",""View"":"""",""Record"":" & rec & ",""xRecord"":" & rec & "}"))
        ' An empty version before the save is expected to become "0". Otherwise it goes up by one,
        ' so "3" turns into "4 Renamed Site".
        Assert.Equal(If(before = "", "0", (CInt(before) + 1).ToString()) & " Renamed Site", m_f.Site.Run(AddressOf InstanceVersion, "title"))
        Assert.Contains("""Value"":""Renamed Site""", m_f.List("VT$Instance", ""))
    End Sub

    Private Shared Function InstanceVersion(ByVal arg As String) As String
        Dim inst As InstanceInfo = ApplicationHelper.LoadInstance(Installed.Instance)
        ' With no argument this gives only the version, which is what the first Site.Run call
        ' passes. "title" adds the site title after a space.
        Return If(arg Is Nothing, inst.Version, inst.Version & " " & inst.SiteTitle)
    End Function

    <Fact>
    Public Sub LicenceViewerShowsTheSessionLicence()
        Assert.Contains("""SourceID"":""VT$License""", Page("VP$LicenseViewer"))
        Assert.Contains("""Name"":""UserCount"",""Type"":""Text"",""Value"":""10""", m_f.List("VT$License", ""))
        Dim parts As String = m_f.List("VT$LicensePartInfo", "")
        ' The licence part list holds both 00002 and 00009, but the developer part list below
        ' holds only 00002.
        Assert.Contains("""RecID"":""VT$LicensePartInfo: 00002""", parts)
        Assert.Contains("""RecID"":""VT$LicensePartInfo: 00009""", parts)
        Dim dev As String = m_f.List("VT$DevLicensePartInfo", "")
        Assert.Contains("""RecID"":""VT$DevLicensePartInfo: 00002""", dev)
        Assert.DoesNotContain("00009", dev)
    End Sub

    <Fact>
    Public Sub RoleCentreTabsAreThoseTheUserMaySelect()
        Dim home As String = Page("VP$RoleCenterPage", "CLERK")
        ' The fixture gives CLERK select rights on Hosts Part only, so Secret Part is missing from
        ' the role centre even though its Sort of 1 puts it first.
        Assert.Contains("""ID"":""Hosts Part""", home)
        Assert.DoesNotContain("Secret Part", home)
        Assert.Contains("""RecID"":""VT$RoleCenter: 1""", m_f.List("VT$RoleCenter", ""))
    End Sub

    <Fact>
    Public Sub ChangeLogReportPivotsTheLogPerRecordAndAction()
        ' Change logging is switched on for Xpress Hosts before the writes, so that the insert and
        ' the modify are both recorded.
        m_f.Insert("Xpress Change Log Setup|Table Name=Xpress Hosts|Track All Fields=true|Track Insert=true|Track Modify=true|Track Delete=true")
        m_f.Site.Run(AddressOf LoggedWrites, m_f.Site.Run(AddressOf Installed.Login, "SA"))
        Dim r As String = m_f.List("VT$ChangeLogReport", "WHERE(TableName=CONST(Xpress Hosts))")
        Assert.Contains("""Name"":""ChangeLogAction"",""Type"":""Text"",""Value"":""INS""", r)
        Assert.Contains("""Name"":""ChangeLogAction"",""Type"":""Text"",""Value"":""MOD""", r)
        Assert.Contains("""Value"":""log.one""", r)
        Assert.Contains("""Value"":""log.two""", r)
        ' Collects every RecID in the report. Requiring them all to be distinct checks that the
        ' pivot gives one row per record and action.
        Dim ids As String() = Text.RegularExpressions.Regex.Matches(r, """RecID"":""[^""]*""").Cast(Of Text.RegularExpressions.Match)().Select(Function(m) m.Value).ToArray()
        Assert.Equal(ids.Length, ids.Distinct().Count())
        ' Without the TableName filter the report is expected to be empty.
        Assert.Equal("[]", m_f.List("VT$ChangeLogReport", ""))
    End Sub

    Private Shared Function LoggedWrites(ByVal sid As String) As String
        Installed.Context()
        Dim a As New AuthInfo With {.SessionID = sid, .Username = "SA", .Instance = Installed.Instance}
        Dim s As New Service()
        s.BeginTransaction(a)
        ' The insert and the modify each run in their own committed transaction, so both reach the
        ' change log as separate actions.
        Dim r As RecordSetInfo = s.RecordInit(a, "Xpress Hosts", "")
        r.SetValue("ID", 70)
        r.SetValue("Host", "log.one")
        s.RecordInsert(a, r, False)
        s.Commit(a)
        s.BeginTransaction(a)
        ' Record and xRecord are each taken from their own RecordSet call for ID 70. They stand
        ' for the new state and the prior state that RecordModify is given.
        Dim m As New RecordSetInfo("Xpress Hosts") With {.Record = s.RecordSet(a, "Xpress Hosts", "WHERE(ID=CONST(70))", False)(0), .xRecord = s.RecordSet(a, "Xpress Hosts", "WHERE(ID=CONST(70))", False)(0)}
        m.SetValue("Host", "log.two")
        s.RecordModify(a, m)
        s.Commit(a)
        Return Nothing
    End Function

    'VirtualTableCollection by class name: the table's definition, and a call with its arguments left out.
    <Fact>
    Public Sub VirtualTableCollectionFetchesAndCallsTheTable()
        Assert.Equal("VT$Columns VT$Columns", m_f.Site.Run(AddressOf ByCollection))
    End Sub

    Private Shared Function ByCollection(ByVal arg As String) As String
        Installed.Context()
        ' The class name "Columns" resolves to the table VT$Columns. TableFetch is called with no
        ' arguments and returns its TableInfo, which gives the expected "VT$Columns VT$Columns".
        Return Virtual.Tables.FetchVirtualTable("Columns").Name & " " & CType(Virtual.Tables.CallVirtualTableMethod("Columns", "TableFetch"), TableInfo).Name
    End Function

    <Fact>
    Public Sub TestPageAnswersTheServerAction()
        ' Test Server answers with a JSON string, while Test answers with an empty one.
        Assert.Equal("""Server Test!""", m_f.RunAction("VP$TestPage", "Test Server"))
        Assert.Equal("""""", m_f.RunAction("VP$TestPage", "Test"))
        Assert.Contains("""RecID"":""VT$TestTable: 2""", m_f.List("VT$TestTable", ""))
    End Sub

End Class
