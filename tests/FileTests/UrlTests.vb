Imports System.Reflection

''' <summary>Issue 8: URLHandler (home, instance shell, numbered pages, static files, short URLs) through the hosted web root.</summary>
<Collection("Installed")>
Public Class UrlTests

    Private ReadOnly m_f As Installed
    ''' <summary>
    ''' The start of the instance shell script, which the home and instance tests look for.
    ''' </summary>
    Private ReadOnly m_shell As String = "var PAGEPARAMS = ""ver=5.24.0&instance=" & Installed.Instance & "&updates=False&title="

    Public Sub New(ByVal f As Installed)
        m_f = f
    End Sub

    Private Function [Get](ByVal path As String, Optional ByVal query As String = "") As String()
        ' Send goes through the whole request pipeline and gives the status and body at 0 and 1.
        Return m_f.Site.Send("GET", path, query)
    End Function

    Private Function Handle(ByVal path As String, Optional ByVal query As String = "") As String()
        ' Handlers.Handle also returns the headers, with the body at index 5.
        Return m_f.Site.Run(AddressOf Handlers.Handle, path & "|" & query).Split({"|"c}, 6)
    End Function

    Private Shared Function SetDefaultInstance(ByVal value As String) As String
        ' Sets DEFAULT_INSTANCE on the settings object by reflection inside the hosted domain.
        GetType(WebService).Assembly.GetType("Bravovo.Framework.Service.My.MySettings").GetProperty("Default", BindingFlags.Static Or BindingFlags.Public).GetValue(Nothing)("DEFAULT_INSTANCE") = value
        Return Nothing
    End Function

    <Fact>
    Public Sub HomeListsInstancesThenIndexThenDefaultInstanceFirst()
        ' With no Index.htm and no default instance, the home page lists the instances as links.
        Assert.Contains("<a href='http://127.0.0.1/" & Installed.Instance & "'>", [Get]("")(1))
        Dim index As String = Path.Combine(m_f.Site.Root, "Pages", "Index.htm")
        File.WriteAllText(index, "<p>own index %SERVERADDRESS%</p>")
        Try
            Assert.Equal("<p>own index http://127.0.0.1/</p>", [Get]("")(1))
            m_f.Site.Run(AddressOf SetDefaultInstance, Installed.Instance)
            ' A default instance takes precedence over Index.htm, and the home page becomes its
            ' shell.
            Assert.Contains(m_shell, [Get]("")(1))
        Finally
            ' Both changes are undone in Finally so the shared site is back to its first state for
            ' other tests.
            m_f.Site.Run(AddressOf SetDefaultInstance, "")
            File.Delete(index)
        End Try
    End Sub

    <Fact>
    Public Sub InstanceShellCarriesItsParameters()
        Dim r As String() = Handle(Installed.Instance, "pageid=VP$X&recid=5&foo=bar&debug=true&user=CLERK")
        Assert.Equal("200", r(0))
        Assert.Equal("DENY", r(2))
        Assert.Contains(m_shell, r(5))
        ' recid becomes rid, foo is dropped, and debug moves after user; ORGPARAMS keeps the other
        ' parameters in their sent order.
        Assert.Contains("&pageid=VP$X&rid=5&user=CLERK&debug=true"", ORGPARAMS = ""pageid=VP$X&recid=5&debug=true&user=CLERK"", INSTANCE = ""sess"", MINIFY = true;", r(5))
        r = Handle(Installed.Instance, "frame=true")
        ' X-Frame-Options is DENY unless frame=true is given.
        Assert.Equal("", r(2))
        Assert.Contains("&frame=true"", ORGPARAMS = ""frame=true""", r(5))
        Assert.Contains("f/Bravovo.js?t=js&min=true&instance=sess&mobile=true", [Get](Installed.Instance, "mobile=true")(1))
    End Sub

    <Fact>
    Public Sub UnknownNamesAndFilesAreNotFound()
        Assert.Equal("404", [Get]("nosuch")(0))
        Assert.Equal("404", [Get](Installed.Instance, "frame=maybe")(0))
        Assert.Equal("404", [Get](Installed.Instance & ".htm")(0))
        Assert.Equal("404", [Get]("Images/nosuch.png")(0))
        Assert.Equal("404", [Get]("Other/Logo.png")(0))
        Assert.Equal("404", [Get]("Pages/9999")(0))
    End Sub

    <Fact>
    Public Sub NumberedPages()
        Dim r As String() = [Get]("Pages/666")
        Assert.Equal("200", r(0))
        Assert.Contains("<form id='bfi'", r(1))
        ' Pages/2 is a cache manifest headed with the instance.
        Assert.StartsWith("CACHE MANIFEST" & vbLf & "# sess ", [Get]("Pages/2", "instance=sess")(1))
        Assert.Equal("404", [Get]("Pages/1342")(0))
    End Sub

    <Fact>
    Public Sub StaticFilesAndManifestParameters()
        Assert.Equal("200", [Get]("Images/Logo.png")(0))
        Assert.Contains("%HEADERCOLOR%", [Get]("Skins/classic/skin.css")(1))
        File.WriteAllText(Path.Combine(m_f.Site.Root, "manifest.json"), "{""n"":""%PARAM:INSTANCE%"",""m"":%PARAM:MINIFY%,""s"":""%SERVERADDRESS%""}")
        Assert.Equal("{""n"":""SESS"",""m"":true,""s"":""http://127.0.0.1/""}", [Get]("manifest.json", "instance=sess")(1))
        Assert.Equal("{""n"":""%PARAM:INSTANCE%"",""m"":%PARAM:MINIFY%,""s"":""http://127.0.0.1/""}", [Get]("manifest.json")(1))
    End Sub

    ''' <summary>
    ''' Friend, so RestartTests can make a short URL too.
    ''' </summary>
    Friend Shared Function Shorten(ByVal url As String) As String
        Handlers.Context()
        Return URLShortenerHelper.ShortenURL(url)
    End Function

    ''' <summary>
    ''' Clears the loaded language for one request pair and restores it in Finally, so the shared
    ''' site keeps its language.
    ''' </summary>
    Private Shared Function UnloadLanguage(ByVal arg As String) As String
        Dim keep As Collection = Bravovo.Framework.InfoLayer.Globals.Language
        Bravovo.Framework.InfoLayer.Globals.Language = Nothing
        Try
            Return Handlers.Handle(arg) & "#" & Handlers.Handle("Images/Logo.png").Split("|"c)(0)
        Finally
            Bravovo.Framework.InfoLayer.Globals.Language = keep
        End Try
    End Function

    <Fact>
    Public Sub ShortUrlComesBeforeTheLanguageCheckAndEveryOtherPath()
        Dim link As String = m_f.Site.Run(AddressOf Shorten, "http://example.test/x?a=1")
        Dim code As String = link.Substring("http://127.0.0.1/".Length)
        ' Shortening the same URL again gives the same link.
        Assert.Equal(link, m_f.Site.Run(AddressOf Shorten, "http://example.test/x?a=1"))
        Dim r As String() = Handle(code)
        Assert.Equal({"301", "http://example.test/x?a=1"}, r.Take(2))
        r = m_f.Site.Run(AddressOf UnloadLanguage, code).Split("#"c)
        Assert.StartsWith("301|http://example.test/x?a=1|", r(0))
        ' Without the language loaded, the short code still redirects and a static file is still
        ' served.
        Assert.Equal("200", r(1))
        ' An instance request without the language gets the Language page instead.
        Assert.Contains("<title>Language</title>", m_f.Site.Run(AddressOf UnloadLanguage, Installed.Instance))
    End Sub

End Class
