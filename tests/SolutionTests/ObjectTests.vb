''' <summary>Issue 10: objects export, import, merge, split, dependencies, backups (B14, B15).</summary>
<Collection("Solution")>
Public Class ObjectTests

    ''' <summary>
    ''' The shared "Solution" collection fixture, passed in by xUnit when each test class instance
    ''' is built.
    ''' </summary>
    Private ReadOnly m_s As Fixture

    Public Sub New(ByVal s As Fixture)
        m_s = s
    End Sub

    ''' <summary>
    ''' Endpoint replies arrive as JSON text, so a string result is quoted: "\"x.xml\"" becomes
    ''' x.xml. When the reply is not a string, such as null, the assertion fails with the reply
    ''' itself as its message.
    ''' </summary>
    Private Function Str(ByVal json As String) As String
        Assert.True(json.StartsWith(""""), json)
        Return json.Trim(""""c)
    End Function

    Private Function Download(ByVal name As String) As String
        ' Runs Fixture.Download on the site side and returns the contents of the named file, the
        ' second half of each export check below.
        Return m_s.F.Site.Run(AddressOf Fixture.Download, name)
    End Function

    <Fact>
    Public Sub ExportWithAndWithoutSourceAndOneFileAnObject()
        Dim view As String = """view_"":""WHERE(Type=CONST(TABL),Name=FILTER(Xpress Hosts|Xpress Role))"""
        ' With src_ true the export carries the <TableInfo> source of each table; with false it
        ' does not, yet the object names still appear.
        Dim withSrc As String = Download(Str(m_s.Query("ExportObjects", view & ",""src_"":true")))
        Assert.Contains("<TableInfo>", withSrc)
        Assert.Contains("<Name>Xpress Hosts</Name>", withSrc)
        Dim noSrc As String = Download(Str(m_s.Query("ExportObjects", view & ",""src_"":false")))
        Assert.DoesNotContain("<TableInfo>", noSrc)
        Assert.Contains("<Name>Xpress Role</Name>", noSrc)
        ' ExportIndividualObjects answers with an empty JSON string and instead leaves one file
        ' per object, named by type and then name, which FileNames lists.
        Assert.Equal("""""", m_s.Query("ExportIndividualObjects", view & ",""src_"":true"))
        Assert.Equal("TABL Xpress Hosts.XML,TABL Xpress Role.XML", m_s.F.Site.Run(AddressOf Fixture.FileNames))
        Assert.Contains("<TableInfo>", Download("TABL Xpress Role.XML"))
    End Sub

    Private Function UploadExport(ByVal view As String, ByVal name As String) As String
        ' Exports the view with source, then uploads the XML as "name|mime|base64" in UTF-8; the
        ' returned text is the stored name that UploadObjects takes.
        Dim xml As String = Download(Str(m_s.Query("ExportObjects", """view_"":""" & view & """,""src_"":true")))
        Return m_s.F.Site.Run(AddressOf Fixture.Upload, name & "|text/xml|" & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(xml)))
    End Function

    <Fact>
    Public Sub UploadIntoAnotherDatabaseCreatesNewTablesAndSkipsTheSame()
        ' Fixture.Table takes "session|sess|table|columns"; Sol Upload is made on the session
        ' database, so the upload below meets one new table and one already present.
        m_s.F.Site.Run(AddressOf Fixture.Table, m_s.F.Session("SA") & "|sess|Sol Upload|Code,Description")
        Dim name As String = UploadExport("WHERE(Type=CONST(TABL),Name=FILTER(Sol Upload|Xpress Hosts))", "up.xml")
        ' The expected reply is HTML escaped by the JSON writer, <p>Updated: 1
        ' Objects<br/>Skipped: 1 Objects</p>: Sol Upload counts as updated and Xpress Hosts as
        ' skipped.
        Assert.Equal("""\u003cp\u003eUpdated: 1 Objects\u003cbr/\u003eSkipped: 1 Objects\u003c/p\u003e""", m_s.Query("UploadObjects", """name_"":""" & name & """", True))
        ' The upload creates the table with no rows, and the check after it finds its object
        ' registered exactly once in OtherDb.
        Assert.Equal(0, m_s.Scalar("OtherDb", "SELECT COUNT(*) FROM [Sol Upload]"))
        Assert.Equal(1, m_s.Scalar("OtherDb", "SELECT COUNT(*) FROM [Xpress Object] WHERE [Name]='Sol Upload'"))
    End Sub

    <Fact>
    Public Sub UploadOfAPageBeforeAnyPageIsFetched()
        m_s.F.Site.Run(AddressOf NoPageFetched, m_s.F.Session("SA"))
        Dim objs As New ObjectsInfo
        ' The export is built by hand with XmlSerializer rather than fetched, so no page fetch
        ' happens before the upload.
        objs.Objects.Add(New ObjectInfo With {.Type = "PAGE", .Name = "Sol Page", .Version = "00002", .Modified = Now})
        objs.Pages.Add(New PageInfo With {.Name = "Sol Page", .LicensePart = "00002", .Type = "Card"})
        Dim ms As New MemoryStream()
        Dim xs As New Xml.Serialization.XmlSerializer(GetType(ObjectsInfo))
        xs.Serialize(ms, objs)
        Dim name As String = m_s.F.Site.Run(AddressOf Fixture.Upload, "page.xml|text/xml|" & Convert.ToBase64String(ms.ToArray()))
        Assert.Contains("Updated: 1 Objects", m_s.Query("UploadObjects", """name_"":""" & name & """", True))
        Assert.Equal(1, m_s.Scalar("OtherDb", "SELECT COUNT(*) FROM [Xpress Object] WHERE [Type]='PAGE' AND [Name]='Sol Page'"))
    End Sub

    'As after a start: the page cache is made by the first page fetch.
    Private Shared Function NoPageFetched(ByVal sid As String) As String
        ' Clearing the service's page cache leaves it as after a start; the function returns
        ' Nothing because Site.Run expects a result.
        Installed.Service(sid, "SA").GlobalPageCache = Nothing
        Return Nothing
    End Function

    <Fact>
    Public Sub MergeJoinsTheXmlFilesOfAZipAndSplitWritesOneFileAnObject()
        ' The zip holds two exports plus notes.txt, so the merge must still yield both tables with
        ' a non-XML entry present.
        Dim zip As New Ionic.Zip.ZipFile()
        For Each t As String In {"Xpress Hosts", "Xpress Role"}
            ' ASCII is enough here only because both table names are plain ASCII; any other
            ' character would become '?'.
            zip.AddEntry(t & ".xml", Text.Encoding.ASCII.GetBytes(Download(Str(m_s.Query("ExportObjects", """view_"":""WHERE(Type=CONST(TABL),Name=CONST(" & t & "))"",""src_"":true")))))
        Next
        zip.AddEntry("notes.txt", "not an export")
        Dim ms As New MemoryStream()
        zip.Save(ms)
        m_s.F.Site.Run(AddressOf Fixture.Upload, "m.zip|application/zip|" & Convert.ToBase64String(ms.ToArray()))
        Dim merged As String = Download(Str(m_s.Query("MergeObjects", """name_"":""m.zip""")))
        Assert.Contains("<Name>Xpress Hosts</Name>", merged)
        Assert.Contains("<Name>Xpress Role</Name>", merged)
        m_s.F.Site.Run(AddressOf Fixture.Upload, "merged.xml|text/xml|" & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(merged)))
        ' SplitObjects also answers with an empty JSON string and writes the same per-object file
        ' names as ExportIndividualObjects.
        Assert.Equal("""""", m_s.Query("SplitObjects", """name_"":""merged.xml"""))
        Assert.Equal("TABL Xpress Hosts.XML,TABL Xpress Role.XML", m_s.F.Site.Run(AddressOf Fixture.FileNames))
    End Sub

    <Fact>
    Public Sub ExportAndDependenciesKeepNamesBeyondAscii()
        ' Both the table name and one column name hold non-ASCII letters, which must reach the
        ' export and the dependency file unchanged.
        m_s.F.Site.Run(AddressOf Fixture.Table, m_s.F.Session("SA") & "|sess|Sol Café|Code,Désignation")
        Dim view As String = """view_"":""WHERE(Type=CONST(TABL),Name=CONST(Sol Café))"""
        Assert.Contains("<Name>Désignation</Name>", Download(Str(m_s.Query("ExportObjects", view & ",""src_"":true"))))
        ' Dependency lines separate fields with tabs, so a name between two tabs matches a whole
        ' field.
        Assert.Contains(vbTab & "Sol Café" & vbTab, Download(Str(m_s.Query("GetDependencies", view))))
    End Sub

    <Fact>
    Public Sub MergeTakesAnXmlFileEndingInALineBreak()
        Dim zip As New Ionic.Zip.ZipFile()
        ' A CRLF after the end of the XML must not stop the merge from reading the file.
        zip.AddEntry("hosts.xml", Text.Encoding.ASCII.GetBytes(Download(Str(m_s.Query("ExportObjects", """view_"":""WHERE(Type=CONST(TABL),Name=CONST(Xpress Hosts))"",""src_"":true"))) & vbCrLf))
        Dim ms As New MemoryStream()
        zip.Save(ms)
        m_s.F.Site.Run(AddressOf Fixture.Upload, "nl.zip|application/zip|" & Convert.ToBase64String(ms.ToArray()))
        Assert.Contains("<Name>Xpress Hosts</Name>", Download(Str(m_s.Query("MergeObjects", """name_"":""nl.zip"""))))
    End Sub

    <Fact>
    Public Sub DependenciesListTheObject()
        Dim deps As String = Download(Str(m_s.Query("GetDependencies", """view_"":""WHERE(Type=CONST(TABL),Name=CONST(Xpress Hosts))""")))
        Assert.Contains("Xpress Hosts", deps)
    End Sub

    <Fact>
    Public Sub BackupOfAChangedTableExportsAndRollsBack()
        Dim sid As String = m_s.F.Session("SA")
        m_s.F.Site.Run(AddressOf Fixture.Table, sid & "|sess|Sol Backup|Code,Description")
        ' The second call adds Extra, so the backup taken now should hold the definition from
        ' before that change.
        m_s.F.Site.Run(AddressOf Fixture.Table, sid & "|sess|Sol Backup|Code,Description,Extra")
        Dim view As String = """view_"":""WHERE(Type=CONST(TABL),Name=CONST(Sol Backup))"""
        Dim backup As String = Download(Str(m_s.Query("ExportObjectBackup", view & ",""src_"":true")))
        Assert.Contains("<Name>Description</Name>", backup)
        Assert.DoesNotContain("<Name>Extra</Name>", backup)
        ' cache_ false reads the current definition rather than a cached one, so Extra shows
        ' before the rollback and is gone after it.
        Assert.Contains("""Extra""", m_s.Query("TableFetch", """name_"":""Sol Backup"",""cache_"":false"))
        ' RollbackObject replies with JSON null when it succeeds.
        Assert.Equal("null", m_s.Query("RollbackObject", view))
        Assert.DoesNotContain("""Extra""", m_s.Query("TableFetch", """name_"":""Sol Backup"",""cache_"":false"))
    End Sub

End Class
