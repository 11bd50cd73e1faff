Imports System.Web
Imports Bravovo.Framework.DataLayer
Imports Bravovo.Framework.InfoLayer
Imports System.Web.Script.Serialization
Imports System.Reflection
Imports Bravovo.Framework.LoggingLayer

''' <summary>
''' Serves as an ASP.NET HTTP handler that runs server methods by name through reflection. GET
''' requests with an "e" field either run a method of an endpoint assembly or describe that
''' assembly. OPTIONS requests get only CORS and no-cache headers. POST requests either run an
''' endpoint method or, after setup shortcuts and session, host and client checks, invoke a method
''' of WebService. Parameters always travel as one JSON object string: GetArgs reads the target
''' method's parameter list and GetParam pulls each value out of that string by parameter name.
''' Per-session state (host, IV, last request marker) lives in the Application store under the
''' session ID, and POST failures come back as a serialized ErrorInfo.
''' </summary>
Public Class QueryHandler
    Implements IHttpHandler

#Region "IHttpHandler Members"

    ''' <summary>
    ''' True lets ASP.NET reuse one instance for many requests; the class keeps no fields, so all
    ''' request state stays in locals and HttpContext.Current.
    ''' </summary>
    Public ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context_ As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest

        'Clean sessions
        ApplicationHelper.DebugInfo(InfoLayer.Globals.GlobalLanguage("S_CLEANINGSESSIONS"))
        ' Runs before any routing, so every request of any verb triggers the session cleanup.
        ApplicationHelper.CleanSessions()
        ' Set only when this request claims the session's LASTREQUEST_TIME marker, so that only
        ' the claiming request clears it again at the end.
        Dim keepActive = False

        'Get query params from context_
        Dim sparams As String = ""
        ' Any failure reading the form leaves sparams empty, which the POST fallback branch later
        ' rejects with ERR_INVREQ.
        Try
            'The decoded form as key=value pairs (Mono's Form.ToString does not encode, so it cannot be decoded again).
            Dim form As Specialized.NameValueCollection = context_.Request.Form
            ' For example, fields a=1 and b=2 give "a=1&b=2", and a field with a null key adds
            ' only its value. TrimEnd cuts '=' only from the end of the joined string, so a last
            ' field "x" with an empty value turns "x=" into "x". Only the POST fallback branch
            ' keeps this value; the other branches overwrite it.
            sparams = String.Join("&", form.AllKeys.Select(Function(k) If(k Is Nothing, "", k & "=") & form(k))).TrimEnd("="c)
        Catch ex As Exception
        End Try

        'Get a WebService instance
        Dim oWs As WebService = New WebService
        ' Used as the default; the POST WebService path replaces it with the instance from
        ' LoadExtension.
        oWs.GUIAllowed = True

        'Get caller host (if referer was set)
        Dim chost As String = ""
        Try
            ' UrlReferrer is Nothing without a Referer header, and the resulting exception is
            ' swallowed, so chost stays "".
            chost = HttpContext.Current.Request.UrlReferrer.Host
        Catch ex As Exception
        End Try
        ApplicationHelper.DebugInfo(String.Format(InfoLayer.Globals.GlobalLanguage("S_NEWPROCESS"), chost))

        'Execute specified method of a plugin
        Select Case context_.Request.HttpMethod.ToUpper()

            Case "GET"

                'Execute a dll
                If (context_.Request("e") IsNot Nothing) Then

                    ' Running a method needs "m" plus either a "callback" or a "get" field; any
                    ' other GET with "e" only describes the endpoint.
                    If (context_.Request("m") IsNot Nothing And (IsJSONP() Or IsGet())) Then

                        'Add JSONP or direct GET request pattern
                        sparams = context_.Request("p")
                        If sparams Is Nothing Then
                            ' With no "p" the parameters default to an empty JSON object, so a
                            ' target method that has parameters fails in GetArgs with "Parameter
                            ' missing".
                            sparams = "{}"
                        Else
                            ' Each backslash becomes the literal text %5c before JSON parsing, so
                            ' the deserializer never sees backslash escapes from "p"; for example,
                            ' a\b reaches the method as a%5cb.
                            sparams = sparams.Replace("\", "%5c")
                        End If
                        ' Endpoint names get an "EndPoint." prefix, and the endpoint type is built
                        ' with the global web session and My.Settings as its two constructor
                        ' arguments.
                        LoggingHelper.LogDebug("Executing endpoint: " + context_.Request("e") + " " + context_.Request("m") + ". Params: " & sparams, 0)

                        'Execute
                        ExecuteDll(context_,
                                   "EndPoint." & context_.Request("e"),
                                   context_.Request("m"),
                                   sparams,
                                   Globals.GlobalWebSession,
                                   My.Settings)
                    Else

                        'Output information about a dll
                        Dim m As String = Nothing
                        If (context_.Request("m") IsNot Nothing) Then
                            ' When "m" is given without a "callback" or "get" field, the full
                            ' request URL goes to OutputDll. OutputDll passes it to
                            ' ApplicationHelper.ExecuteEndpoint and writes the result as JSON, not
                            ' HTML.
                            m = context_.Request.Url.ToString()
                        End If
                        ' With no "m", OutputDll lists the endpoint's methods as an HTML page.
                        OutputDll(context_, "EndPoint." & context_.Request("e"), m)

                    End If

                End If

            ' Handles a preflight: it sets headers, ends the request with no body and returns at
            ' once.
            Case "OPTIONS"
                ApplicationHelper.DebugInfo(InfoLayer.Globals.GlobalLanguage("S_SETTINGCORS"))
                ApplicationHelper.SetHeadersNoCache(context_)
                ApplicationHelper.SetHeadersCORS(context_)
                ApplicationHelper.SetHeadersAllowSiteRequest(context_)
                context_.ApplicationInstance.CompleteRequest()
                Return

            Case "POST"
                ' Everything in POST is inside this Try, so any failure below becomes a JSON
                ' ErrorInfo instead of an HTTP error.
                Try

                    'Set allow and cors access
                    ApplicationHelper.SetHeadersAllowSiteRequest(context_)
                    ApplicationHelper.SetHeadersCORS(context_)

                    'Set response content type   
                    context_.Response.ContentType = "application/json"
                    ' The JSON content type is set before branching, so error replies from the
                    ' Catch are JSON as well.
                    context_.Response.ContentEncoding = System.Text.Encoding.UTF8

                    'Execute a dll
                    If (context_.Request("e") IsNot Nothing And context_.Request("m") IsNot Nothing) Then

                        ' Parameters come from one of three sources: the "p" field, the raw
                        ' request body, or, when a "formdata" field exists, all form fields.
                        If context_.Request("formdata") Is Nothing Then
                            sparams = context_.Request("p")
                            If sparams Is Nothing Then

                                ' Read only when "p" is absent; a body such as {"id":5} becomes
                                ' the parameters, and an empty body becomes "{}".
                                Dim streamreader = New System.IO.StreamReader(context_.Request.InputStream)
                                Dim data As String = streamreader.ReadToEnd()
                                If data <> "" Then
                                    'Add raw post method
                                    sparams = data
                                Else
                                    sparams = "{}"
                                End If

                            Else
                                sparams = sparams.Replace("\", "%5c")
                            End If
                        Else

                            'Add alternate form data method
                            Dim dict = New Dictionary(Of String, String)

                            For Each key As String In context_.Request.Form.Keys
                                dict.Add(key, context_.Request.Form(key))
                            Next

                            ' Produces a JSON object whose values are all strings, for example
                            ' {"name":"x","id":"5"}.
                            sparams = New JavaScriptSerializer().Serialize(dict)

                        End If
                        LoggingHelper.LogDebug("Executing endpoint: " + context_.Request("e") + " " + context_.Request("m") + ". Params: " & sparams, 0)

                        'Execute
                        ExecuteDll(context_,
                                           "EndPoint." & context_.Request("e"),
                                           context_.Request("m"),
                                           sparams,
                                           Globals.GlobalWebSession,
                                           My.Settings)

                    Else

                        ' This branch (no "e" or no "m") takes its parameters from the form string
                        ' built at the start, and an empty form is rejected.
                        If sparams = "" Then
                            InfoLayer.Globals.ThrowError("ERR_INVREQ", "", "", "", "")
                        End If

                        'Add host to webservice session
                        If chost Is Nothing Or chost = "" Then
                            ' A Referer host is required here because the session checks below
                            ' compare it with the host stored for the session.
                            InfoLayer.Globals.ThrowError("ERR_INVREQ", "", "", "", "")
                        End If

                        'Add SetupInstance method
                        If context_.Request("m") = "SetupInstance" Then
                            ' SetupInstance, SetupDatabase and LoginCookieExists are handled
                            ' before LoadExtension and before any session, host or client check.
                            SolutionHelper.SetupInstance(
                                GetParam(Of String)(sparams, "name_"),
                                GetParam(Of String)(sparams, "cust_"),
                                GetParam(Of String)(sparams, "dbserver_"),
                                GetParam(Of String)(sparams, "db_")
                                )
                            ApplicationHelper.SendJSONResponse(context_, "")
                            Exit Sub
                        End If

                        'Add SetupDatabase method
                        If context_.Request("m") = "SetupDatabase" Then
                            SolutionHelper.SetupDatabase(
                                CType(GetParam(Of AuthInfo)(sparams, "auth_"), AuthInfo),
                                GetParam(Of String)(sparams, "host_")
                                )
                            ApplicationHelper.SendJSONResponse(context_, "")
                            Exit Sub
                        End If

                        'Add LoginCookieExists method
                        If context_.Request("m") = "LoginCookieExists" Then
                            ' GetParam throws when "instance" is missing, and that exception
                            ' reaches the outer Catch as an ErrorInfo.
                            Dim sinstance As String = GetParam(Of String)(sparams, "instance")
                            sinstance = sinstance.ToLower()
                            ApplicationHelper.SendJSONResponse(context_, ApplicationHelper.LoginCookieExists(sinstance))
                            Exit Sub
                        End If

                        'Get a WebService instance
                        oWs = ApplicationHelper.LoadExtension(CType(GetParam(Of AuthInfo)(sparams, "auth"), AuthInfo))
                        ' The session ID comes from the AuthInfo that LoadExtension received from
                        ' the "auth" parameter.
                        ApplicationHelper.DebugInfo(String.Format(InfoLayer.Globals.GlobalLanguage("S_REQUESTSESSION"), oWs.Auth.SessionID))

                        'Check query
                        Dim methodName As String = context_.Request("m")
                        ApplicationHelper.DebugInfo(String.Format(InfoLayer.Globals.GlobalLanguage("S_QUERYMETHOD"), methodName))
                        ' The plugin's assembly and method names come from the "pluginname" and
                        ' "pluginmethod" fields, without the "EndPoint." prefix. The plugin type
                        ' is built from oWs.Auth and the global web session. This runs before the
                        ' session, host and client checks.
                        If methodName = "ExecutePlugin" Then
                            'Call an extended webservice method
                            ExecuteDll(context_,
                                context_.Request("pluginname"),
                                context_.Request("pluginmethod"),
                                sparams,
                                oWs.Auth,
                                Globals.GlobalWebSession
                            )
                            Exit Sub
                        End If

                        ' Authorize skips the session-existence, host and client checks; every
                        ' other method name has to pass them.
                        If methodName = "Authorize" Then

                        Else
                            'Check if session info is still available, otherwise throw expired message                      
                            If HttpContext.Current.Application(oWs.Auth.SessionID) Is Nothing Then
                                ' An unknown session ID in the Application store ends the request
                                ' with the session-expired message as an ErrorInfo.
                                Throw New Exception(ApplicationHelper.SessionExpiredMessage())
                            End If

                            'Mark call start in app
                            If HttpContext.Current.Application(oWs.Auth.SessionID)(Globals.S_OBJECTS.LASTREQUEST_TIME) Is Nothing Then

                                ' The marker is claimed only when no other call has it set, so a
                                ' call that overlaps with another does not clear the other's
                                ' marker.
                                keepActive = True

                                'Add info about what we are doing to LASTREQUEST
                                Dim stable = ""
                                ' table_ and view_ are optional; for example, method Load with
                                ' table_ T and no view_ records "Load / T" as LASTREQUEST.
                                Try
                                    stable = " / " + Me.GetParam(Of String)(sparams, "table_")
                                Catch ex As Exception
                                End Try
                                Dim sview = ""
                                Try
                                    sview = " / " + Me.GetParam(Of String)(sparams, "view_")
                                Catch ex As Exception
                                End Try

                                Try
                                    HttpContext.Current.Application(oWs.Auth.SessionID)(Globals.S_OBJECTS.LASTREQUEST_TIME) = Now
                                    HttpContext.Current.Application(oWs.Auth.SessionID)(Globals.S_OBJECTS.LASTREQUEST) = methodName + stable + sview
                                Catch ex As Exception
                                End Try

                            End If

                            'Check host and client
                            Try

                                ' The stored host is decrypted with the session's IV and compared
                                ' with the Referer host, ignoring case.
                                Dim shost As String = InfoHelper.DecryptString(HttpContext.Current.Application(oWs.Auth.SessionID)(Globals.S_OBJECTS.HOST), Nothing, HttpContext.Current.Application(oWs.Auth.SessionID)(Globals.S_OBJECTS.IV))
                                If (chost.ToLower <> shost.ToLower) Then
                                    LoggingHelper.LogMessage(String.Format(InfoLayer.Globals.GlobalLanguage("S_INVALIDREQ"), chost.ToLower, shost.ToLower), 0)
                                    Throw New Exception("")
                                End If

                                Dim UserAgent As String = CStr(InfoHelper.DefaultValue(HttpContext.Current.Request.UserAgent, ""))
                                ' CheckString must equal the username followed by the user agent,
                                ' with a missing user agent counted as "".
                                If (oWs.Auth.Username & UserAgent) <> oWs.CheckString Then
                                    Throw New Exception("")
                                End If
                            Catch
                                ' Any failure in these checks, including a decryption error, comes
                                ' out as the same ERR_INVREQ error, which does not say which check
                                ' failed.
                                InfoLayer.Globals.ThrowError("ERR_INVREQ", "", "", "", "")
                            End Try

                        End If

                        Try

                            'Execute
                            If methodName <> "GetNotifications" And methodName <> "GetServerInfo" Then
                                ' Tracing is skipped for GetNotifications and GetServerInfo; the
                                ' Finally block tests the same condition, so each StartTrace is
                                ' paired with one StopTrace.
                                TraceHelper.StartTrace(String.Format("Query - {0}", methodName), "ServiceLayer")
                            End If
                            ' The method is found by name on the loaded WebService instance, and
                            ' GetArgs is given oWs.GetType() so the parameters are matched against
                            ' that same type.
                            ApplicationHelper.SendJSONResponse(context_,
                                oWs.GetType().InvokeMember(
                                methodName,
                                BindingFlags.InvokeMethod, Nothing, oWs,
                                GetArgs(methodName, sparams, oWs.GetType()))
                            )
                            ' The marker is cleared on both success and failure so that a later
                            ' call can claim it. The session entry is checked first because the
                            ' invoked method may have removed it.
                            If keepActive And HttpContext.Current.Application(oWs.Auth.SessionID) IsNot Nothing Then
                                HttpContext.Current.Application(oWs.Auth.SessionID)(Globals.S_OBJECTS.LASTREQUEST_TIME) = Nothing
                            End If

                        Catch ex As Exception
                            If keepActive And HttpContext.Current.Application(oWs.Auth.SessionID) IsNot Nothing Then
                                HttpContext.Current.Application(oWs.Auth.SessionID)(Globals.S_OBJECTS.LASTREQUEST_TIME) = Nothing
                            End If
                            ' Rethrown to the outer Catch, which turns it into an ErrorInfo
                            ' response.
                            Throw ex
                        Finally
                            If methodName <> "GetNotifications" And methodName <> "GetServerInfo" Then
                                TraceHelper.StopTrace()
                            End If
                        End Try


                    End If

                Catch ex As Exception

                    'Make message more friendly
                    If ex.Message = InfoLayer.Globals.GlobalLanguage("SYS_REFLECTERROR") Then
                        ' When the message equals the localized SYS_REFLECTERROR text, the inner
                        ' exception is used instead, so the client sees the invoked method's own
                        ' error.
                        ex = ex.InnerException
                    End If
                    Dim emessage As String = ex.Message

                    Dim notLogging As Boolean = False
                    ' Messages starting with "Scheduled maintenance" are still returned to the
                    ' client but are not logged.
                    If emessage.StartsWith("Scheduled maintenance") Then
                        notLogging = True
                    End If

                    If Not notLogging Then
                        LoggingHelper.LogException(ex, 0)
                    End If

                    If emessage = InfoLayer.Globals.GlobalLanguage("SYS_UNAUTHORIZEDERROR") Then
                        emessage = InfoLayer.Globals.GlobalLanguage("ERR_BADLOGIN")
                    End If

                    'Add inner messages
                    Dim oInnerEx As Exception = ex.InnerException
                    Dim innerCount As Integer = 0
                    ' Appends at most 10 inner messages, each formatted with S_INNERMSG, starting
                    ' from the exception chosen above; a chain of 3 inner exceptions adds 3
                    ' messages.
                    Do While oInnerEx IsNot Nothing And innerCount < 10
                        emessage &= String.Format(InfoLayer.Globals.GlobalLanguage("S_INNERMSG"), oInnerEx.Message)
                        oInnerEx = oInnerEx.InnerException
                        innerCount += 1
                    Loop

                    'Force a serialized error to be returned from the server
                    ApplicationHelper.SendJSONResponse(context_, New ErrorInfo(emessage))

                End Try

            Case Else
                ' Any other verb gets status 404 and no body.
                context_.Response.StatusCode = 404

        End Select

    End Sub

#End Region

#Region " Execute Endpoint Method "

    ''' <summary>
    ''' Looks up name_ plus ".dll" in the G_EXTEND assembly collection and takes the first type that
    ''' has any member named method_. It creates that type with 0, 1 or 2 constructor arguments,
    ''' depending on which optional arguments are Nothing, and invokes the method. The result is
    ''' sent as JSONP when a callback is present, discarded in get mode, and sent as JSON otherwise.
    ''' </summary>
    Private Sub ExecuteDll(ByRef context_ As HttpContext, name_ As String, method_ As String, params_ As String, Optional ByRef cparam1_ As Object = Nothing, Optional ByRef cparam2_ As Object = Nothing)

        Dim oType As Type = Nothing
        Dim dllName As String = name_ & ".dll"

        Try

            LoggingHelper.LogDebug("Loading dll:  " & dllName, 0)

            'Load class in assembly
            Dim oAssemblies As Collection = CType(Globals.GlobalWebSession(Globals.S_OBJECTS.G_EXTEND), Collection)
            ' VB Collection keys ignore case, so the lookup of "EndPoint.X.dll" does not depend on
            ' case.
            If Not oAssemblies.Contains(dllName) Then
                Throw New Exception("Extension not found: " + dllName)
            End If

            'Get class with method method_
            For Each o In CType(oAssemblies.Item(dllName), Assembly).GetTypes()
                ' GetMember matches members of any kind, and the first type in GetTypes order wins
                ' when several types have the name.
                If (o.GetMember(method_).Length <> 0) Then
                    oType = o
                    Exit For
                End If
            Next

            If oType Is Nothing Then
                Throw New Exception(String.Format("Method {0} not found in dll {1}", method_, dllName))
            End If

            ' A "callback" field takes priority over "get" when both are present.
            If Me.IsJSONP() Then

                'Add JSONP support   
                If cparam1_ Is Nothing Then
                    ' When cparam1_ is Nothing the parameterless constructor is used; when only
                    ' cparam2_ is Nothing the one-argument constructor is used. The endpoint type
                    ' therefore needs a constructor that matches what the caller passes.
                    ApplicationHelper.SendJSONPResponse(context_, oType.InvokeMember(method_, BindingFlags.InvokeMethod, Nothing, Activator.CreateInstance(oType), GetArgs(method_, params_, oType)))

                ElseIf cparam2_ Is Nothing Then
                    ApplicationHelper.SendJSONPResponse(context_, oType.InvokeMember(method_, BindingFlags.InvokeMethod, Nothing, Activator.CreateInstance(oType, cparam1_), GetArgs(method_, params_, oType)))

                Else
                    ApplicationHelper.SendJSONPResponse(context_, oType.InvokeMember(method_, BindingFlags.InvokeMethod, Nothing, Activator.CreateInstance(oType, cparam1_, cparam2_), GetArgs(method_, params_, oType)))

                End If

            Else

                If Me.IsGet() Then

                    'Execute in a fire and forget way when using normal GET method
                    If cparam1_ Is Nothing Then
                        ' In get mode the return value is dropped and nothing is written to the
                        ' response.
                        oType.InvokeMember(method_, BindingFlags.InvokeMethod, Nothing, Activator.CreateInstance(oType), GetArgs(method_, params_, oType))

                    ElseIf cparam2_ Is Nothing Then
                        oType.InvokeMember(method_, BindingFlags.InvokeMethod, Nothing, Activator.CreateInstance(oType, cparam1_), GetArgs(method_, params_, oType))

                    Else
                        oType.InvokeMember(method_, BindingFlags.InvokeMethod, Nothing, Activator.CreateInstance(oType, cparam1_, cparam2_), GetArgs(method_, params_, oType))

                    End If

                Else

                    'Add raw post method
                    If cparam1_ Is Nothing Then
                        ApplicationHelper.SendJSONResponse(context_, oType.InvokeMember(method_, BindingFlags.InvokeMethod, Nothing, Activator.CreateInstance(oType), GetArgs(method_, params_, oType)))

                    ElseIf cparam2_ Is Nothing Then
                        ApplicationHelper.SendJSONResponse(context_, oType.InvokeMember(method_, BindingFlags.InvokeMethod, Nothing, Activator.CreateInstance(oType, cparam1_), GetArgs(method_, params_, oType)))

                    Else
                        ApplicationHelper.SendJSONResponse(context_, oType.InvokeMember(method_, BindingFlags.InvokeMethod, Nothing, Activator.CreateInstance(oType, cparam1_, cparam2_), GetArgs(method_, params_, oType)))

                    End If

                End If

            End If

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

#End Region

#Region " Read arguments "

    ''' <summary>
    ''' Builds the positional argument array for method_ on t_ (WebService by default). It reads
    ''' each parameter by its name from the JSON string and picks the deserialization type by
    ''' finding substrings in the parameter type's full name. A parameter type that matches no
    ''' branch is left out of the array.
    ''' </summary>
    Private Function GetArgs(method_ As String, context_ As String, Optional t_ As Type = Nothing) As Object()
        Dim p As Reflection.ParameterInfo = Nothing
        Try

            'Make Nothing methods run on WebService Class
            If (t_ Is Nothing) Then
                t_ = GetType(WebService)
            End If

            'Get arguments
            Dim ret As New ArrayList
            ' GetMethod looks up by name only, so the target method name must be unique on the
            ' type.
            For Each p In t_.GetMethod(method_).GetParameters()

                ' The order of the tests matters: System.DateTime is caught by the "DateTime" test
                ' before "Date", and RecordSetInfo is handled before the ".RecordInfo" test.
                If p.ParameterType.ToString().Contains("AuthInfo") Then

                    ret.Add(GetParam(Of AuthInfo)(context_, p.Name))

                ElseIf p.ParameterType.ToString().Contains("Int32") Then

                    ret.Add(GetParam(Of Int32)(context_, p.Name))

                ElseIf p.ParameterType.ToString().Contains("Int64") Then

                    ret.Add(GetParam(Of Int64)(context_, p.Name))

                ElseIf p.ParameterType.ToString().Contains("String") Then

                    ret.Add(GetParam(Of String)(context_, p.Name))

                ElseIf p.ParameterType.ToString().Contains("Boolean") Then

                    ret.Add(GetParam(Of Boolean)(context_, p.Name))

                ElseIf p.ParameterType.ToString().Contains("Object") Then

                    ret.Add(GetParam(Of Object)(context_, p.Name))

                ElseIf p.ParameterType.ToString().Contains("DateTime") Then

                    ' Both date tests deserialize to Date; the second one catches other type names
                    ' that contain "Date".
                    ret.Add(GetParam(Of Date)(context_, p.Name))

                ElseIf p.ParameterType.ToString().Contains("Date") Then

                    ret.Add(GetParam(Of Date)(context_, p.Name))

                ElseIf p.ParameterType.ToString().Contains("ArrayList") Then

                    ret.Add(GetParam(Of ArrayList)(context_, p.Name))

                ElseIf p.ParameterType.ToString().Contains("RecordSetInfo") Then

                    ret.Add(GetParam(Of RecordSetInfo)(context_, p.Name))

                ElseIf p.ParameterType.ToString().Contains(".RecordInfo") Then
                    ' The dot leaves MultiSetRecordInfo to its own branch below.

                    ret.Add(GetParam(Of RecordInfo)(context_, p.Name))

                ElseIf p.ParameterType.ToString().Contains("TableInfo") Then

                    ret.Add(GetParam(Of TableInfo)(context_, p.Name))

                ElseIf p.ParameterType.ToString().Contains("PageInfo") Then

                    ret.Add(GetParam(Of PageInfo)(context_, p.Name))

                ElseIf p.ParameterType.ToString().Contains("PageActionInfo") Then

                    ret.Add(GetParam(Of PageActionInfo)(context_, p.Name))

                ElseIf p.ParameterType.ToString().Contains("LicenseInfo") Then

                    ret.Add(GetParam(Of LicenseInfo)(context_, p.Name))

                ElseIf p.ParameterType.ToString().Contains("CodeModuleInfo") Then

                    ret.Add(GetParam(Of CodeModuleInfo)(context_, p.Name))

                ElseIf p.ParameterType.ToString().Contains("MultiSetRecordInfo") Then

                    ret.Add(GetParam(Of MultiSetRecordInfo)(context_, p.Name))

                ElseIf p.ParameterType.ToString().Contains("MultiSetArgumentInfo") Then

                    ret.Add(GetParam(Of MultiSetArgumentInfo)(context_, p.Name))

                End If

            Next

            'Return arguments
            Return CType(ret.ToArray(GetType(Object)), Object())

        Catch ex As Exception
            If TypeOf ex Is KeyNotFoundException Then
                ' A missing JSON key shows up as KeyNotFoundException, and p still holds the
                ' parameter being read. For example, Load(id As Int32) with "{}" gives "Parameter
                ' missing from method Load: id".
                Throw New Exception("Parameter missing from method " & method_ & ": " & p.Name)
            Else
                Throw ex
            End If
        End Try

    End Function

    ''' <summary>
    ''' Parses the whole JSON string on each call, takes the value under param_, serializes it again
    ''' and deserializes it as T. This round trip turns nested dictionaries into typed objects; for
    ''' example, {"n":5} with Int32 gives 5. The top level must be a JSON object.
    ''' </summary>
    Private Function GetParam(Of T)(context_ As String, param_ As String) As Object

        Dim js As New JavaScriptSerializer()
        ' Raised to the Int32 maximum so that large payloads are not refused for their length.
        js.MaxJsonLength = Int32.MaxValue
        ' Throws KeyNotFoundException when param_ is absent; GetArgs reports that with the
        ' parameter name.
        Dim vparam As Object = js.Deserialize(Of Object)(context_)(param_)
        Dim vparampar As Object = js.Serialize(vparam)
        Dim vparaminfo As Object = js.Deserialize(Of T)(CStr(vparampar))
        If param_ = "user_" AndAlso TypeOf vparaminfo Is String Then
            ' Only string values of user_ get the SINGLEQUOTE marker turned back into an
            ' apostrophe, so "itSINGLEQUOTEs" becomes "it's".
            vparaminfo = vparaminfo.replace("SINGLEQUOTE", "'")
        End If

        Return vparaminfo

    End Function

#End Region

#Region " OutputDll "

    ''' <summary>
    ''' With url_ set, runs that endpoint URL and writes the JSON result. Without it, lists the
    ''' public members of every type named Main in the assembly, each with a usage link, inside the
    ''' AppMessage page template. Errors are logged and reported as status 404.
    ''' </summary>
    Private Sub OutputDll(context_ As HttpContext, name_ As String, url_ As String)

        'Get class with name_
        Dim dllName As String = name_ & ".dll"
        context_.Response.ContentType = "text/html"
        context_.Response.ContentEncoding = System.Text.Encoding.UTF8

        Try

            'Get URL
            Dim sURL As String = ApplicationHelper.GetURL()

            'Execute dll
            LoggingHelper.LogDebug("Output dll: " & dllName, 0)

            'Execute an endpoint and output URL content
            If url_ IsNot Nothing Then
                Dim oInfo As SolutionInfo = ApplicationHelper.ExecuteEndpoint(Of SolutionInfo)(url_, 10000)
                context_.Response.Write(ApplicationHelper.ToJSON(oInfo))
                Exit Sub
            End If

            'Load class in assembly
            Dim oAssemblies As Collection = CType(Globals.GlobalWebSession(Globals.S_OBJECTS.G_EXTEND), Collection)
            ' A name that is not in the collection throws, which ends in the 404 branch.
            Dim oAssembly As Assembly = oAssemblies.Item(dllName)
            ' The prefix is removed for the title and links, so "EndPoint.Foo" with method Bar
            ' gives the link sURL & "q/?e=Foo&m=Bar".
            name_ = name_.Replace("EndPoint.", "")

            'Get class with method n
            Dim s As String = "<span style='font-size: 12pt; line-height: 1.5;'><h3>Methods</h3>"
            Dim found As Boolean = False
            For Each o As Type In oAssembly.GetTypes()
                If o.Name = "Main" Then
                    found = True
                    For Each p In o.GetMembers()
                        ' Leaves out the listed Object members and the constructor, and the next
                        ' test also leaves out any name containing "Check".
                        If Not InfoHelper.TextIn("ToString,Equals,GetHashCode,GetType,.ctor", p.Name, ",", False) Then
                            If (Not p.Name.Contains("Check")) Then
                                s += "<p>" & Me.GetSignature(p) & "<br/><small><i>" & sURL & "q/?e=" & name_ & "&m=" & p.Name & "</i></small></p>"
                            End If
                        End If
                    Next
                End If
            Next
            s += "</span>"

            'Show message page
            ApplicationHelper.OutputPageTemplate(context_, "AppMessage", _
               New PageParameter() {
                   New PageParameter("TITLE", name_),
                   New PageParameter("MESSAGE", s),
                   New PageParameter("ICON", "environment_network")
               }, "text/html")

            ' The check runs after the page has been written, so an assembly without Main still
            ' gets the page, followed by the log entry and status 404.
            If Not found Then
                Throw New Exception("Main class not found in " & name_ & " Endpoint.")
            End If

        Catch ex As Exception

            'Return 404 code
            LoggingHelper.LogException(ex, 0)
            context_.Response.StatusCode = 404

        End Try

    End Sub

    ''' <summary>
    ''' For example, Bar(id As Int32) returning String gives "Bar(id AS Int32) AS String", using
    ''' short type names.
    ''' </summary>
    Private Function GetSignature(mi As MethodInfo) As String

        Dim s As String = mi.Name & "("
        Dim params As New ArrayList
        For Each p In mi.GetParameters
            params.Add(p.Name & " AS " & p.ParameterType.Name)
        Next
        s &= String.Join(", ", params.ToArray()) & ") AS " & mi.ReturnType.Name
        Return s

    End Function

#End Region

#Region " IsJSONP "

    Private Function IsJSONP() As Boolean
        ' The HttpRequest indexer searches the query string, form, cookies and server variables,
        ' and an empty "callback=" still counts as present.
        If HttpContext.Current.Request("callback") IsNot Nothing Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Function IsGet() As Boolean
        ' Like IsJSONP, this checks only whether a "get" field exists, not its value.
        If HttpContext.Current.Request("get") IsNot Nothing Then
            Return True
        Else
            Return False
        End If
    End Function

#End Region

End Class
