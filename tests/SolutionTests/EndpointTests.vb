''' <summary>Issue 10: extensions and endpoints (B29, B31-B33), EndPoint.Server (C3, C6), platform check (B30), licence (B26), logins (B28).</summary>
<Collection("Solution")>
Public Class EndpointTests

    Private ReadOnly m_s As Fixture

    Public Sub New(ByVal s As Fixture)
        m_s = s
    End Sub

    Private Function Install() As String
        ' The extension assembly is read from the endpoints folder in the test output.
        Dim dll As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "endpoints", "EndPoint.Hello.dll")
        ' Upload puts the dll into the global file list; UploadExtension then installs it by that
        ' name.
        m_s.F.Site.Run(AddressOf Fixture.Upload, "EndPoint.Hello.dll|application/octet-stream|" & Convert.ToBase64String(File.ReadAllBytes(dll)))
        Return m_s.Query("UploadExtension", """name_"":""EndPoint.Hello.dll""")
    End Function

    Private Function Send(ByVal verb As String, ByVal query As String, Optional ByVal body As String = Nothing, Optional ByVal type As String = "application/x-www-form-urlencoded") As String
        ' Every call goes to q/ with the same origin argument. The status and body are joined with
        ' a space, so an empty body leaves a trailing space.
        Dim r As String() = m_s.F.Site.Send(verb, "q/", query, body, "http://localhost/", type)
        Return r(0) & " " & r(1)
    End Function

    <Fact>
    Public Sub ExtensionInstallsListsAndBindsArgumentsEveryWay()
        Assert.Equal("""Uploaded extension successfully""", Install())
        Assert.True(File.Exists(Path.Combine(m_s.F.Site.Root, "Extensions", "EndPoint.Hello.dll")))
        ' A GET that names only the extension lists its method signatures.
        Assert.Contains("Greet(name AS String, times AS Int32) AS String", Send("GET", "e=Hello"))
        Dim p As String = HttpUtility.UrlEncode("{""name"":""x"",""times"":2}")
        ' The same Greet is bound four ways: from URL-encoded JSON in p, from a JSON body, from
        ' form data with formdata=1, and as JSONP when callback is given.
        Assert.Equal("200 ""Hello x Hello x""", Send("POST", "e=Hello&m=Greet&p=" & p))
        Assert.Equal("200 ""Hello y""", Send("POST", "e=Hello&m=Greet", "{""name"":""y"",""times"":1}", "application/json"))
        Assert.Equal("200 ""Hello z""", Send("POST", "e=Hello&m=Greet&formdata=1", "name=z&times=1"))
        Assert.Equal("200 cb(""Hello x Hello x"");", Send("GET", "e=Hello&m=Greet&callback=cb&p=" & p))
        ' With get=1, Ping answers 200 with an empty body.
        Assert.Equal("200 ", Send("GET", "e=Hello&m=Ping&get=1"))
        Assert.Equal("200 1", Send("POST", "e=Hello&m=Pings"))
        ' ExecutePlugin carries the caller's auth, and Echo's answer starts with that username.
        Assert.Equal("""SA: hi""", m_s.F.Site.Send("POST", "q/", "m=ExecutePlugin&pluginname=EndPoint.Hello&pluginmethod=Echo", HttpUtility.UrlEncode("{""auth"":" & Installed.Auth("", "SA") & ",""text_"":""hi""}"))(1))
        ' p may be loose JSON, with unquoted keys and single-quoted strings.
        Assert.StartsWith("200 ""BEGIN:VCALENDAR", Send("POST", "e=Hello&m=TasksCalendar&p=" & HttpUtility.UrlEncode("{id: 12,instance: 'sess'}")))
    End Sub

    <Fact>
    Public Sub MultiSetRecordArgumentIsBoundAsItsOwnType()
        Assert.Equal("""Uploaded extension successfully""", Install())
        ' The set_ object is bound to the parameter's own type, and the method returns its Obj.
        Assert.Equal("200 ""x""", Send("POST", "e=Hello&m=Held&p=" & HttpUtility.UrlEncode("{""set_"":{""Obj"":""x""}}")))
    End Sub

    <Fact>
    Public Sub RefusalsOfEndpointsAndExtensions()
        Assert.Equal("""Uploaded extension successfully""", Install())
        ' Unknown extensions, unknown methods and missing parameters are all answered with status
        ' 200 and a Message object.
        Assert.Equal("200 {""Message"":""Extension not found: EndPoint.Nope.dll""}", Send("POST", "e=Nope&m=Greet"))
        Assert.Equal("200 {""Message"":""Method Nope not found in dll EndPoint.Hello.dll""}", Send("POST", "e=Hello&m=Nope"))
        Assert.Equal("200 {""Message"":""Parameter missing from method Greet: times""}", Send("POST", "e=Hello&m=Greet&p=" & HttpUtility.UrlEncode("{""name"":""x""}")))
        ' A GET that names an unknown extension gets 404 instead.
        Assert.StartsWith("404 ", Send("GET", "e=Nope"))
        m_s.F.Site.Run(AddressOf Fixture.Upload, "..\evil.dll|application/octet-stream|AA==")
        ' A name that climbs out of the folder with .. is refused by the gate.
        Assert.Equal("{""Message"":""Invalid Request""}", m_s.Query("UploadExtension", """name_"":""..\\evil.dll"""))
    End Sub

    <Fact>
    Public Sub ServerEndpointGivesProfileImageAndExternalAccessToken()
        ' Four bytes, base64 encoded, serve as the image.
        Dim png As String = Convert.ToBase64String({137, 80, 78, 71})
        m_s.Query("BeginTransaction", "")
        Assert.Equal("""" & png & """", m_s.Query("UpdateProfileImage", """type_"":""image/png"",""img_"":""" & png & """"))
        m_s.Query("CommitTransaction", "")
        ' The Server endpoint returns the stored image together with its MIME type.
        Assert.Equal("200 [""" & png & """,""image/png""]", Send("POST", "e=Server&m=ProfileImage&p=" & HttpUtility.UrlEncode("{instance_: 'sess',user_: 'SA'}")))
        m_s.F.Insert("Xpress External Access|ID=ext1|Page ID=VP$UserSessions|Username=CLERK")
        Dim r As String = Send("POST", "e=Server&m=ExternalAccess&p=" & HttpUtility.UrlEncode("{instance_: 'sess',id_: 'ext1'}"))
        Assert.StartsWith("200 [""VP$UserSessions"",""", r)
        ' Splitting on quotes puts the token at index 3, the second array element, and a file of
        ' that name must exist under Tokens.
        Assert.True(File.Exists(Path.Combine(m_s.F.Site.Root, "Tokens", r.Split(""""c)(3))))
        ' An unknown access id is answered with a not-found text.
        Assert.Contains("Not found: nope", Send("POST", "e=Server&m=ExternalAccess&p=" & HttpUtility.UrlEncode("{instance_: 'sess',id_: 'nope'}")))
    End Sub

End Class
