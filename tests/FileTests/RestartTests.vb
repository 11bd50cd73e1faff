''' <summary>Issue 8: token and short-URL files written by the helpers are loaded by Application_Start of a restarted program; a token logs in once.</summary>
<Collection("Installed")>
Public Class RestartTests

    Private ReadOnly m_f As Installed

    Public Sub New(ByVal f As Installed)
        m_f = f
    End Sub

    Private Shared Function CreateToken(ByVal user As String) As String
        ' The context gives the token helper the physical paths it writes under.
        Handlers.Context()
        Return TokenHelper.CreateToken(user)
    End Function

    <Fact>
    Public Sub TokenAndShortUrlSurviveARestartAndTheTokenIsUsedOnce()
        Dim token As String = m_f.Site.Run(AddressOf CreateToken, "SA")
        ' The short code is the link with the server prefix removed.
        Dim code As String = m_f.Site.Run(AddressOf UrlTests.Shorten, "http://example.test/r").Substring("http://127.0.0.1/".Length)
        Assert.True(File.Exists(Path.Combine(m_f.Site.Root, "Tokens", token)))
        ' A second hosted program with its own root; the files are copied before any request, so
        ' its Application_Start loads them.
        Using site As New Web()
            For Each d As String In {"Instances", "Tokens", "URLS"}
                Directory.CreateDirectory(Path.Combine(site.Root, d))
                For Each f As String In Directory.GetFiles(Path.Combine(m_f.Site.Root, d))
                    File.Copy(f, Path.Combine(site.Root, d, Path.GetFileName(f)))
                Next
            Next
            Dim login As String = "{""auth"":{""Type"":3,""AppSecret"":""" & token & """,""Instance"":""" & Installed.Instance & """,""SessionID"":"""",""Username"":"""",""Password"":"""",""Remember"":false,""ScreenType"":""desktop""}}"
            ' The first login uses the token, and the answer is the licence message of the new
            ' root.
            Assert.Equal("{""Message"":""License file not found. Please contact support""}", site.Query("Authorize", login))
            ' The token file is removed on use, so a second login with it gets "Invalid Request".
            Assert.False(File.Exists(Path.Combine(site.Root, "Tokens", token)))
            Assert.Equal("{""Message"":""Invalid Request""}", site.Query("Authorize", login))
            ' The short URL copied from the first root still redirects with 301 in the restarted
            ' program.
            Assert.Equal({"301", "http://example.test/r"}, site.Run(AddressOf Handlers.Handle, code).Split("|"c).Take(2))
        End Using
    End Sub

End Class
