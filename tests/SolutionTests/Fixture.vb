Imports System.Collections.Concurrent
Imports System.Data.SqlClient
Imports System.Net
Imports System.Reflection
Imports System.Threading

''' <summary>
''' Installed (instance sess) plus a second instance "other" in its own database on the same stand-in, and an HTTP
''' listener in the test process serving what tests put in Served (solution provider, platform folder, licence service).
''' </summary>
Public Class Fixture
    Implements IDisposable

    Public Const Other As String = "other"
    Public ReadOnly F As New Installed
    Public ReadOnly Url As String
    Public ReadOnly Served As New ConcurrentDictionary(Of String, Byte())
    Private ReadOnly m_listener As New HttpListener
    Private m_other As String

    Public Sub New()
        Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Url = "http://127.0.0.1:" & CType(l.LocalEndpoint, IPEndPoint).Port & "/"
        l.Stop()
        m_listener.Prefixes.Add(Url)
        m_listener.Start()
        Dim t As New Thread(AddressOf Serve) With {.IsBackground = True}
        t.Start()
        F.Site.Run(AddressOf InstallOther, String.Join("|", "127.0.0.1," & F.Db.Port, StandIn.Login, StandIn.Password))
    End Sub

    Private Sub Serve()
        Try
            Do
                Dim c As HttpListenerContext = m_listener.GetContext()
                Dim body As Byte() = Nothing
                If Served.TryGetValue(c.Request.Url.AbsolutePath, body) Then c.Response.OutputStream.Write(body, 0, body.Length) Else c.Response.StatusCode = 403
                c.Response.Close()
            Loop
        Catch
        End Try
    End Sub

    Public Sub Serve(ByVal path_ As String, ByVal text_ As String)
        Served(path_) = Text.Encoding.UTF8.GetBytes(text_)
    End Sub

    ''' <summary>The owner's session on instance other.</summary>
    Public Function OtherSession() As String
        If m_other Is Nothing Then m_other = F.Site.Run(AddressOf OtherLogin)
        Return m_other
    End Function

    ''' <summary>After GetUpdates has disconnected every session: later queries log in again.</summary>
    Public Sub Forget()
        F.Forget()
        m_other = Nothing
    End Sub

    ''' <summary>POST /q/?m=method as SA on sess, or on other.</summary>
    Public Function Query(ByVal method As String, ByVal params As String, Optional ByVal other_ As Boolean = False) As String
        If Not other_ Then Return F.Query(method, "SA", params)
        Return F.Site.Query(method, "{""auth"":{""SessionID"":""" & OtherSession() & """,""Username"":""SA"",""Instance"":""" & Other & """}" & If(params = "", "", "," & params) & "}")
    End Function

    Public Function Scalar(ByVal db As String, ByVal sql As String, Optional ByVal login As String = StandIn.Login, Optional ByVal password As String = StandIn.Password) As Object
        Using c As New SqlConnection(F.Db.ConnectionString(db, login, password))
            c.Open()
            Using cmd As New SqlCommand(sql, c)
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ' ---- inside the application domain ----

    Public Shared Function Setting(ByVal name As String, ByVal value As Object) As Object
        Dim s = GetType(WebService).Assembly.GetType("Bravovo.Framework.Service.My.MySettings").GetProperty("Default", BindingFlags.Static Or BindingFlags.Public).GetValue(Nothing)
        s(name) = value
        Return Nothing
    End Function

    Public Shared Function Priv(ByVal ws As WebService, ByVal name As String, ByVal ParamArray args() As Object) As Object
        Return GetType(WebService).GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(ws, args)
    End Function

    Private Shared Function InstallOther(ByVal arg As String) As String
        Dim a As String() = arg.Split("|"c)
        SolutionHelper.SetupInstance(Other, "ACME", a(0), "OtherDb")
        SolutionHelper.SetupDatabase(New AuthInfo With {.Instance = Other, .Username = a(1), .Password = a(2)}, "localhost")
        Return Nothing
    End Function

    'A session made by Installed.Login and moved to instance other: its connection and transaction go to OtherDb.
    Private Shared Function OtherLogin(ByVal arg As String) As String
        Dim sid As String = Installed.Login("SA")
        Dim ws As WebService = Installed.Service(sid, "SA")
        ws.Auth.Instance = Other
        ws.WebSession(Web.Slot("INSTANCE")) = Other
        ws.MyConnectionString = String.Format(ws.MyInstance.ConnectionString, "SA", "")
        Dim conn As Object = Nothing
        Dim trans As Object = Nothing
        trans = DataHelper.GetTransaction(ws.GetUsername(), conn, trans, ws.MyConnectionString, False)
        ws.MyConnection = conn
        ws.MyTransaction = trans
        Return sid
    End Function

    ''' <summary>Puts a data URL into the global file list as the client's chunked upload leaves it. arg: name|mime|base64</summary>
    Public Shared Function Upload(ByVal arg As String) As String
        Installed.Context()
        Dim a As String() = arg.Split("|"c)
        ApplicationHelper.CreateFileForUpload(a(0), a(2).Length, {"data:" & a(1) & ";base64," & a(2)}, a(1))
        Return a(0)
    End Function

    ''' <summary>The text of a file in the global file list.</summary>
    Public Shared Function Download(ByVal name As String) As String
        Installed.Context()
        Return Text.Encoding.UTF8.GetString(Convert.FromBase64String(CStr(ApplicationHelper.DownloadFile(name)(1))))
    End Function

    Public Shared Function FileNames(ByVal arg As String) As String
        Installed.Context()
        Return String.Join(",", CType(GetType(WebService).Assembly.GetType("Bravovo.Framework.Service.Globals").GetProperty("GlobalWebSession").GetValue(Nothing)(Web.Slot("G_FILES")), Collection).Cast(Of Object()).Select(Function(f) CType(f(0), ApplicationFileInfo).Name))
    End Function

    ''' <summary>Creates or changes a table as the table designer does (TableInsert/TableModify). arg: sid|instance|name|col,col (first is the key)</summary>
    Public Shared Function Table(ByVal arg As String) As String
        Dim a As String() = arg.Split("|"c)
        Dim ws As WebService = Installed.Service(a(0), "SA")
        ws.Auth.Instance = a(1)
        Dim tbl As New TableInfo With {.Name = a(2), .LicensePart = "00002"}
        Dim cols As String() = a(3).Split(","c)
        tbl.TableKeys.Add(New TableKeyInfo(cols(0)))
        For Each c As String In cols
            tbl.AddColumn(New ColumnInfo With {.Name = c, .Caption = c, .Type = If(c = cols(0), "Code", "Text"), .Size = If(c = cols(0), 20, 100), .PrimaryKey = c = cols(0)})
        Next
        ws.BeginTransaction()
        Dim exists As Boolean = DataHelper.FindSet("Xpress Object", "WHERE(Type=CONST(TABL),Name=CONST(" & a(2) & "))", ws.GetTransaction(), ws.GetLicense(), Nothing).Count > 0
        If exists Then
            ws.TableModify(tbl)
        Else
            'The object row comes first, as the object designer adds it (TableInsert only updates it).
            DataHelper.InsertObjectBLOB(ws.GetTransaction(), New ObjectInfo With {.Type = "TABL", .Name = a(2), .Modified = Now, .MetaData = CompilationHelper.CompileTableInfo(tbl, ws.GetLicense())}, "00002", "")
            ws.TableInsert(tbl)
        End If
        ws.CommitTransaction()
        Return Nothing
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_listener.Close()
        F.Dispose()
    End Sub

End Class

<CollectionDefinition("Solution")>
Public Class SolutionCollection
    Implements ICollectionFixture(Of Fixture)
End Class
