Imports System.Threading
Imports System.Web.Hosting

''' <summary>
''' A copy of the web root as shipped (Bravovo.Framework.Service, with the test assemblies added to bin) in a temp folder,
''' hosted in an ASP.NET application domain; requests go through its Web.config, Global.asax and handlers.
''' </summary>
Public Class Web
    Implements IDisposable

    ''' <summary>
    ''' Unique per Web instance through its GUID, so fixtures never share a folder. It is deleted on
    ''' Dispose.
    ''' </summary>
    Public ReadOnly Root As String
    ''' <summary>
    ''' A proxy to the Host created inside the hosted application domain. Every Send and Run crosses
    ''' the domain boundary through it.
    ''' </summary>
    Private ReadOnly m_host As Host

    Public Sub New()
        Root = Path.Combine(Path.GetTempPath(), "webroot-" & Guid.NewGuid.ToString("N"))
        CopyFolder(Path.Combine(StandIn.RepositoryRoot, "Bravovo.Framework.Service"), Root)
        ' The test assemblies are added to the web root's bin so that the hosted domain can load
        ' Host, WorkerRequest and the shared test methods passed to Run. A file that the web root
        ' already ships is kept rather than overwritten.
        For Each f As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll")
            Dim target As String = Path.Combine(Root, "bin", Path.GetFileName(f))
            If Not File.Exists(target) Then File.Copy(f, target)
        Next
        ' CreateApplicationHost starts a new application domain at virtual path "/" over Root and
        ' creates Host there. That works because Host's assembly was just copied into Root's bin.
        m_host = CType(ApplicationHost.CreateApplicationHost(GetType(Host), "/", Root), Host)
    End Sub

    Private Shared Sub CopyFolder(ByVal from_ As String, ByVal to_ As String)
        ' The target folder is new, so the File.Copy calls below, which do not overwrite, never
        ' clash.
        Directory.CreateDirectory(to_)
        For Each f As String In Directory.GetFiles(from_)
            File.Copy(f, Path.Combine(to_, Path.GetFileName(f)))
        Next
        For Each d As String In Directory.GetDirectories(from_)
            ' The name check runs in every recursive call, so folders with these names are skipped
            ' at any depth, not only at the top.
            If Not {"obj", "logs", "Instances", "URLS", "Tokens"}.Contains(Path.GetFileName(d)) Then CopyFolder(d, Path.Combine(to_, Path.GetFileName(d)))
        Next
    End Sub

    ''' <summary>Sends a request; returns {status, body}.</summary>
    Public Function Send(ByVal verb As String, ByVal page As String, Optional ByVal query As String = "", Optional ByVal body As String = Nothing, Optional ByVal referer As String = "http://localhost/", Optional ByVal contentType As String = "application/x-www-form-urlencoded", Optional ByVal soapAction As String = Nothing) As String()
        Return m_host.Send(verb, page, query, body, referer, contentType, soapAction)
    End Function

    ''' <summary>Runs a shared method of the tests inside the application domain; its exception fails the test.</summary>
    Public Function Run(ByVal method As Func(Of String, String), Optional ByVal arg As String = Nothing) As String
        ' The reply is {error text, value}. The failure travels as text, so no exception object
        ' has to cross the domain boundary.
        Dim result As String() = m_host.Run(method, arg)
        ' Throwing here turns a failure inside the domain into a failed test, with the remote
        ' stack trace in its message.
        If result(0) IsNot Nothing Then Throw New Exception(result(0))
        Return result(1)
    End Function

    '''<summary>A JSON call as the browser client makes it: POST /q/?m=method with the urlencoded JSON as body.</summary>
    Public Function Query(ByVal method As String, ByVal json As String, Optional ByVal referer As String = "http://localhost/") As String
        ' The URL-encoded JSON is the whole form body, with no name=value pair. Only the reply
        ' body is returned; the status is dropped.
        Return Send("POST", "q/", "m=" & method, HttpUtility.UrlEncode(json), referer)(1)
    End Function

    '''<summary>Application state of the hosted application (inside Run).</summary>
    Public Shared Function Application() As HttpApplicationState
        ' A throwaway context over a null writer exposes the current domain's application state.
        ' It is the hosted application's state only when called from code running under Run.
        Return New HttpContext(New HttpRequest("", "http://localhost/", ""), New HttpResponse(TextWriter.Null)).Application
    End Function

    '''<summary>A session slot of the Service's S_OBJECTS (inside Run).</summary>
    Public Shared Function Slot(ByVal name As String) As Integer
        ' Resolves the nested enum by its full name in the service assembly and returns the
        ' numeric value of the member with this name.
        Return CInt([Enum].Parse(GetType(WebService).Assembly.GetType("Bravovo.Framework.Service.Globals+S_OBJECTS"), name))
    End Function

    Public ReadOnly Property Log As String
        Get
            Dim file_ As String = Path.Combine(Root, "logs", "Bravovo.log")
            ' FileShare.ReadWrite lets the log be read while the application still holds it open
            ' for writing.
            Using s As New FileStream(file_, FileMode.Open, FileAccess.Read, FileShare.ReadWrite), r As New StreamReader(s)
                Return r.ReadToEnd()
            End Using
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Dim domain As AppDomain = m_host.Domain
            ' The unload runs on a pool thread and is waited on for at most 20 seconds, so a
            ' hanging unload cannot stall disposal indefinitely.
            Threading.Tasks.Task.Run(Sub() AppDomain.Unload(domain)).Wait(20000)
            Directory.Delete(Root, True)
        Catch
        End Try
    End Sub

End Class

''' <summary>
''' Created inside the hosted domain by CreateApplicationHost. Web reaches it only through a
''' remoting proxy.
''' </summary>
Public Class Host
    Inherits MarshalByRefObject

    ''' <summary>
    ''' Nothing gives the object an unlimited lease, so the proxy stays valid for the whole fixture
    ''' rather than expiring after the default remoting lease.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    Public Function Domain() As AppDomain
        ' Handed back to Web so that the domain can be unloaded from outside.
        Return AppDomain.CurrentDomain
    End Function

    Public Function Send(ByVal verb As String, ByVal page As String, ByVal query As String, ByVal body As String, ByVal referer As String, ByVal contentType As String, ByVal soapAction As String) As String()
        Dim output As New StringWriter()
        ' The body is encoded as UTF-8. Nothing stays Nothing, so a request without a body has no
        ' Content-Type or Content-Length.
        Dim wr As New WorkerRequest(page, query, output, verb, If(body Is Nothing, Nothing, Text.Encoding.UTF8.GetBytes(body)), referer, contentType, soapAction)
        ' ProcessRequest can return before the response has ended, so the method waits on Done,
        ' which WorkerRequest sets at the final flush or at end of request.
        HttpRuntime.ProcessRequest(wr)
        ' On timeout, the message carries the status, any partial output and the application log,
        ' to show where the request stopped.
        If Not wr.Done.WaitOne(20000) Then Throw New TimeoutException(verb & " /" & page & " status " & wr.Status & ": " & output.ToString() & " log: " & File.ReadAllText(Path.Combine(HttpRuntime.AppDomainAppPath, "logs", "Bravovo.log")))
        Return {wr.Status.ToString(), output.ToString()}
    End Function

    Public Function Run(ByVal method As Func(Of String, String), ByVal arg As String) As String()
        Try
            ' Nothing at index 0 marks success; index 1 holds the method's result.
            Return {Nothing, method(arg)}
        Catch ex As Exception
            Return {ex.ToString(), Nothing}
        End Try
    End Function

End Class

Public Class WorkerRequest
    Inherits SimpleWorkerRequest

    ''' <summary>
    ''' Stays 200 unless the runtime calls SendStatus.
    ''' </summary>
    Public Status As Integer = 200
    ''' <summary>
    ''' A manual-reset event stays set, so it does no harm when both FlushResponse and EndOfRequest
    ''' set it.
    ''' </summary>
    Public ReadOnly Done As New ManualResetEvent(False)
    Private ReadOnly m_verb As String
    Private ReadOnly m_body As Byte()
    ''' <summary>
    ''' Keyed by HttpWorkerRequest's known-header index constants.
    ''' </summary>
    Private ReadOnly m_headers As New Dictionary(Of Integer, String)
    Private ReadOnly m_soapAction As String
    Private ReadOnly m_page As String

    Public Sub New(ByVal page As String, ByVal query As String, ByVal output As TextWriter, ByVal verb As String, ByVal body As Byte(), ByVal referer As String, ByVal contentType As String, ByVal soapAction As String)
        MyBase.New(page, query, output)
        m_verb = verb
        m_page = page
        m_body = body
        m_soapAction = soapAction
        ' Every request carries this user agent. The sessions built by the tests include it in
        ' their check string.
        m_headers(HeaderUserAgent) = "service-tests"
        If referer IsNot Nothing Then m_headers(HeaderReferer) = referer
        If body IsNot Nothing Then
            m_headers(HeaderContentType) = contentType
            ' The length is the byte count of the encoded body, not a count of characters.
            m_headers(HeaderContentLength) = body.Length.ToString()
        End If
    End Sub

    Public Overrides Function GetUriPath() As String
        ' For example, page "q/" gives "/q/".
        Return "/" & GetPage()
    End Function

    Public Overrides Function GetFilePath() As String
        ' The file path equals the URI path, and path info is empty, so the whole page path
        ' selects the handler.
        Return GetUriPath()
    End Function

    Public Overrides Function GetPathInfo() As String
        Return ""
    End Function

    Public Overrides Function GetRawUrl() As String
        ' For example, page "q/" with query "m=GetMessage" gives "/q/?m=GetMessage". An empty
        ' query leaves off the "?".
        Return GetUriPath() & If(GetQueryString() = "", "", "?" & GetQueryString())
    End Function

    Public Overrides Function GetHttpVerbName() As String
        Return m_verb
    End Function

    Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
        Return If(m_headers.ContainsKey(index), m_headers(index), Nothing)
    End Function

    Public Overrides Function GetUnknownRequestHeader(ByVal name As String) As String
        ' SOAPAction is the only unknown header this request answers.
        Return If(name = "SOAPAction", m_soapAction, Nothing)
    End Function

    Public Overrides Function GetUnknownRequestHeaders() As String()()
        ' Without a SOAPAction there are no unknown headers.
        If m_soapAction Is Nothing Then Return Nothing
        Return {New String() {"SOAPAction", m_soapAction}}
    End Function

    Public Overrides Function GetPreloadedEntityBody() As Byte()
        Return m_body
    End Function

    Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
        ' The whole body is handed over preloaded, so the runtime has nothing more to read.
        Return True
    End Function

    Private Function GetPage() As String
        Return m_page
    End Function

    Public Overrides Sub SendStatus(ByVal statusCode As Integer, ByVal statusDescription As String)
        ' Only the code is kept; the description is dropped.
        Status = statusCode
    End Sub

    Public Overrides Sub FlushResponse(ByVal finalFlush As Boolean)
        ' The base call writes the buffered output first, so the body is complete before Done
        ' releases the waiting Send.
        MyBase.FlushResponse(finalFlush)
        If finalFlush Then Done.Set()
    End Sub

    Public Overrides Sub EndOfRequest()
        Done.Set()
    End Sub

End Class
