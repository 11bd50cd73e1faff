''' <summary>Issue 4: the program starts and its entry points answer, on the web root as shipped.</summary>
Public Class ServiceTests
    Implements IClassFixture(Of Web)

    Private ReadOnly m_web As Web
    ''' <summary>
    ''' Expected start of the reply when a query names a session id that application state does not
    ''' hold. Only the prefix is compared, so the rest of the message may vary.
    ''' </summary>
    Private Const Expired As String = "{""Message"":""The connection to the database was lost. Please restart Bravovo Framework."

    Public Sub New(ByVal web As Web)
        m_web = web
    End Sub

    <Fact>
    Public Sub StartRunsToItsEnd()
        ' The first request starts the hosted application, which writes its start-up messages to
        ' the log read on the next line.
        m_web.Send("GET", "")
        Assert.Contains("Finished application start.", m_web.Log)
        Assert.Contains("users1.png", m_web.Run(AddressOf IconNames))
    End Sub

    Private Shared Function IconNames(ByVal arg As String) As String
        ' Runs inside the application domain. It reads the icon list stored in the global session
        ' array under the G_ICONS slot and joins it with commas, so one plain string crosses back
        ' to the test.
        Return String.Join(",", CType(Web.Application()("GLOBALSESSION")(Web.Slot("G_ICONS")), ArrayList).ToArray())
    End Function

    <Fact>
    Public Sub HomeListsInstances()
        ' The instance is set up before the request so that the home page has an entry to show as
        ' a link.
        m_web.Run(AddressOf AddInstance, "listed")
        Dim r As String() = m_web.Send("GET", "")
        Assert.Equal("200", r(0))
        Assert.Contains("Instances Installed", r(1))
        Assert.Contains(">listed</a>", r(1))
    End Sub

    Private Shared Function AddInstance(ByVal name As String) As String
        SolutionHelper.SetupInstance(name, "ACME", "127.0.0.1", "nodb")
        Return Nothing
    End Function

    <Fact>
    Public Sub QueryGateRefusesUnknownSessionWrongHostAndEmptyBody()
        ' The session is stored for host "localhost", which is the same host that Query sends as
        ' referer by default.
        Dim sid As String = m_web.Run(AddressOf AddSession, "localhost")
        Dim auth As String = "{""auth"":{""SessionID"":""" & sid & """,""Username"":""ADMIN"",""Instance"":""demo""}}"
        ' A stored session, sent with the matching referer, passes the gate, and GetMessage then
        ' answers "null".
        Assert.Equal("null", m_web.Query("GetMessage", auth))
        ' The same session with a referer naming another host is refused.
        Assert.Equal("{""Message"":""Invalid Request""}", m_web.Query("GetMessage", auth, "http://elsewhere.example/"))
        Assert.StartsWith(Expired, m_web.Query("GetMessage", auth.Replace(sid, "nosuchsession")))
        ' An empty body carries no auth object and gets the same refusal as the wrong host.
        Assert.Equal("{""Message"":""Invalid Request""}", m_web.Query("GetMessage", ""))
    End Sub

    'A session as Authorize leaves it once its checks have passed, for the host given.
    Private Shared Function AddSession(ByVal host As String) As String
        ' Two GUIDs in "N" format give a 64-character hex session id.
        Dim sid As String = Guid.NewGuid.ToString("N") & Guid.NewGuid.ToString("N")
        ' A fresh IV is kept in the IV slot beside the host that was encrypted with it, so both
        ' travel together in the session.
        Dim iv As Byte() = New Security.Cryptography.RijndaelManaged().IV
        ' 35 slots (0 to 34). Each index comes from Web.Slot by name, so the array follows the
        ' service's own enum order.
        Dim s(34) As Object
        s(Web.Slot("TYPE")) = "SESSIONTYPE"
        s(Web.Slot("SESSIONID")) = sid
        s(Web.Slot("USERNAME")) = "ADMIN"
        s(Web.Slot("INSTANCE")) = "demo"
        s(Web.Slot("IV")) = iv
        s(Web.Slot("HOST")) = InfoHelper.EncryptString(host, Nothing, iv)
        ' The username followed by the user agent that every WorkerRequest sends.
        s(Web.Slot("CHECKSTRING")) = "ADMINservice-tests"
        Web.Application()(sid) = s
        Return sid
    End Function

    <Fact>
    Public Sub UnknownEndpointIsNotFound()
        Assert.Equal("404", m_web.Send("GET", "q/", "e=Nosuch")(0))
        ' The log shows that the value of the e parameter is turned into an endpoint DLL name.
        Assert.Contains("Output dll: EndPoint.Nosuch.dll", m_web.Log)
    End Sub

    <Fact>
    Public Sub SoapCallWithUnknownSessionFails()
        Dim body As String = "<soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" &
            "<RecordSet xmlns=""http://www.services.example/""><auth_><SessionID>nosuchsession</SessionID><Type>0</Type></auth_>" &
            "<table_>Xpress Hosts</table_><view_></view_><reset_>false</reset_></RecordSet></soap:Body></soap:Envelope>"
        ' The SOAPAction value is quoted. The referer is Nothing, so no Referer header is sent.
        Dim r As String() = m_web.Send("POST", "Service.asmx", "", body, Nothing, "text/xml; charset=utf-8", """http://www.services.example/RecordSet""")
        ' The service raises a fault for the unknown session, and the SOAP reply carries status
        ' 500.
        Assert.Equal("500", r(0))
        Assert.Contains("<faultstring>", r(1))
        Assert.Contains("Session Not Found", r(1))
    End Sub

End Class
