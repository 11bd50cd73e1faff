''' <summary>
''' Exercises DataHelper's shared calls against a new database for each test on the StandIn fixture
''' server. Each database is built with Db.Create, so the table definitions sit in [Xpress Object]
''' as the code under test expects. Each test opens a Session and reads its results back through the
''' same transaction. Only the host test commits, because CheckHost is given a connection string
''' rather than the transaction. The constructor's LoadLanguage must run first, since the expected
''' error texts, such as the missing metadata message, come from the language entries it adds.
''' </summary>
Public Class DataHelperTests
    Implements IClassFixture(Of StandIn)

    Private ReadOnly m_db As StandIn

    Public Sub New(ByVal db_ As StandIn)
        m_db = db_
        ' Adds the error texts that the asserted messages are built from; ids already present are
        ' skipped, so calling it for each test adds nothing twice.
        LoadLanguage()
    End Sub

    <Fact>
    Public Sub CheckHostMatchesOnlyAListedHost()
        ' A new database name for each test keeps the tests from seeing each other's rows.
        Dim cs As String = m_db.ConnectionString(NewName())
        Create(cs, Table("Xpress Hosts", "Host", Col("Host", "Text", 100)))
        Using s As New Session(cs)
            Insert(s, "Xpress Hosts", "Host", "app.example")
            s.Commit()
        End Using
        Assert.True(DataHelper.CheckHost(cs, "app.example"))
        Assert.False(DataHelper.CheckHost(cs, "other.example"))
        ' A value carrying quotes and OR must match no row either.
        Assert.False(DataHelper.CheckHost(cs, "x' OR '1'='1"))
    End Sub

    <Fact>
    Public Sub InsertSessionEventWritesOneRow()
        Dim cs As String = m_db.ConnectionString(NewName())
        Dim entry As ColumnInfo = Col("Entry No", "Integer")
        ' An identity column, so InsertSessionEvent supplies no Entry No.
        entry.Identity = True
        Create(cs, Table("Xpress Session Event", "Entry No", entry, Col("Username", "Text", 50), Col("Event", "Text", 20), Col("Event Date", "Date"),
                         Col("Event Time", "Time"), Col("Instance", "Text", 50), Col("Seats Used", "Integer"), Col("Reason", "Text", 250), Col("Screen Type", "Text", 20)))
        Using s As New Session(cs)
            ' The empty reason passed here is stored as NULL, as the Reason assert shows.
            Assert.True(DataHelper.InsertSessionEvent(s.Trans, "bob", "LOGIN", "main", 3, "", "WEB"))
            Dim rows As List(Of RecordInfo) = DataHelper.FindSet("Xpress Session Event", "", s.Trans, Lic)
            Assert.Single(rows)
            Assert.Equal("bob|LOGIN|main|3|WEB", String.Join("|", {"Username", "Event", "Instance", "Seats Used", "Screen Type"}.Select(Function(c) CStr(rows(0).GetValue(c)))))
            Assert.Equal(Today, CDate(rows(0).GetValue("Event Date")))
            Assert.Null(rows(0).GetValue("Reason"))
        End Using
    End Sub

    <Fact>
    Public Sub UserLayoutInsertSelectUpdateDelete()
        Dim cs As String = m_db.ConnectionString(NewName())
        Create(cs, Table("Xpress User Layout", "Username,Page Name", Col("Username", "Text", 50), Col("Page Name", "Text", 100), Col("Layout", "BigText")))
        Using s As New Session(cs)
            Assert.Equal("", DataHelper.SelectUserLayout(s.Trans, "bob", "Item Card"))
            ' The layout text contains a single quote, which must come back unchanged.
            DataHelper.InsertUserLayout(s.Trans, "{""w"":1,""t"":""bob's""}", "bob", "Item Card")
            Assert.Equal("{""w"":1,""t"":""bob's""}", DataHelper.SelectUserLayout(s.Trans, "bob", "Item Card"))
            ' Lookups use both user and page, so another user on the same page gets the empty
            ' string.
            Assert.Equal("", DataHelper.SelectUserLayout(s.Trans, "ann", "Item Card"))
            DataHelper.UpdateUserLayout(s.Trans, "{""w"":2}", "bob", "Item Card")
            Assert.Equal("{""w"":2}", DataHelper.SelectUserLayout(s.Trans, "bob", "Item Card"))
            DataHelper.DeleteUserLayout(s.Trans, "bob", "Item Card")
            Assert.Equal("", DataHelper.SelectUserLayout(s.Trans, "bob", "Item Card"))
        End Using
    End Sub

    <Fact>
    Public Sub ObjectBlobUpdateKeepsABackup()
        Dim cs As String = m_db.ConnectionString(NewName())
        ' The backup table has the object columns plus Time and Solution Version, and it is keyed
        ' on Type, Name and Modified, so one object can have several backups.
        Create(cs, ObjectTable("Xpress Object Backup", "Type,Name,Modified", Col("Time", "Time"), Col("Solution Version", "Text", 20)),
               Table("Xpress Solution", "Name", Col("Name", "Text", 50), Col("Version", "Text", 20)),
               Table("Xpress Solution Setup", "Name", Col("Name", "Text", 50), Col("Disable Backups", "Boolean")))
        Using s As New Session(cs)
            Dim obj As New ObjectInfo With {.Type = "PAGE", .Name = "Item Card", .Modified = Now, .ID = 7, .MetaData = "<page v='1'/>"}
            Assert.True(DataHelper.InsertObjectBLOB(s.Trans, obj, "00001", "Demo"))
            Assert.Equal("<page v='1'/>", DataHelper.SelectObjectBLOB(s.Trans, "PAGE", "Item Card"))

            ' The update stores the new metadata, and the previous text v='1' is found afterwards
            ' in [Xpress Object Backup].
            Assert.True(DataHelper.UpdateObjectBLOB(s.Trans, "<page v='2'/>", "PAGE", "Item Card", "00002"))
            Assert.Equal("<page v='2'/>", DataHelper.SelectObjectBLOB(s.Trans, "PAGE", "Item Card"))
            Assert.Equal("<page v='1'/>", Find(s, "Xpress Object Backup", "WHERE(Type=CONST(PAGE))", "MetaData"))
            ' Nor are objects of a solution whose setup disables backups.
            Insert(s, "Xpress Solution Setup", "Name", "Off", "Disable Backups", True)
            Assert.True(DataHelper.InsertObjectBLOB(s.Trans, New ObjectInfo With {.Type = "PAGE", .Name = "Item List", .Modified = Now, .MetaData = "<list/>"}, "00001", "Off"))
            Assert.True(DataHelper.UpdateObjectBLOB(s.Trans, "<list v='2'/>", "PAGE", "Item List", "00002"))
            ' Find joins no values, so the empty string means no backup row was written for Item
            ' List.
            Assert.Equal("", Find(s, "Xpress Object Backup", "WHERE(Name=CONST(Item List))", "MetaData"))
            ' Virtual pages and tables are never backed up.
            Assert.False(DataHelper.BackupObjectBLOB(s.Trans, "PAGE", "VP$Item Card"))

            ' Without the final flag a missing object raises the ERR_DBNOMETADATA text filled with
            ' type and name; with True the call returns an empty string instead.
            Dim ex As Exception = Assert.Throws(Of Exception)(Function() DataHelper.SelectObjectBLOB(s.Trans, "PAGE", "None"))
            Assert.Equal("No metadata found for PAGE None.", ex.Message)
            Assert.Equal("", DataHelper.SelectObjectBLOB(s.Trans, "PAGE", "None", True))
        End Using
    End Sub

    <Fact>
    Public Sub GetLicenseReadsTheUserRowOrTheBaseRow()
        Dim cs As String = m_db.ConnectionString(NewName())
        Create(cs, Table("Xpress License", "Name", Col("License", "BigText"), Col("Name", "Text", 30), Col("Date", "Date"), Col("Licensed To", "Text", 50), Col("Password", "Boolean")),
               Table("Xpress User License", "User", Col("User", "Text", 50), Col("License", "Text", 30), Col("Password", "Text", 250)))
        Using s As New Session(cs)
            Dim part As New LicenseInfo With {.Code = "L2", .ClientName = "Client"}
            ' Saving twice under code L2 leaves the second text, since bob's read below returns
            ' user text, not first text.
            Assert.True(DataHelper.SaveLicense(s.Trans, "first text", part))
            Assert.True(DataHelper.SaveLicense(s.Trans, "user text", part))
            Assert.True(DataHelper.SaveLicense(s.Trans, "base text", New LicenseInfo With {.Code = "BASE"}))
            Insert(s, "Xpress User License", "User", "bob", "License", "L2", "Password", "pw")

            Dim pass As String = ""
            ' bob has a user licence row, so with False his licence text comes back and its
            ' password is passed back by reference.
            Assert.Equal("user text", DataHelper.GetLicense(s.Trans, "bob", pass, False))
            Assert.Equal("pw", pass)
            ' With True the base text comes back even for bob, and ann, who has no user row, gets
            ' it with False too.
            Assert.Equal("base text", DataHelper.GetLicense(s.Trans, "bob", pass, True))
            Assert.Equal("base text", DataHelper.GetLicense(s.Trans, "ann", pass, False))
            ' A row whose text is no licence is refused when it is read as one.
            Assert.ThrowsAny(Of Exception)(Function() CompilationHelper.UnCompileLicenseInfo("user text"))
        End Using
    End Sub

End Class
