Imports System.Data.SqlClient
Imports System.Net
Imports System.Threading

''' <summary>
''' A fresh install: the stand-in, the hosted web root, and the system solution (System/System.json) served on a loopback
''' port; SetupInstance and SetupDatabase are called as the install page calls them.
''' </summary>
Public Class Installation
    Implements IDisposable

    ''' <summary>
    ''' Sql is the database server the install writes to. Its Port and its Login and Password feed
    ''' the setup calls below.
    ''' </summary>
    Public ReadOnly Sql As New StandIn()
    Public ReadOnly Web As New Web()
    ''' <summary>
    ''' These hold the raw replies of the two setup calls. The fixture is built once for the whole
    ''' test class, so every test asserts on the same install.
    ''' </summary>
    Public ReadOnly SetupInstance, SetupDatabase As String
    Private ReadOnly m_listener As New HttpListener()

    Public Sub New()
        ' Port 0 lets the system pick a free loopback port, which is released so HttpListener can
        ' bind it.
        Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        ' The solution file is read once, and every request to the listener gets these same bytes,
        ' whatever path it asks for.
        Dim solution As Byte() = File.ReadAllBytes(Path.Combine(Web.Root, "System", "System.json"))
        m_listener.Prefixes.Add(String.Format("http://127.0.0.1:{0}/", port))
        m_listener.Start()
        ' The loop ends when Close makes GetContext throw, and the empty Catch swallows that.
        ' IsBackground keeps the thread from holding the process open.
        Dim serve As New Thread(Sub()
                                    Try
                                        Do
                                            Dim c As HttpListenerContext = m_listener.GetContext()
                                            c.Response.OutputStream.Write(solution, 0, solution.Length)
                                            c.Response.Close()
                                        Loop
                                    Catch
                                    End Try
                                End Sub)
        serve.IsBackground = True
        serve.Start()
        ' Run calls SetSystemURL with the listener URL. This points the service's URL_SYSTEM
        ' setting at the local listener before either setup call is made.
        Web.Run(AddressOf SetSystemURL, String.Format("http://127.0.0.1:{0}/System.json", port))
        ' SetupInstance registers instance demo on the Sql server's port. SetupDatabase then signs
        ' in with its login and names localhost as host, which CheckHost later accepts.
        SetupInstance = Web.Query("SetupInstance", "{""name_"":""demo"",""cust_"":""ACME"",""dbserver_"":""127.0.0.1," & Sql.Port & """,""db_"":""demo""}")
        SetupDatabase = Web.Query("SetupDatabase", "{""auth_"":{""Instance"":""demo"",""Username"":""" & StandIn.Login & """,""Password"":""" & StandIn.Password & """},""host_"":""localhost""}")
    End Sub

    Private Shared Function SetSystemURL(ByVal url As String) As String
        ' Reaches the service's settings by reflection, by type name, and sets URL_SYSTEM through
        ' late binding on the Item indexer. Returning Nothing only gives the method the function
        ' shape Run takes.
        Dim settings As Object = GetType(WebService).Assembly.GetType("Bravovo.Framework.Service.My.MySettings").GetProperty("Default").GetValue(Nothing)
        settings.Item("URL_SYSTEM") = url
        Return Nothing
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing the listener first ends the serving thread. Then the web host and the database
        ' server are disposed.
        m_listener.Close()
        Web.Dispose()
        Sql.Dispose()
    End Sub

End Class

''' <summary>Issue 5: install a platform database, and log in up to the licence check.</summary>
Public Class InstallTests
    Implements IClassFixture(Of Installation)

    Private ReadOnly m_inst As Installation
    ''' <summary>
    ''' The exact JSON body the service returns when a request is rejected.
    ''' </summary>
    Private Const Invalid As String = "{""Message"":""Invalid Request""}"

    Public Sub New(ByVal inst As Installation)
        m_inst = inst
    End Sub

    Private Function Scalar(ByVal sql As String) As Object
        ' Opens a new connection to the demo database for each query and returns the first column
        ' of the first row.
        Using c As New SqlConnection(m_inst.Sql.ConnectionString("demo"))
            c.Open()
            Return New SqlCommand(sql, c).ExecuteScalar()
        End Using
    End Function

    <Fact>
    Public Sub InstallCreatesTablesMetadataAndAdmin()
        ' Both setup calls return an empty JSON string on success.
        Assert.Equal("""""", m_inst.SetupInstance)
        Assert.Equal("""""", m_inst.SetupDatabase)
        ' Every non-virtual TABL object in System.json must exist as a base table or a view and
        ' have exactly one metadata row in [Xpress Object].
        Dim tables As Object() = CType(ApplicationHelper.FromJSON(Of Object)(File.ReadAllText(Path.Combine(m_inst.Web.Root, "System", "System.json")))("Objects"), IEnumerable).
            Cast(Of Object).Where(Function(o) o("Type") = "TABL" AndAlso Not o("Virtual")).ToArray()
        Assert.NotEmpty(tables)
        Dim made As New List(Of String)
        Using c As New SqlConnection(m_inst.Sql.ConnectionString("demo"))
            c.Open()
            For Each q As String In {"SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_TYPE = 'BASE TABLE'", "SELECT TABLE_NAME FROM INFORMATION_SCHEMA.VIEWS"}
                Using r As SqlDataReader = New SqlCommand(q, c).ExecuteReader()
                    While r.Read()
                        made.Add(r.GetString(0))
                    End While
                End Using
            Next
        End Using
        For Each t In tables
            Assert.Contains(CStr(t("Name")), made)
            Assert.Equal(1, Scalar("SELECT COUNT(*) FROM [Xpress Object] WHERE [Type] = 'TABL' AND [Name] = '" & t("Name") & "' AND [MetaData] IS NOT NULL"))
        Next
        ' SA is stored with the hash of the install password, as a Login user, and enabled. SA
        ' also holds the SUPER security role and the ADMIN role.
        Assert.Equal(SecurityHelper.HashString(StandIn.Password), Scalar("SELECT [Password] FROM [Xpress User] WHERE [Username] = 'SA' AND [Login Type] = 'Login' AND [Enabled] = 1"))
        Assert.Equal(1, Scalar("SELECT COUNT(*) FROM [Xpress User Security Role] WHERE [Username] = 'SA' AND [Role] = 'SUPER'"))
        Assert.Equal(1, Scalar("SELECT COUNT(*) FROM [Xpress User Role] WHERE [Username] = 'SA' AND [Role] = 'ADMIN'"))
    End Sub

    <Fact>
    Public Sub AuthorizeIsRefusedAtTheLicenceCheck()
        ' With no licence file, the JSON and SOAP endpoints refuse Authorize with the same
        ' message. SOAP reports the refusal as HTTP 500.
        Dim refused As String = "License file not found. Please contact support"
        Dim json As String = m_inst.Web.Query("Authorize", "{""auth"":{""Username"":""" & StandIn.Login & """,""Password"":""" & StandIn.Password & """,""SessionID"":"""",""Instance"":""demo"",""Type"":0,""Remember"":false,""AppSecret"":"""",""ScreenType"":""desktop""}}")
        Assert.StartsWith("{""Message"":""" & refused, json)
        Dim soap As String() = m_inst.Web.Send("POST", "Service.asmx", "",
            "<soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body><Authorize xmlns=""http://www.services.example/""><auth_>" &
            "<Username>" & StandIn.Login & "</Username><Password>" & StandIn.Password & "</Password><SessionID></SessionID><Type>0</Type><Instance>demo</Instance>" &
            "</auth_></Authorize></soap:Body></soap:Envelope>", Nothing, "text/xml; charset=utf-8", """http://www.services.example/Authorize""")
        Assert.Equal("500", soap(0))
        Assert.Contains(refused, soap(1))
    End Sub

    <Fact>
    Public Sub CheckHostAcceptsOnlyTheInstalledHost()
        ' Only the host given to SetupDatabase is accepted for this database.
        Assert.True(DataHelper.CheckHost(m_inst.Sql.ConnectionString("demo"), "localhost"))
        Assert.False(DataHelper.CheckHost(m_inst.Sql.ConnectionString("demo"), "elsewhere.example"))
    End Sub

    <Fact>
    Public Sub FiveFailuresLockForTwentyMinutes()
        ' Four failures leave the account open. The fifth locks it, with LockedUntil falling
        ' between 19 and 20 minutes from now.
        Dim fl As New FailedLoginInfo("SA")
        For i As Integer = 1 To 4
            fl.Increase()
        Next
        Assert.False(fl.Locked)
        fl.Increase()
        Assert.True(fl.Locked)
        Assert.InRange(fl.LockedUntil, Now.AddMinutes(19), Now.AddMinutes(20))
    End Sub

    <Fact>
    Public Sub SetupIsRefusedWithoutBodyOrReferer()
        ' An empty body or a Nothing third argument gets the Invalid reply. Afterwards no
        ' other.xml instance file exists.
        Dim body As String = "{""name_"":""other"",""cust_"":""ACME"",""dbserver_"":""127.0.0.1"",""db_"":""other""}"
        Assert.Equal(Invalid, m_inst.Web.Query("SetupInstance", ""))
        Assert.Equal(Invalid, m_inst.Web.Query("SetupInstance", body, Nothing))
        Assert.Equal(Invalid, m_inst.Web.Query("SetupDatabase", ""))
        Assert.Equal(Invalid, m_inst.Web.Query("SetupDatabase", "{""auth_"":{""Instance"":""demo""},""host_"":""localhost""}", Nothing))
        Assert.False(File.Exists(Path.Combine(m_inst.Web.Root, "Instances", "other.xml")))
    End Sub

    <Fact>
    Public Sub LoginCookieIsAbsentWithoutTheCookie()
        ' The request carries no login cookie, so the reply is false.
        Assert.Equal("false", m_inst.Web.Query("LoginCookieExists", "{""instance"":""demo""}"))
    End Sub

End Class
