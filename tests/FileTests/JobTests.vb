''' <summary>Issue 8: file transfer, CSV import, profile image and user layouts through QueryHandler behind the licence check.</summary>
<Collection("Installed")>
Public Class JobTests

    Private ReadOnly m_f As Installed

    Public Sub New(ByVal f As Installed)
        m_f = f
    End Sub

    ''' <summary>
    ''' All queries here run as SA; params is the inner JSON text without braces.
    ''' </summary>
    Private Function Q(ByVal method As String, Optional ByVal params As String = "") As String
        Return m_f.Query(method, "SA", params)
    End Function

    ''' <summary>Uploads text as the client does: a data URL in chunks of 16 characters.</summary>
    Private Sub Upload(ByVal name As String, ByVal mime As String, ByVal text As String)
        ' The data URL is the text the chunks are cut from, so its length, not the file's, is what
        ' CreateFileForUpload gets.
        Dim data As String = "data:" & mime & ";base64," & Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(text))
        Q("CreateFileForUpload", """name_"":""" & name & """,""length_"":" & data.Length & ",""chunkSize_"":16,""mime_"":""" & mime & """")
        ' For example, 40 characters give chunks 0, 1 and 2, the last one holding 8; each chunk
        ' answers with the file name in quotes.
        For i As Integer = 0 To (data.Length - 1) \ 16
            Assert.Equal("""" & name & """", Q("UploadChunk", """name_"":""" & name & """,""chunk_"":" & i & ",""chunkData_"":""" & data.Substring(i * 16, Math.Min(16, data.Length - i * 16)) & """"))
        Next
    End Sub

    Private Function [Get](ByVal path As String) As String()
        Return m_f.Site.Run(AddressOf Handlers.Handle, path).Split({"|"c}, 6)
    End Function

    <Fact>
    Public Sub UploadListDownloadAndServeAFile()
        Dim info As String = Q("CreateFileForUpload", """name_"":""t.csv"",""length_"":40,""chunkSize_"":100000,""mime_"":""text/csv""")
        Assert.Contains("""Name"":""t.csv""", info)
        Assert.Contains("""Length"":40", info)
        Upload("t.csv", "text/csv", "Host" & vbLf & "localhost" & vbLf)
        ' Download chunks are taken from the stored base64 text: chunk 0 at size 6 is characters 0
        ' to 5.
        Assert.Equal("""SG9zdA""", Q("DownloadChunk", """name_"":""t.csv"",""chunk_"":0,""chunkSize_"":6"))
        ' Chunk 1 at size 10 is characters 10 to 19, which is the end of the text.
        Assert.Equal("""NhbGhvc3QK""", Q("DownloadChunk", """name_"":""t.csv"",""chunk_"":1,""chunkSize_"":10"))
        Assert.Contains("t.csv", Q("RecordSet", """table_"":""VT$FileInfo"",""view_"":"""",""reset_"":false,""calcfields_"":[],""groupFilters_"":[],""lookupCols_"":[],""group_"":false"))
        Dim r As String() = [Get]("File/t.csv")
        ' File/ serves the decoded original text as an attachment, with no Location, frame option
        ' or encoding.
        Assert.Equal({"200", "", "", "attachment; filename=t.csv", "", "Host" & vbLf & "localhost" & vbLf}, r)
        r = [Get]("InlineFile/t.csv")
        ' InlineFile serves the same file without a Content-Disposition.
        Assert.Equal({"200", ""}, {r(0), r(3)})
        Assert.Equal("404", [Get]("File/none.csv")(0))
    End Sub

    Private Function Import(ByVal template As Integer, ByVal fill As Boolean, ByVal csv As String) As String
        Upload("i" & template & ".csv", "text/csv", csv)
        ' fillTemplate_ true makes ImportData build the template lines; false imports the rows.
        Return Q("ImportData", """name_"":""i" & template & ".csv"",""importTemplate_"":" & template & ",""fillTemplate_"":" & fill.ToString().ToLower())
    End Function

    Private Function Hosts(ByVal view As String) As String
        Return Q("RecordSet", """table_"":""Xpress Hosts"",""view_"":""" & view & """,""reset_"":false,""calcfields_"":[],""groupFilters_"":[],""lookupCols_"":[],""group_"":false")
    End Function

    <Fact>
    Public Sub ImportFillsTheTemplateThenInserts()
        ' The header has no lines yet, so the first run can fill them from the CSV headings.
        m_f.Insert("Xpress Import Header|ID=81|Import Table=Xpress Hosts|Conflict Resolution=Update")
        Dim csv As String = "ID,Host,Nope" & vbLf & "30,h30.example,x" & vbLf & "31,h31.example,y" & vbLf
        ' The fill run inserts nothing, so every counter is 0 and the second item is an empty
        ' list.
        Assert.Equal("[""\u003cbr/\u003eInserted: 0\u003cbr/\u003eUpdated: 0\u003cbr/\u003eSkipped: 0\u003cbr/\u003eErrored: 0"",""[]""]", Import(81, True, csv))
        Dim lines As String = Q("RecordSet", """table_"":""Xpress Import Line"",""view_"":""WHERE(Header ID=CONST(81))"",""reset_"":false,""calcfields_"":[],""groupFilters_"":[],""lookupCols_"":[],""group_"":false")
        Dim host As Integer = lines.IndexOf("{""Name"":""Import Table"",""Type"":""Text"",""Value"":""Xpress Hosts"",""FriendlyName"":""Import Table"",""Caption"":""Import Table""},{""Name"":""From Field Name"",""Type"":""Text"",""Value"":""Host"",""FriendlyName"":""From Field Name"",""Caption"":""From Field Name""},{""Name"":""To Field Name"",""Type"":""Text"",""Value"":""Host""")
        Dim nope As Integer = lines.IndexOf("""Value"":""Nope"",""FriendlyName"":""From Field Name"",""Caption"":""From Field Name""},{""Name"":""To Field Name"",""Type"":""Text"",""Value"":null")
        Dim id As Integer = lines.IndexOf("""Value"":""ID"",""FriendlyName"":""From Field Name""")
        ' The lines follow the CSV column order ID, Host, Nope; Host maps to Host, while Nope has
        ' a null To Field Name because Xpress Hosts has no such field.
        Assert.True(0 <= id AndAlso id < host AndAlso host < nope, lines)
        ' With the template filled, both rows are inserted.
        Assert.Contains("Inserted: 2\u003cbr/\u003eUpdated: 0", Import(81, False, csv))
        Assert.Contains("h31.example", Hosts("WHERE(ID=CONST(31))"))
    End Sub

    <Fact>
    Public Sub ImportConflictsAreUpdatedDuplicatedOrSkipped()
        Dim lines As String = ""
        ' Each of the three headers matches on Host only, and they differ in Conflict Resolution.
        For Each h As String() In {({"82", "Update"}), ({"83", "Create Duplicate"}), ({"84", "Skip"})}
            lines &= ";Xpress Import Header|ID=" & h(0) & "|Import Table=Xpress Hosts|Conflict Resolution=" & h(1) &
                ";Xpress Import Line|Header ID=" & h(0) & "|Import Table=Xpress Hosts|From Field Name=ID|To Field Name=ID|Record Match=false" &
                ";Xpress Import Line|Header ID=" & h(0) & "|Import Table=Xpress Hosts|From Field Name=Host|To Field Name=Host|Record Match=true"
        Next
        m_f.Insert("Xpress Hosts|ID=40|Host=h40.example" & lines)
        ' Update: ID 40's host matches the existing row, which is updated.
        Assert.Contains("Inserted: 0\u003cbr/\u003eUpdated: 1\u003cbr/\u003eSkipped: 0\u003cbr/\u003eErrored: 0", Import(82, False, "ID,Host" & vbLf & "40,h40.example" & vbLf))
        ' Create Duplicate: ID 50 has the same host and is inserted as a new row.
        Assert.Contains("Inserted: 1\u003cbr/\u003eUpdated: 0\u003cbr/\u003eSkipped: 0\u003cbr/\u003eErrored: 0", Import(83, False, "ID,Host" & vbLf & "50,h40.example" & vbLf))
        ' Skip: row 60 matches on h40 and is skipped, while row 40 matches no host and counts as
        ' errored, since ID 40 is already present.
        Assert.Contains("Inserted: 0\u003cbr/\u003eUpdated: 0\u003cbr/\u003eSkipped: 1\u003cbr/\u003eErrored: 1", Import(84, False, "ID,Host" & vbLf & "60,h40.example" & vbLf & "40,other.example" & vbLf))
        Dim h40 As String = Hosts("WHERE(Host=CONST(h40.example))")
        Assert.Contains("""RecID"":""Xpress Hosts: 40""", h40)
        Assert.Contains("""RecID"":""Xpress Hosts: 50""", h40)
        ' The skipped row was not written, so only IDs 40 and 50 carry that host.
        Assert.DoesNotContain("Xpress Hosts: 60", h40)
    End Sub

    <Fact>
    Public Sub ProfileImageRoundTripAndOnlyImages()
        Const png As String = "iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAADUlEQVR42mP8z8BQDwAEhQGAhKmMIQAAAABJRU5ErkJggg=="
        Q("BeginTransaction")
        ' The saved image is returned as it was sent.
        Assert.Equal("""" & png & """", Q("UpdateProfileImage", """type_"":""image/png"",""img_"":""" & png & """"))
        Q("CommitTransaction")
        Assert.Equal("[""" & png & """,""image/png""]", Q("GetProfileImage", """user_"":""SA"""))
        Assert.Equal("{""Message"":""Image upload failed: Invalid image type.""}", Q("UpdateProfileImage", """type_"":""text/plain"",""img_"":""eA=="""))
        Assert.Equal("[""" & png & """,""image/png""]", Q("GetProfileImage", """user_"":""SA"""))
    End Sub

    <Fact>
    Public Sub IconFromAZipLeavesTheZipClosed()
        Dim zip As String = Path.Combine(m_f.Site.Root, "Images", "Icons.zip")
        ' The zip holds one 3-byte entry under Icons/, which the request for Images\Icons\a.png is
        ' served from.
        Using z As New Ionic.Zip.ZipFile()
            z.AddEntry("Icons/a.png", New Byte() {1, 2, 3})
            z.Save(zip)
        End Using
        Assert.Equal("3", m_f.Site.Run(AddressOf ZipIcon, "a.png"))
        ' Opening with FileShare.None fails while any handle is still open, so this proves the
        ' lookup closed the zip.
        File.Open(zip, FileMode.Open, FileAccess.ReadWrite, FileShare.None).Dispose()
        Assert.Equal("none", m_f.Site.Run(AddressOf ZipIcon, "b.png"))
        ' The same check after a miss shows the zip is also closed when the entry is not found.
        File.Open(zip, FileMode.Open, FileAccess.ReadWrite, FileShare.None).Dispose()
    End Sub

    Private Shared Function ZipIcon(ByVal name As String) As String
        ' The request context is set first, so the helper can read the program's physical paths.
        Handlers.Context()
        Dim data As Byte() = FileCache.GetFileFromZip(HttpRuntime.AppDomainAppPath & "Images\Icons\" & name)
        Return If(data Is Nothing, "none", data.Length.ToString())
    End Function

    <Fact>
    Public Sub UserLayoutsSaveGetDeleteExportImport()
        Dim page As String = """username_"":""SA"",""page_"":""P1"""
        Q("BeginTransaction")
        ' Saving answers "null"; the second save for P1 replaces {a:1}, and Pé tests a non-ASCII
        ' page name through the export and import.
        Assert.Equal("null", Q("SaveUserLayout", page & ",""layout_"":""{a:1}"""))
        Q("SaveUserLayout", page & ",""layout_"":""{a:2}""")
        Q("SaveUserLayout", """username_"":""SA"",""page_"":""P2"",""layout_"":""{b:1}""")
        Q("SaveUserLayout", """username_"":""SA"",""page_"":""Pé"",""layout_"":""{c:1}""")
        Q("CommitTransaction")
        Assert.Equal("""{a:2}""", Q("GetUserLayout", page))
        ' The export answers with a quoted file name, and the quotes are trimmed off.
        Dim name As String = Q("ExportUserLayout", """user_"":""SA""").Trim(""""c)
        Assert.Matches("^UserLayout-\d+\.XML$", name)
        Dim xml As String() = [Get]("File/" & name)
        Assert.Equal("attachment; filename=" & name, xml(3))
        Assert.Contains("<PageName>P1</PageName>", xml(5))
        Q("BeginTransaction")
        Q("DeleteUserLayout", page)
        Q("CommitTransaction")
        ' A deleted layout reads back as an empty string.
        Assert.Equal("""""", Q("GetUserLayout", page))
        ' The exported XML is edited and uploaded again, so the import brings back P1 with the new
        ' value.
        Upload("layout.xml", "text/xml", xml(5).Replace("{a:2}", "{a:3}"))
        Q("BeginTransaction")
        Assert.Equal("null", Q("ImportUserLayout", """user_"":""SA"",""name_"":""layout.xml"""))
        Q("CommitTransaction")
        Assert.Equal("""{a:3}""", Q("GetUserLayout", page))
        Assert.Equal("""{b:1}""", Q("GetUserLayout", """username_"":""SA"",""page_"":""P2"""))
        ' The import also restores the other two pages, including the non-ASCII name.
        Assert.Equal("""{c:1}""", Q("GetUserLayout", """username_"":""SA"",""page_"":""Pé"""))
    End Sub

End Class
