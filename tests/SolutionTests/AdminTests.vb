Imports System.Data.SqlClient

''' <summary>Issue 10: platform update check (B30), licence information (B26), SQL logins (B28).</summary>
<Collection("Solution")>
Public Class AdminTests

    Private ReadOnly m_s As Fixture

    Public Sub New(ByVal s As Fixture)
        m_s = s
    End Sub

    <Fact>
    Public Sub UpdatePromptByVersion()
        ' Platform points URL_PLATFORM at the fixture's listener, so the update check reads
        ' check.txt from Served.
        m_s.F.Site.Run(AddressOf Platform, m_s.Url & "platform/")
        ' The first line carries the version and the rest is taken as release notes.
        m_s.Serve("/platform/check.txt", "version=9.9.9" & vbCrLf & "Fixes")
        ' 9.9.9 is newer than the running platform, so the prompt names it.
        Assert.StartsWith("""A new version is available (9.9.9). Do you wish to update?", m_s.Query("CheckUpdates", ""))
        m_s.Serve("/platform/check.txt", "version=5.24.0" & vbCrLf & "Fixes")
        ' For 5.24.0 no prompt is expected, only an empty JSON string.
        Assert.Equal("""""", m_s.Query("CheckUpdates", ""))
        ' The skip-version check prompts whatever version the file names.
        Assert.StartsWith("""Do you wish to update?", m_s.Query("CheckUpdatesSkipVersion", ""))
    End Sub

    <Fact>
    Public Sub UpdateBacksUpExtractsAndSwapsTheServiceAssemblyLast()
        m_s.F.Site.Run(AddressOf Platform, m_s.Url & "platform/")
        Dim dll As String = Path.Combine(m_s.F.Site.Root, "bin", "Bravovo.Framework.Service.dll")
        Dim ms As New MemoryStream()
        Using z As New Compression.ZipArchive(ms, Compression.ZipArchiveMode.Create, True)
            Using w As New StreamWriter(z.CreateEntry("Pages/UpdateNote.htm").Open())
                w.Write("updated")
            End Using
            ' The zip carries the current service assembly, byte for byte, with a timestamp in
            ' 2001, so the swap shows only through the file's write time.
            Dim e = z.CreateEntry("bin/Bravovo.Framework.Service.dll")
            e.LastWriteTime = New DateTimeOffset(2001, 1, 1, 0, 0, 0, TimeSpan.Zero)
            Using w As Stream = e.Open()
                Dim b As Byte() = File.ReadAllBytes(dll)
                w.Write(b, 0, b.Length)
            End Using
        End Using
        m_s.Served("/platform/Update.zip") = ms.ToArray()
        Dim sid As String = m_s.F.Site.Run(AddressOf Installed.Login, "SA")
        ' GetUpdates downloads Update.zip from Served; an empty JSON string is the expected
        ' success answer.
        Assert.Equal("""""", m_s.F.Query("GetUpdates", "SA", "", sid))
        ' Cached session ids are dropped so that later tests log in again.
        m_s.Forget()
        ' The backup folder must hold Web.config, the extracted page must hold the new text, and
        ' the assembly must carry the 2001 timestamp.
        Assert.True(File.Exists(Path.Combine(m_s.F.Site.Root, "Backup", "Web.config")))
        Assert.Equal("updated", File.ReadAllText(Path.Combine(m_s.F.Site.Root, "Pages", "UpdateNote.htm")))
        Assert.Equal(2001, File.GetLastWriteTimeUtc(dll).Year)
        ' The old sid no longer works after the update.
        Assert.StartsWith("{""Message"":""The connection to the database was lost.", m_s.F.Query("GetServerInfo", "SA", "", sid))
    End Sub

    Private Shared Function Platform(ByVal url As String) As String
        ' Setting writes the value into the service's settings object inside the domain, at run
        ' time.
        Return Fixture.Setting("URL_PLATFORM", url)
    End Function

    <Fact>
    Public Sub LicenceInformationAndARefusedRefreshChangesNothing()
        ' ActiveParts lists an empty pair first, then 00002 System.
        Assert.Equal("[["""",""""],[""00002"",""System""]]", m_s.Query("ActiveParts", ""))
        Assert.Contains("[""00009"",""Small""]", m_s.Query("AllActiveParts", ""))
        Assert.Contains("""ID"":""00009""", m_s.Query("GetUserLicense", ""))
        ' Expects 25 characters of upper-case letters, digits, "+", "/" or "=", wrapped in JSON
        ' quotes.
        Assert.Matches("^""[A-Z0-9+/=]{25}""$", m_s.Query("AuthCode", """instance_"":"""""))
        m_s.Query("BeginTransaction", "")
        Assert.Equal("null", m_s.Query("LicensePassword", """pass_"":""secret"""))
        m_s.Query("CommitTransaction", "")
        ' The listener serves nothing under /license and answers 403, so the refresh is refused:
        ' the part count stays at 2 and no row reaches Xpress License.
        Assert.Equal("2", m_s.F.Site.Run(AddressOf Refresh, m_s.F.Session("SA") & "|" & m_s.Url & "license?x=1"))
        Assert.Equal(0, m_s.Scalar("SessionDb", "SELECT COUNT(*) FROM [Xpress License]"))
    End Sub

    Private Shared Function Refresh(ByVal arg As String) As String
        ' The sid and the licence URL travel as one "|"-separated string, because Site.Run passes
        ' a single argument.
        Dim a As String() = arg.Split("|"c)
        Fixture.Setting("URL_LICENSE", a(1))
        Dim ws As WebService = Installed.Service(a(0), "SA")
        ws.GUIAllowed = True
        ' CheckLicenseUpdate is non-public and is called through reflection.
        Fixture.Priv(ws, "CheckLicenseUpdate")
        Return ws.MyLicense.AvailableParts.AvailableParts.Length.ToString()
    End Function

    <Fact>
    Public Sub LoginCreatedThenPasswordChanged()
        Assert.Equal("null", m_s.Query("CreateUser", """username_"":""appuser"",""password_"":""First.Pass1"""))
        Assert.Equal(1, m_s.Scalar("SessionDb", "SELECT 1", "appuser", "First.Pass1"))
        ' CreateUser for an existing login changes its password: the new one connects and the old
        ' one throws SqlException.
        Assert.Equal("null", m_s.Query("CreateUser", """username_"":""appuser"",""password_"":""Second.Pass2"""))
        Assert.Equal(1, m_s.Scalar("SessionDb", "SELECT 1", "appuser", "Second.Pass2"))
        Assert.Throws(Of SqlException)(Function() m_s.Scalar("SessionDb", "SELECT 1", "appuser", "First.Pass1"))
    End Sub

End Class
