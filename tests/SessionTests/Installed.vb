Imports System.Data.SqlClient
Imports System.Net
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Threading

''' <summary>
''' A fresh instance installed as the program installs it (SetupInstance, SetupDatabase with the system solution served on
''' loopback) in the hosted web root, and sessions built the way WebService.Authorize leaves them once its checks have passed.
''' </summary>
Public Class Installed
    Implements IDisposable

    ''' <summary>
    ''' The one instance all session tests use. Auth, Service and Install all take its name from
    ''' here.
    ''' </summary>
    Public Const Instance As String = "sess"
    ''' <summary>
    ''' Must equal the user agent that WorkerRequest sends, because Login builds each session's
    ''' check string from it.
    ''' </summary>
    Public Const Agent As String = "service-tests"
    ''' <summary>
    ''' The database server the instance is installed on. Install receives its port and login, and
    ''' Scalar connects to it.
    ''' </summary>
    Public ReadOnly Db As New StandIn
    Public ReadOnly Site As New Web
    ''' <summary>
    ''' Serves System.json over loopback so that the install step can fetch the system solution.
    ''' </summary>
    Private ReadOnly m_listener As New HttpListener
    ''' <summary>
    ''' Maps each user name to its session id for the whole fixture. Session and Forget touch it
    ''' only under a lock.
    ''' </summary>
    Private ReadOnly m_sessions As New Dictionary(Of String, String)

    Public Sub New()
        Dim port As Integer = FreePort()
        m_listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        m_listener.Start()
        ' A background thread, so the serving loop does not keep the process alive.
        Dim t As New Thread(AddressOf Serve) With {.IsBackground = True}
        t.Start()
        ' This first request starts the hosted application before Install changes its settings.
        Site.Send("GET", "")
        ' Run takes a single string, so four values are joined with '|': system URL, server
        ' "host,port", login and password. Install splits them in that order.
        Site.Run(AddressOf Install, String.Join("|", "http://127.0.0.1:" & port & "/System.json", "127.0.0.1," & Db.Port, StandIn.Login, StandIn.Password))
        'A non-owner: CLERK with role READER, which may read Xpress Hosts and nothing else; record security narrows it to ID 1.
        Dim sa As String = Session("SA")
        Site.Run(AddressOf AddClerk, sa)
    End Sub

    Private Shared Function FreePort() As Integer
        ' Port 0 makes the OS pick a free port, which is read and released so that HttpListener
        ' can bind it.
        Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim p As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return p
    End Function

    Private Sub Serve()
        ' Read once; the same body is answered to every request, whatever its path.
        Dim body As Byte() = File.ReadAllBytes(Path.Combine(StandIn.RepositoryRoot, "Bravovo.Framework.Service", "System", "System.json"))
        Try
            Do
                ' GetContext blocks until a request arrives. Once Dispose closes the listener it
                ' throws, and the empty Catch ends the thread.
                Dim c As HttpListenerContext = m_listener.GetContext()
                c.Response.ContentType = "application/json"
                c.Response.OutputStream.Write(body, 0, body.Length)
                c.Response.Close()
            Loop
        Catch
        End Try
    End Sub

    ''' <summary>A session of the user, made once per fixture.</summary>
    Public Function Session(ByVal user As String) As String
        SyncLock m_sessions
            ' The first call for a user logs in inside the domain. Later calls return the same id
            ' until Forget clears the cache.
            If Not m_sessions.ContainsKey(user) Then m_sessions(user) = Site.Run(AddressOf Login, user)
            Return m_sessions(user)
        End SyncLock
    End Function

    Public Sub Forget()
        SyncLock m_sessions
            m_sessions.Clear()
        End SyncLock
    End Sub

    ''' <summary>One value from the session database on a connection of its own; the values go in as @p0, @p1….</summary>
    Public Function Scalar(ByVal sql As String, ByVal ParamArray values() As Object) As Object
        ' A connection of its own, independent of the connections and transactions the service
        ' keeps in its sessions.
        Using c As New SqlConnection(Db.ConnectionString("SessionDb"))
            c.Open()
            Using cmd As New SqlCommand(sql, c)
                For i As Integer = 0 To values.Length - 1
                    ' For example, Scalar("… [ID]=@p0 AND [Host]=@p1", 5, "x") binds @p0 to 5 and
                    ' @p1 to "x".
                    cmd.Parameters.AddWithValue("@p" & i, values(i))
                Next
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>The auth object of a session as JSON.</summary>
    Public Shared Function Auth(ByVal sid As String, ByVal user As String) As String
        ' The values are pasted in without JSON escaping, so the id and user must contain no
        ' quotes or backslashes.
        Return "{""SessionID"":""" & sid & """,""Username"":""" & user & """,""Instance"":""" & Instance & """}"
    End Function

    ''' <summary>POST /q/?m=method as the client sends it, with auth and the parameters given as JSON members.</summary>
    Public Function Query(ByVal method As String, ByVal user As String, Optional ByVal params As String = "", Optional ByVal sid As String = Nothing) As String
        ' Passing sid lets a test send an unknown or stale session instead of the cached one.
        If sid Is Nothing Then sid = Session(user)
        ' For example, Query("CanSelect", "SA", """type_"":""TABL""") sends
        ' {"auth":{…},"type_":"TABL"}. Empty params leave only the auth member.
        Return Site.Query(method, "{""auth"":" & Auth(sid, user) & If(params = "", "", "," & params) & "}")
    End Function

    ''' <summary>Inserts and commits records through the owner's session (see InsertAs).</summary>
    Public Sub Insert(ByVal records As String)
        ' '#' separates the session id from the records, matching the split in InsertAs.
        Site.Run(AddressOf InsertAs, Session("SA") & "#" & records)
    End Sub

    ' ---- inside the application domain ----

    Private Shared Function Install(ByVal arg As String) As String
        Dim a As String() = arg.Split("|"c)
        ' The service's settings object is reached by reflection. URL_SYSTEM is pointed at the
        ' loopback listener before SetupDatabase runs.
        Dim settings = GetType(WebService).Assembly.GetType("Bravovo.Framework.Service.My.MySettings").GetProperty("Default", BindingFlags.Static Or BindingFlags.Public).GetValue(Nothing)
        settings("URL_SYSTEM") = a(0)
        SolutionHelper.SetupInstance(Instance, "ACME", a(1), "SessionDb")
        SolutionHelper.SetupDatabase(New AuthInfo With {.Instance = Instance, .Username = a(2), .Password = a(3)}, "localhost")
        Return Nothing
    End Function

    ''' <summary>The context of a request from the client's host with the client's user agent.</summary>
    Public Shared Sub Context()
        ' The localhost URL matches the host that Login encrypts into each session.
        Dim r As New HttpRequest("", "http://localhost/", "")
        ' Service code reading HttpContext.Current then finds a request to work with.
        HttpContext.Current = New HttpContext(r, New HttpResponse(TextWriter.Null))
    End Sub

    Public Shared Function Service(ByVal sid As String, ByVal user As String) As WebService
        Context()
        Return New WebService With {.Auth = New AuthInfo With {.SessionID = sid, .Username = user, .Instance = Instance}}
    End Function

    Private Shared Function Priv(ByVal ws As WebService, ByVal name As String, ByVal ParamArray args() As Object) As Object
        ' Finds the non-public instance method by name alone. The arguments must match its
        ' parameter list in count and type.
        Return GetType(WebService).GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(ws, args)
    End Function

    ''' <summary>The licence the checks read, made here: parts with ID, amounts, expiry and developer flag; no text, no key.</summary>
    Public Shared Function TestLicense() As LicenseInfo
        Dim lic As New LicenseInfo With {.UserCount = "10", .MobileAllowed = "false", .PreSales = "false"}
        lic.AvailableParts = New PartsInfo With {.AvailableParts = {
            New PartInfo With {.ID = "00002", .Name = "System", .Amount = "100", .PageAmount = "100", .Expires = "Never", .Developer = "true"},
            New PartInfo With {.ID = "00009", .Name = "Small", .Amount = "100", .PageAmount = "0", .Expires = "Never", .Developer = "false"}}}
        Return lic
    End Function

    ''' <summary>WebService.Authorize (WebService.vb:361-684) step by step after its password check; License() is replaced by TestLicense.</summary>
    Public Shared Function Login(ByVal user As String) As String
        ' The session id starts as Nothing; a new one is made below.
        Dim ws As WebService = Service(Nothing, user)
        Dim a As AuthInfo = ws.Auth
        a.Username = a.Username.ToUpper()
        ' 64 hex characters, the same form that AddSession uses.
        a.SessionID = Guid.NewGuid().ToString.Replace("-", "") & Guid.NewGuid().ToString.Replace("-", "")
        a.LoginTime = Now
        a.UserData = "{""filters"":{}}"
        Dim s(34) As Object
        s(Web.Slot("TYPE")) = "SESSIONTYPE"
        ws.WebSession = s
        s(Web.Slot("SESSIONID")) = a.SessionID
        s(Web.Slot("DONOTKILL")) = False
        s(Web.Slot("KILLED")) = False
        s(Web.Slot("PING")) = Now
        s(Web.Slot("SCREENTYPE")) = "desktop"
        ' A fresh IV, stored as CLIENTIV and used to encrypt the host into ENCRYPTEDHOST.
        Dim key As New RijndaelManaged()
        key.GenerateIV()
        s(Web.Slot("CLIENTIV")) = key.IV
        Dim inst As InstanceInfo = ws.MyInstance
        a.Instance = a.Instance.ToLower()
        s(Web.Slot("INSTANCE")) = a.Instance
        s(Web.Slot("ENCRYPTEDHOST")) = InfoHelper.EncryptString("localhost", Nothing, key.IV)
        ws.MyUsername = a.Username
        s(Web.Slot("CHECKUSERNAME")) = SecurityHelper.HashString(a.Username.ToLower())
        ' The instance's connection string is a format string. The username fills {0}, and {1} is
        ' filled with an empty string.
        ws.MyConnectionString = String.Format(inst.ConnectionString, a.Username, "")
        ws.IsDBOwner = DataHelper.IsDatabaseOwner(ws.MyConnectionString, ws.GetUsername())
        ws.IsDesigner = DataHelper.IsDesigner(ws.MyConnectionString, ws.GetUsername())
        ws.IsCustomizer = DataHelper.IsCustomizer(ws.MyConnectionString, ws.GetUsername())
        Dim conn As Object = Nothing
        Dim trans As Object = Nothing
        trans = DataHelper.GetTransaction(ws.GetUsername(), conn, trans, ws.MyConnectionString, False)
        ws.MyConnection = conn
        ws.MyTransaction = trans
        ws.MyLicense = TestLicense()
        ' The host "localhost" must be accepted by the instance's database, or the login fails
        ' here.
        If Not DataHelper.CheckHost(ws.MyConnectionString, "localhost") Then Throw New Exception("host refused")
        If Priv(ws, "GetUser", "") Is Nothing Then Throw New Exception("no user " & user)
        ' Database owners skip the role checks. A non-owner such as CLERK must have security,
        ' which is then loaded into the service.
        If Not ws.IsDBOwner Then
            If Not Priv(ws, "UserHasSecurity", ws.GetUsername()) Then Throw New Exception("no security for " & user)
            ws.MyUserSecurity = Priv(ws, "GetSecurity", ws.GetUsername())
        End If
        ' Record security is read for every user. CLERK's filter narrows Xpress Hosts to ID 1.
        s(Web.Slot("RECORDLEVELSECURITY")) = Priv(ws, "GetRecordSecurity", ws.GetUsername())
        s(Web.Slot("CHANGELOGSETUP")) = Priv(ws, "GetChangeLogSetup")
        s(Web.Slot("CHANGELOGFIELDS")) = Priv(ws, "GetChangeLogFields")
        ' For example, "SA" & "service-tests" gives "SAservice-tests".
        ws.CheckString = a.Username & Agent
        Return a.SessionID
    End Function

    ''' <summary>Inserts records through the owner's session (RecordInit, SetValue, RecordInsert) and commits. values: Table|Col=Val|Col=Val; records split by ';'.</summary>
    Public Shared Function InsertAs(ByVal arg As String) As String
        ' The form is "sid#Table|Col=Val|…;Table|…", for example "abc#Xpress
        ' Hosts|ID=20|Host=a.view".
        Dim parts As String() = arg.Split("#"c)
        Dim ws As WebService = Service(parts(0), "SA")
        ws.BeginTransaction()
        For Each rec As String In parts(1).Split(";"c)
            Dim f As String() = rec.Split("|"c)
            Dim r As RecordSetInfo = ws.RecordInit(f(0), "")
            For i As Integer = 1 To f.Length - 1
                ' Only the text between the first and second '=' becomes the value, so a value
                ' must not itself contain '='.
                Dim kv As String() = f(i).Split("="c)
                r.SetValue(kv(0), kv(1))
            Next
            Try
                ws.RecordInsert(r, False)
            Catch ex As Exception
                Throw New Exception(rec & ": " & ex.Message, ex)
            End Try
        Next
        ws.CommitTransaction()
        Return Nothing
    End Function

    Private Shared Function AddClerk(ByVal sid As String) As String
        ' Adds CLERK, the CLERK-to-READER link, a select-only line on Xpress Hosts, host record 2
        ' and a record filter of ID 1. CLERK can therefore read record 1 but not record 2.
        Return InsertAs(sid & "#Xpress User|Username=CLERK|Full Name=Clerk|Enabled=true|Login Type=Login|Password=x;" &
            "Xpress User Security Role|Username=CLERK|Role=READER;" &
            "Xpress Security Line|Role=READER|ObjectType=TABL|ObjectName=Xpress Hosts|AllowSelect=true|AllowInsert=false|AllowModify=false|AllowDelete=false;" &
            "Xpress Hosts|ID=2|Host=second.example;" &
            "Xpress Record Security|Security Role=READER|Table Name=Xpress Hosts|Column=ID|Record Filter=1")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing the listener first ends the Serve thread. The hosted site and then the database
        ' are disposed after it.
        m_listener.Close()
        Site.Dispose()
        Db.Dispose()
    End Sub

End Class
