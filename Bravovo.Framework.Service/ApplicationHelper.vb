Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web
Imports System.Reflection
Imports System.Xml.Serialization
Imports System.Web.Script.Serialization
Imports Bravovo.Framework.InfoLayer
Imports Bravovo.Framework.LoggingLayer

''' <summary>
''' Shared helpers of the web service: paths and URLs under the web root, JSON and header helpers,
''' system pages, instance files, extension assemblies, uploaded files, login cookies, sessions in
''' Application state and record batches. Shared state lives in GlobalWebSession slots (G_EXTEND,
''' G_FILES, G_CLEANING) and in Application entries holding session arrays.
''' </summary>
Public Module ApplicationHelper

#Region "Paths and URLs"

    'Physical folder of the web root (also usable in Application_Start).
    Private Function WebRoot() As String
        ' AppDomainAppPath is set under ASP.NET hosting; outside it the AppDomain base folder is
        ' used instead.
        If HttpRuntime.AppDomainAppPath IsNot Nothing Then Return HttpRuntime.AppDomainAppPath
        Return AppDomain.CurrentDomain.BaseDirectory
    End Function

    'Site base URL, ending with "/".
    Public Function GetURL() As String
        ' With no current request there is no host to read, so callers get an empty base and build
        ' relative URLs.
        If HttpContext.Current Is Nothing Then Return ""
        Dim req_ As HttpRequest = HttpContext.Current.Request
        ' GetLeftPart gives scheme, host and port; ApplicationPath "/app" then adds "/app/", while
        ' ApplicationPath "/" trims to "" so only "/" is added.
        Return req_.Url.GetLeftPart(UriPartial.Authority) & req_.ApplicationPath.TrimEnd("/"c) & "/"
    End Function

    Public Function GetUID() As String
        ' Format "N" gives 32 hex digits without hyphens.
        Return Guid.NewGuid().ToString("N")
    End Function

    Public Function IconTableName() As String
        Return "VT$Icon"
    End Function

    Public Function WindowsUser() As String
        Try
            Dim user_ = HttpContext.Current.User
            ' Only an authenticated WindowsIdentity yields a name; forms or anonymous users give
            ' "", and so does any exception, such as there being no current HttpContext.
            If user_ IsNot Nothing AndAlso user_.Identity.IsAuthenticated AndAlso TypeOf user_.Identity Is System.Security.Principal.WindowsIdentity Then
                Return user_.Identity.Name
            End If
        Catch ex As Exception
        End Try
        Return ""
    End Function

    Public Sub DebugInfo(ByVal message_ As String)
        LoggingHelper.LogDebug(message_, 0)
    End Sub

    'Replaces the %...% variables of served text files.
    Public Function ProcessVaraiables(ByVal text_ As String) As String
        If text_ Is Nothing Then Return ""
        ' Only %SERVERADDRESS% is handled; other %...% markers stay in the text for
        ' OutputPageTemplate's parameters.
        If text_.Contains("%SERVERADDRESS%") Then text_ = text_.Replace("%SERVERADDRESS%", GetURL())
        Return text_
    End Function

#End Region

#Region "JSON and responses"

    Private Function Serializer() As JavaScriptSerializer
        ' A new serializer per call, with MaxJsonLength raised to its maximum so large payloads
        ' are not refused by the default length limit.
        Return New JavaScriptSerializer() With {.MaxJsonLength = Int32.MaxValue}
    End Function

    Public Function ToJSON(ByVal obj_ As Object) As String
        Return Serializer().Serialize(obj_)
    End Function

    Public Function FromJSON(Of T)(ByVal json_ As String) As T
        Return Serializer().Deserialize(Of T)(json_)
    End Function

    Public Sub SendJSONResponse(ByVal context_ As HttpContext, ByVal data_ As Object)
        context_.Response.ContentType = "application/json"
        context_.Response.ContentEncoding = Encoding.UTF8
        context_.Response.Write(ToJSON(data_))
    End Sub

    Public Sub SendJSONPResponse(ByVal context_ As HttpContext, ByVal data_ As Object)
        context_.Response.ContentType = "application/javascript"
        context_.Response.ContentEncoding = Encoding.UTF8
        ' The callback name is taken from the request as sent; with none, the text starts directly
        ' with "(".
        context_.Response.Write(context_.Request("callback") & "(" & ToJSON(data_) & ");")
    End Sub

    Public Function AllowGZip(ByVal context_ As HttpContext) As Boolean
        Dim enc_ As String = context_.Request.Headers("Accept-Encoding")
        ' Case-insensitive substring test: "gzip, deflate, br" gives True; a missing header gives
        ' False.
        Return enc_ IsNot Nothing AndAlso enc_.ToLower().Contains("gzip")
    End Function

    'Writes text or bytes; static_ marks UTF-8 text read from a static file.
    Public Sub SendResponse(ByVal context_ As HttpContext, ByVal data_ As Object, ByVal zip_ As Boolean, Optional ByVal static_ As Boolean = False)
        If static_ Then context_.Response.ContentEncoding = Encoding.UTF8
        If zip_ AndAlso AllowGZip(context_) Then
            ' The GZip filter wraps the response stream before anything is written, and
            ' Content-Encoding is only sent when the filter is in place, so the client knows to
            ' inflate the body.
            context_.Response.Filter = New Compression.GZipStream(context_.Response.Filter, Compression.CompressionMode.Compress)
            context_.Response.AppendHeader("Content-Encoding", "gzip")
        End If
        ' Byte arrays go out unchanged; any other value goes through CStr, so Nothing writes an
        ' empty body.
        If TypeOf data_ Is Byte() Then
            context_.Response.BinaryWrite(CType(data_, Byte()))
        Else
            context_.Response.Write(CStr(data_))
        End If
    End Sub

    Public Sub SetHeadersNoCache(ByVal context_ As HttpContext)
        context_.Response.Cache.SetCacheability(HttpCacheability.NoCache)
        context_.Response.Cache.SetNoStore()
        ' An expiry a day in the past, together with NoCache and no-store, marks the reply as
        ' already stale.
        context_.Response.Cache.SetExpires(DateTime.Now.AddDays(-1))
    End Sub

    Public Sub SetHeadersCORS(ByVal context_ As HttpContext)
        Dim headers_ As String = context_.Request.Headers("Access-Control-Request-Headers")
        context_.Response.AppendHeader("Access-Control-Allow-Methods", "GET, POST, OPTIONS")
        ' Echoes the headers the preflight asked for, falling back to Content-Type when it asked
        ' for none; Max-Age 86400 lets the browser reuse the preflight for one day.
        context_.Response.AppendHeader("Access-Control-Allow-Headers", If(headers_, "Content-Type"))
        context_.Response.AppendHeader("Access-Control-Max-Age", "86400")
    End Sub

    Public Sub SetHeadersAllowSiteRequest(ByVal context_ As HttpContext)
        Dim origin_ As String = context_.Request.Headers("Origin")
        ' Without an Origin header any origin is allowed but credentials are not; with one, that
        ' origin is echoed and credentials allowed, because browsers refuse credentials alongside
        ' the "*" wildcard.
        If origin_ Is Nothing OrElse origin_ = "" Then
            context_.Response.AppendHeader("Access-Control-Allow-Origin", "*")
        Else
            context_.Response.AppendHeader("Access-Control-Allow-Origin", origin_)
            context_.Response.AppendHeader("Access-Control-Allow-Credentials", "true")
        End If
    End Sub

    Public Function SessionExpiredMessage() As String
        ' The ERR_DBLOSTCONNECTION text is a format string whose {0} receives the APP_NAME text.
        Return String.Format(InfoLayer.Globals.GlobalLanguage("ERR_DBLOSTCONNECTION"), InfoLayer.Globals.GlobalLanguage("APP_NAME"))
    End Function

#End Region

#Region "Pages"

    'Renders Pages\<template>.htm, replacing %KEY% (or {KEY}) by each parameter.
    Public Sub OutputPageTemplate(ByVal context_ As HttpContext, ByVal template_ As String, ByVal params_ As PageParameter(), ByVal contentType_ As String)
        ' ProcessVaraiables runs first, so %SERVERADDRESS% is filled before the parameters are
        ' applied.
        Dim html_ As String = ProcessVaraiables(FileHelper.ReadTextFile(Path.Combine(WebRoot(), "Pages", template_ & ".htm")))
        For Each p_ As PageParameter In params_
            ' Parameters are applied in array order, each as %KEY% and as {KEY}; a value
            ' containing a later parameter's marker is replaced too, e.g. a TITLE of "{MESSAGE}"
            ' ends up showing the MESSAGE value.
            html_ = html_.Replace("%" & p_.Key & "%", p_.Value).Replace("{" & p_.Key & "}", p_.Value)
        Next
        context_.Response.ContentType = contentType_
        context_.Response.ContentEncoding = Encoding.UTF8
        context_.Response.Write(html_)
    End Sub

    Private Sub OutputMessage(ByVal context_ As HttpContext, ByVal title_ As String, ByVal message_ As String, ByVal icon_ As String)
        ' Fills the AppMessage template's TITLE, MESSAGE and ICON markers.
        OutputPageTemplate(context_, "AppMessage", {New PageParameter("TITLE", title_), New PageParameter("MESSAGE", message_), New PageParameter("ICON", icon_)}, "text/html")
    End Sub

    'Serves the numbered system pages (Globals.S_PAGES).
    Public Sub OuputPage(ByVal context_ As HttpContext, ByVal pageId_ As Integer, ByVal instance_ As String, ByVal mobile_ As String)
        ' No system page may be cached, so this is set before the Select chooses a page.
        context_.Response.Cache.SetCacheability(HttpCacheability.NoCache)
        Select Case pageId_
            Case S_PAGES.ERR_LANGUAGE
                OutputMessage(context_, "Language", "The language file (Language.lang) could not be loaded.", "mdi-alert")
            Case S_PAGES.ERR_BROWSER
                OutputMessage(context_, "Browser", "This browser is not supported.", "mdi-alert")
            Case S_PAGES.ERR_CDN
                OutputMessage(context_, "Scripts", "The script files could not be loaded.", "mdi-alert")
            Case S_PAGES.ERR_SERVER
                OutputMessage(context_, "Server", "The server could not be reached.", "mdi-alert")
            Case S_PAGES.FILE_NOT_FOUND
                ' The status is set first, so the not-found message is still rendered, with 404.
                context_.Response.StatusCode = 404
                OutputMessage(context_, "Not Found", "The file was not found.", "mdi-alert")
            Case S_PAGES.ENGINE
                OutputMessage(context_, "Engine", "Version " & InfoHelper.STR_VERSION, "mdi-information")
            Case S_PAGES.API
                Dim s_ As String = ""
                For Each a_ As Assembly In Extensions()
                    Dim n_ As String = a_.GetName().Name
                    ' The single-line If covers both statements after the colon, so only
                    ' assemblies named EndPoint.* are listed; Substring(9) drops "EndPoint.", e.g.
                    ' "EndPoint.Server" becomes the link q/?e=Server.
                    If n_.StartsWith("EndPoint.") Then n_ = n_.Substring(9) : s_ &= "<p><a href='" & GetURL() & "q/?e=" & n_ & "'>" & n_ & "</a></p>"
                Next
                OutputMessage(context_, "API", If(s_ = "", "No endpoints are loaded.", s_), "environment_network")
            Case S_PAGES.INSTALL
                OutputMessage(context_, "Install", InstallForm(), "mdi-database")
            Case S_PAGES.SSL_REDIRECT
                context_.Response.StatusCode = 301
                ' Example: for instance "demo" with mobile_ "true", the target is the base URL
                ' with "https:" in place of "http:" followed by "demo?mobile=true"; any other
                ' mobile_ value adds no query.
                context_.Response.RedirectLocation = GetURL().Replace("http:", "https:") & instance_ & If(mobile_ = "true", "?mobile=true", "")
            Case S_PAGES.APP_CACHE, S_PAGES.MOBILE_CACHE
                Dim inst_ As InstanceInfo = LoadInstance(instance_)
                context_.Response.ContentType = "text/cache-manifest"
                ' Writes e.g. "CACHE MANIFEST", "# demo 1.4 mobile", "NETWORK:", "*" on separate
                ' lines; the instance version sits in the comment line, so a new version changes
                ' the manifest text, and an unknown instance leaves the version empty.
                context_.Response.Write("CACHE MANIFEST" & vbLf & "# " & instance_ & " " & If(inst_ Is Nothing, "", inst_.Version) & If(pageId_ = S_PAGES.MOBILE_CACHE, " mobile", "") & vbLf & "NETWORK:" & vbLf & "*" & vbLf)
            Case Else
                ' Unknown page numbers get 404 with no body.
                context_.Response.StatusCode = 404
        End Select
    End Sub

    'Form that runs the setup methods SetupInstance and SetupDatabase of the query handler.
    Private Function InstallForm() As String
        ' The form posts SetupInstance, then SetupDatabase only after the first succeeds, each to
        ' q/?m=<method> with a URL-encoded JSON body; a reply carrying Message is shown as the
        ' error, and returning false stops the browser's own form submit.
        Dim f_ As String = "<form id='bfi' onsubmit='return bfInstall(this)'>"
        For Each n_ As String In {"Instance", "Customer", "Server", "Database", "Username", "Password"}
            f_ &= "<p>" & n_ & "<br/><input name='" & n_ & "'" & If(n_ = "Password", " type='password'", "") & "/></p>"
        Next
        Return f_ & "<p><button type='submit'>Install</button> <span id='bfr'></span></p></form><script>" &
            "function bfInstall(f){var v=function(n){return f.elements[n].value;};" &
            "var q=function(m,o){return fetch('" & GetURL() & "q/?m='+m,{method:'POST',headers:{'Content-Type':'application/x-www-form-urlencoded'},body:encodeURIComponent(JSON.stringify(o))}).then(function(r){return r.json();}).then(function(j){if(j&&j.Message)throw new Error(j.Message);return j;});};" &
            "var r=document.getElementById('bfr');r.textContent='Installing...';" &
            "q('SetupInstance',{name_:v('Instance'),cust_:v('Customer'),dbserver_:v('Server'),db_:v('Database')})" &
            ".then(function(){return q('SetupDatabase',{auth_:{Instance:v('Instance'),Username:v('Username'),Password:v('Password')},host_:location.hostname});})" &
            ".then(function(){r.textContent='Done.';},function(e){r.textContent=e.message;});return false;}</script>"
    End Function

#End Region

#Region "Language and instances"

    Public Function LoadLanguage() As Collection
        Try
            Dim info_ As LanguageInfo
            Using rdr_ As New StreamReader(Path.Combine(WebRoot(), "Language.lang"))
                info_ = CType(New XmlSerializer(GetType(LanguageInfo)).Deserialize(rdr_), LanguageInfo)
            End Using
            Dim col_ As New Collection
            For Each tc_ As TextConstant In info_.TextConstants.Items
                ' Duplicate IDs keep the first TextConstant, since Collection.Add would throw on
                ' the second.
                If Not col_.Contains(tc_.ID) Then col_.Add(tc_, tc_.ID)
            Next
            Return col_
        Catch ex As Exception
            LoggingHelper.LogException(ex, 0)
            Return Nothing
        End Try
    End Function

    'Instances are kept as Instances\<name>.xml (XmlSerializer of InstanceInfo).
    Private Function InstanceFile(ByVal name_ As String) As String
        ' Names that are empty or contain ".." or a slash of either kind give Nothing. The name is
        ' lower-cased, so "Demo" and "demo" both map to Instances\demo.xml.
        If name_ Is Nothing OrElse name_ = "" OrElse name_.Contains("..") OrElse name_.IndexOfAny({"/"c, "\"c}) >= 0 Then Return Nothing
        Return Path.Combine(WebRoot(), "Instances", name_.ToLower() & ".xml")
    End Function

    Public Function LoadInstance(ByVal name_ As String) As InstanceInfo
        Dim file_ As String = InstanceFile(name_)
        ' A rejected name and a missing file both give Nothing instead of an exception.
        If file_ Is Nothing OrElse Not File.Exists(file_) Then Return Nothing
        Using rdr_ As New StreamReader(file_)
            Return CType(New XmlSerializer(GetType(InstanceInfo)).Deserialize(rdr_), InstanceInfo)
        End Using
    End Function

    Public Sub SaveInstance(ByVal name_ As String, ByVal instance_ As InstanceInfo)
        Dim file_ As String = InstanceFile(name_)
        If file_ Is Nothing Then Throw New Exception("Invalid instance name: " & name_)
        ' Creates the Instances folder on first save.
        Directory.CreateDirectory(Path.GetDirectoryName(file_))
        Dim sw_ As New Utf8StringWriter()
        ' BeginExportInstance and EndExportInstance bracket the serialization; the Finally ends
        ' the export even when Serialize throws, and the file is written only after serialization
        ' succeeded.
        instance_.BeginExportInstance()
        Try
            Dim xs_ As New XmlSerializer(GetType(InstanceInfo))
            xs_.Serialize(sw_, instance_)
        Finally
            instance_.EndExportInstance()
        End Try
        FileHelper.SaveTextFile(file_, sw_.ToString(), Encoding.UTF8)
    End Sub

    Public Function PrintInstances() As String
        Dim dir_ As New DirectoryInfo(Path.Combine(WebRoot(), "Instances"))
        If Not dir_.Exists Then Return "No instances are installed."
        Dim s_ As String = ""
        For Each f_ As FileInfo In dir_.GetFiles("*.xml")
            Dim n_ As String = Path.GetFileNameWithoutExtension(f_.Name)
            ' The file name is URL-encoded for the link and HTML-encoded for its text; with no xml
            ' files the message below is shown instead.
            s_ &= "<p><a href='" & GetURL() & HttpUtility.UrlPathEncode(n_) & "'>" & HttpUtility.HtmlEncode(n_) & "</a></p>"
        Next
        Return If(s_ = "", "No instances are installed.", s_)
    End Function

#End Region

#Region "Extensions"

    'Assemblies Extensions\Extend.*.dll and Extensions\EndPoint.*.dll, keyed by file name (global slot 9).
    Private Function Extensions() As Collection
        ' Created lazily, so a call before LoadExtensions sees an empty collection.
        If GlobalWebSession(S_OBJECTS.G_EXTEND) Is Nothing Then GlobalWebSession(S_OBJECTS.G_EXTEND) = New Collection
        Return CType(GlobalWebSession(S_OBJECTS.G_EXTEND), Collection)
    End Function

    Public Sub LoadExtensions(ByVal root_ As String)
        Dim col_ As New Collection
        Dim dir_ As New DirectoryInfo(Path.Combine(root_, "Extensions"))
        If dir_.Exists Then
            For Each f_ As FileInfo In dir_.GetFiles("*.dll")
                ' Only files starting with the Extend or EndPoint prefixes are loaded, each from
                ' its bytes read into memory; one that fails to load is logged and skipped, and
                ' the rest still load.
                If f_.Name.StartsWith(InfoHelper.STR_NAMESPACE_EXTEND) Or f_.Name.StartsWith(InfoHelper.STR_NAMESPACE_ENDPOINT) Then
                    Try
                        col_.Add(Assembly.Load(File.ReadAllBytes(f_.FullName)), f_.Name)
                    Catch ex As Exception
                        LoggingHelper.LogException(ex, 0)
                    End Try
                End If
            Next
        End If
        'The program's own endpoint q/?e=Server.
        If Not col_.Contains(InfoHelper.STR_NAMESPACE_ENDPOINT & "Server.dll") Then col_.Add(GetType(EndPoint.Server.Main).Assembly, InfoHelper.STR_NAMESPACE_ENDPOINT & "Server.dll")
        ' The slot is replaced by the complete collection in one assignment instead of being
        ' filled in place.
        GlobalWebSession(S_OBJECTS.G_EXTEND) = col_
    End Sub

    'The WebService working on the session of auth_.
    Public Function LoadExtension(ByVal auth_ As AuthInfo) As WebService
        ' A new WebService per call, given only the login and GUI permission; nothing from the
        ' extension collection is used here.
        Dim ws_ As New WebService()
        ws_.Auth = auth_
        ws_.GUIAllowed = True
        Return ws_
    End Function

#End Region

#Region "Files"

    'Files live in the global file list (slot 6): {ApplicationFileInfo, base64 String or String() chunks of a data URL}.
    Private Function Files() As Collection
        ' Expired uploads are dropped on every access. The loop runs from the end so removing
        ' index i_ does not shift entries still to be checked.
        If GlobalWebSession(S_OBJECTS.G_FILES) Is Nothing Then GlobalWebSession(S_OBJECTS.G_FILES) = New Collection
        Dim col_ As Collection = CType(GlobalWebSession(S_OBJECTS.G_FILES), Collection)
        For i_ As Integer = col_.Count To 1 Step -1
            If CType(col_(i_)(0), ApplicationFileInfo).Expires < Now Then col_.Remove(i_)
        Next
        Return col_
    End Function

    Private Function FileData(ByVal file_ As Object()) As String
        Dim data_ As String
        ' Chunk arrays are joined in order; a data URL keeps only what follows "base64,", e.g.
        ' "data:text/plain;base64,AAAA" gives "AAAA" (7 is the length of "base64,").
        If TypeOf file_(1) Is String() Then data_ = String.Join("", CType(file_(1), String())) Else data_ = CStr(file_(1))
        If data_.Contains("base64,") Then data_ = data_.Substring(data_.IndexOf("base64,") + 7)
        Return data_
    End Function

    Public Function GetFile(ByVal name_ As String) As Object()
        Dim col_ As Collection = Files()
        ' A missing name throws, and so does an expired one, since Files() has already pruned it.
        If Not col_.Contains(name_) Then Throw New Exception("File not found: " & name_)
        Return CType(col_(name_), Object())
    End Function

    Public Function DownloadFile(ByVal name_ As String) As Object()
        Dim file_ As Object() = GetFile(name_)
        Return New Object() {file_(0), FileData(file_)}
    End Function

    Public Function CreateFileForUpload(ByVal name_ As String, ByVal length_ As Long, ByVal chunks_ As String(), ByVal mime_ As String) As ApplicationFileInfo
        ' The upload lives 60 minutes from creation; each UploadChunk restarts that period.
        Dim info_ As New ApplicationFileInfo(name_, length_) With {.MimeType = mime_, .Expires = Now.AddMinutes(60)}
        Dim col_ As Collection = Files()
        ' Creating an upload under an existing name discards the previous one.
        If col_.Contains(name_) Then col_.Remove(name_)
        col_.Add(New Object() {info_, chunks_}, name_)
        Return info_
    End Function

    Public Function UploadChunk(ByVal name_ As String, ByVal chunk_ As Integer, ByVal data_ As String) As String
        Dim file_ As Object() = GetFile(name_)
        ' chunk_ is a zero-based index into the array given to CreateFileForUpload; writing into
        ' it changes the stored entry, and an index past its end throws.
        CType(file_(1), String())(chunk_) = data_
        CType(file_(0), ApplicationFileInfo).Expires = Now.AddMinutes(60)
        Return name_
    End Function

    Public Function DownloadChunk(ByVal name_ As String, ByVal chunk_ As Integer, ByVal chunkSize_ As Integer) As String
        Dim data_ As String = FileData(GetFile(name_))
        ' The start is computed in Long so chunk_ times chunkSize_ cannot overflow Integer. With
        ' 2500 characters and size 1000, chunk 2 starts at 2000 and returns 500 characters, and
        ' chunk 3 starts at 3000 and returns "".
        Dim start_ As Long = CLng(chunk_) * chunkSize_
        If start_ >= data_.Length Then Return ""
        Return data_.Substring(CInt(start_), Math.Min(chunkSize_, data_.Length - CInt(start_)))
    End Function

    'Writes the source of a TABL/PAGE object as XML into the solution's repo folder.
    Public Sub ExportObjectSource(ByVal transaction_ As Object, ByVal license_ As LicenseInfo, ByVal type_ As String, ByVal name_ As String, ByVal repoFolder_ As Object)
        ' The type and name are placed into the CONST() filter as given; the transaction and
        ' licence pass straight through to ExportObjects.
        Dim objs_ As ObjectsInfo = DataLayer.DataHelper.ExportObjects("WHERE(Type=CONST(" & type_ & "),Name=CONST(" & name_ & "))", True, transaction_, license_)
        Dim sw_ As New Utf8StringWriter()
        Dim xs_ As New XmlSerializer(GetType(ObjectsInfo))
        xs_.Serialize(sw_, objs_)
        ' Characters not allowed in file names become "_", e.g. type "PAGE" and name
        ' "Sales/Orders" give "PAGE Sales_Orders.xml".
        Dim fileName_ As String = type_ & " " & name_ & ".xml"
        For Each c_ As Char In Path.GetInvalidFileNameChars()
            fileName_ = fileName_.Replace(c_, "_"c)
        Next
        Directory.CreateDirectory(CStr(repoFolder_))
        FileHelper.SaveTextFile(Path.Combine(CStr(repoFolder_), fileName_), sw_.ToString(), Encoding.UTF8)
    End Sub

#End Region

#Region "HTTP requests"

    Public Function SendRequest(ByVal uri_ As Uri, ByVal body_ As String, ByVal contentType_ As String, ByVal method_ As String, ByVal timeout_ As Integer) As String
        Dim req_ As HttpWebRequest = CType(WebRequest.Create(uri_), HttpWebRequest)
        req_.Method = method_
        req_.Timeout = timeout_
        req_.ContentType = contentType_
        ' Requests to a loopback address skip the proxy.
        If uri_.IsLoopback Then req_.Proxy = Nothing
        If method_.ToUpper() <> "GET" Then
            ' Only non-GET methods send a body, as UTF-8, with Nothing sending zero bytes;
            ' ContentLength is set before the request stream is opened.
            Dim bytes_ As Byte() = Encoding.UTF8.GetBytes(If(body_, ""))
            req_.ContentLength = bytes_.Length
            Using s_ As Stream = req_.GetRequestStream()
                s_.Write(bytes_, 0, bytes_.Length)
            End Using
        End If
        ' The reply is read as UTF-8 whatever charset it declares; a non-success status makes
        ' GetResponse throw WebException.
        Using resp_ As WebResponse = req_.GetResponse(), rdr_ As New StreamReader(resp_.GetResponseStream(), Encoding.UTF8)
            Return rdr_.ReadToEnd()
        End Using
    End Function

    'Calls an endpoint (POST for q/?e=... URLs, GET otherwise) and reads its JSON (or XML) answer as T.
    Public Function ExecuteEndpoint(Of T)(ByVal url_ As String, ByVal timeout_ As Integer) As T
        ' URLs containing "?e=" are POSTed with an empty form body and others fetched with GET;
        ' the reply is trimmed so leading whitespace does not hide its format.
        Dim text_ As String = SendRequest(New Uri(url_), "", "application/x-www-form-urlencoded", If(url_.Contains("?e="), "POST", "GET"), timeout_).Trim()
        ' A reply starting with "<" is taken as XmlSerializer text of T.
        If text_.StartsWith("<") Then
            Using rdr_ As New StringReader(text_)
                Return CType(New XmlSerializer(GetType(T)).Deserialize(rdr_), T)
            End Using
        End If
        Dim err_ = TryCast(FromJSON(Of Object)(text_), Dictionary(Of String, Object))
        ' A JSON object with exactly one key, Message, is the error form and is thrown, e.g.
        ' {"Message":"Access denied"}; any other JSON is deserialized as T.
        If err_ IsNot Nothing AndAlso err_.Count = 1 AndAlso err_.ContainsKey("Message") Then Throw New Exception(CStr(err_("Message")))
        Return FromJSON(Of T)(text_)
    End Function

    'Renders HTML to PDF with Debian's wkhtmltopdf.
    Public Function HTMLToPDF(ByVal html_ As String, ByVal landscape_ As Boolean) As Byte()
        ' The arguments "- -" make wkhtmltopdf read HTML from standard input and write the PDF to
        ' standard output; "-O Landscape" comes first when landscape_ is set.
        Dim psi_ As New System.Diagnostics.ProcessStartInfo("/usr/bin/wkhtmltopdf", If(landscape_, "-O Landscape ", "") & "--quiet --encoding utf-8 - -")
        psi_.UseShellExecute = False
        psi_.RedirectStandardInput = True
        psi_.RedirectStandardOutput = True
        psi_.RedirectStandardError = True
        ' The offscreen Qt platform lets the tool run without a display.
        psi_.EnvironmentVariables("QT_QPA_PLATFORM") = "offscreen"
        Using p_ As System.Diagnostics.Process = System.Diagnostics.Process.Start(psi_)
            Dim out_ As New MemoryStream()
            ' Both output streams are read asynchronously before the HTML is written, so the
            ' process cannot stall on a full output pipe while this side is still writing its
            ' input.
            Dim read_ = p_.StandardOutput.BaseStream.CopyToAsync(out_)
            Dim err_ = p_.StandardError.ReadToEndAsync()
            ' UTF-8 without a byte order mark; disposing the writer closes standard input, which
            ' tells the tool the HTML has ended.
            Using in_ As New StreamWriter(p_.StandardInput.BaseStream, New UTF8Encoding(False))
                in_.Write(html_)
            End Using
            ' Waits up to 120000 ms, two minutes, and kills the process if it is still running.
            If Not p_.WaitForExit(120000) Then
                p_.Kill()
                Throw New Exception("HTML to PDF timed out.")
            End If
            ' Gives the output copy up to ten more seconds to finish after the process has exited.
            read_.Wait(10000)
            ' An empty PDF is an error, reported with what the tool wrote to standard error.
            If out_.Length = 0 Then Throw New Exception("HTML to PDF failed: " & err_.Result)
            Return out_.ToArray()
        End Using
    End Function

#End Region

#Region "Cookies"

    Public Function CompileCookie(ByVal value_ As String) As String
        ' The encrypted text is what CreateLoginCookie expects as value_ and what
        ' LoadAuthFromCookie decrypts.
        Return InfoHelper.EncryptString(value_)
    End Function

    Public Sub CreateLoginCookie(ByVal name_ As String, ByVal value_ As String)
        ' The name is lower-cased to match LoginCookie's lookup and the value URL-encoded; the
        ' cookie is HttpOnly, lasts 30 days and is limited to the application path.
        Dim c_ As New HttpCookie(name_.ToLower(), HttpUtility.UrlEncode(value_))
        c_.HttpOnly = True
        c_.Expires = Now.AddDays(30)
        c_.Path = HttpContext.Current.Request.ApplicationPath
        HttpContext.Current.Response.Cookies.Add(c_)
    End Sub

    Public Sub RemoveLoginCookie(ByVal name_ As String)
        ' Removal sends the same name and path with an expiry in the past; the browser only
        ' replaces the cookie when both match.
        Dim c_ As New HttpCookie(name_.ToLower(), "")
        c_.Expires = Now.AddDays(-1)
        c_.Path = HttpContext.Current.Request.ApplicationPath
        HttpContext.Current.Response.Cookies.Add(c_)
    End Sub

    Private Function LoginCookie(ByVal instance_ As String) As HttpCookie
        ' Cookies are named by the lower-cased instance plus "2" or "3", e.g. "demo2"; the first
        ' with a non-empty value wins, checking "2" first.
        For Each type_ As String In {"2", "3"}
            Dim c_ As HttpCookie = HttpContext.Current.Request.Cookies(instance_.ToLower() & type_)
            If c_ IsNot Nothing AndAlso c_.Value <> "" Then Return c_
        Next
        Return Nothing
    End Function

    Public Function LoginCookieExists(ByVal instance_ As String) As Boolean
        Return LoginCookie(instance_) IsNot Nothing
    End Function

    'Type 2 (remember me): fills the login from the cookie "user|password|host" or "TOKEN|user|host" of this host.
    Public Sub LoadAuthFromCookie(ByVal auth_ As AuthInfo, ByVal host_ As String, ByRef token_ As TokenInfo)
        ' Only login type 2 reads the cookie; other types return with auth_ untouched.
        If auth_.Type <> 2 Then Return
        Dim c_ As HttpCookie = LoginCookie(auth_.Instance)
        If c_ Is Nothing Then Return
        Dim v_ As String
        Try
            ' A value that cannot be decrypted is ignored and auth_ stays as it was.
            v_ = InfoHelper.DecryptString(HttpUtility.UrlDecode(c_.Value))
        Catch ex As Exception
            Return
        End Try
        Dim first_ As Integer = v_.IndexOf("|")
        Dim last_ As Integer = v_.LastIndexOf("|")
        ' The value needs two separate "|" and its last part must equal host_ in lower case, so a
        ' cookie for another host is ignored. Splitting at the first and last "|" lets the middle
        ' contain "|": "user1|pa|ss|host1" gives password "pa|ss".
        If first_ < 0 OrElse last_ <= first_ OrElse v_.Substring(last_ + 1) <> host_.ToLower() Then Return
        If v_.StartsWith("TOKEN|") Then
            ' Token form: the middle part becomes the upper-cased user name, the login turns into
            ' type 3 with no password and no remember flag, and token_ is set for that user.
            auth_.Username = v_.Substring(first_ + 1, last_ - first_ - 1).ToUpper()
            auth_.Password = ""
            auth_.Type = 3
            auth_.Remember = False
            token_ = New TokenInfo(auth_.Username)
        Else
            auth_.Username = v_.Substring(0, first_)
            auth_.Password = v_.Substring(first_ + 1, last_ - first_ - 1)
        End If
    End Sub

#End Region

#Region "Sessions"

    'Session arrays in Application state.
    Private Function Sessions() As List(Of Object())
        Dim list_ As New List(Of Object())
        Dim app_ As HttpApplicationState = HttpContext.Current.Application
        For Each key_ As String In app_.AllKeys
            Dim s_ As Object() = TryCast(app_(key_), Object())
            ' Session arrays are recognised by a TYPE slot holding "SESSIONTYPE" and a length
            ' reaching SESSIONID; the list is collected first, so callers can disconnect sessions
            ' while walking it.
            If s_ IsNot Nothing AndAlso s_.Length > S_OBJECTS.SESSIONID AndAlso TypeOf s_(S_OBJECTS.TYPE) Is String AndAlso CStr(s_(S_OBJECTS.TYPE)) = "SESSIONTYPE" Then list_.Add(s_)
        Next
        Return list_
    End Function

    Private Sub DisconnectSession(ByVal session_ As Object())
        Dim sid_ As String = CStr(session_(S_OBJECTS.SESSIONID))
        DebugInfo(String.Format(InfoLayer.Globals.GlobalLanguage("S_KILLINGSESSION"), sid_))
        Try
            Dim ws_ As New WebService()
            ' The AuthInfo carries only the session ID, user name and instance taken from the
            ' session array.
            ws_.Auth = New AuthInfo With {.SessionID = sid_, .Username = CStr(session_(S_OBJECTS.USERNAME)), .Instance = CStr(session_(S_OBJECTS.INSTANCE))}
            ws_.Disconnect(False)
        Catch ex As Exception
            ' A failed disconnect is logged so the remaining sessions are still handled.
            LoggingHelper.LogException(ex, 0)
        End Try
    End Sub

    'Disconnects sessions idle longer than their instance's Timeout (minutes); runs at most once a minute.
    Public Sub CleanSessions()
        Dim last_ As Object = GlobalWebSession(S_OBJECTS.G_CLEANING)
        ' G_CLEANING holds the time of the last run; a call within one minute of it returns at
        ' once, and the stamp is set before the work starts.
        If TypeOf last_ Is Date AndAlso Now < CDate(last_).AddMinutes(1) Then Return
        GlobalWebSession(S_OBJECTS.G_CLEANING) = Now
        Dim timeouts_ As New Dictionary(Of String, Integer)
        For Each s_ As Object() In Sessions()
            Try
                ' Sessions with a value in LASTREQUEST_TIME are skipped.
                If s_(S_OBJECTS.LASTREQUEST_TIME) IsNot Nothing Then Continue For
                Dim inst_ As String = CStr(s_(S_OBJECTS.INSTANCE))
                If inst_ Is Nothing Then inst_ = ""
                If Not timeouts_.ContainsKey(inst_) Then
                    Dim info_ As InstanceInfo = LoadInstance(inst_)
                    Dim t_ As Integer = 0
                    ' Each instance's timeout is read once per run; a missing instance, a Timeout
                    ' that is not a whole number, or one of 0 or less means 20 minutes, e.g.
                    ' Timeout "abc" gives 20.
                    If info_ Is Nothing OrElse Not Integer.TryParse(info_.Timeout, t_) OrElse t_ <= 0 Then t_ = 20
                    timeouts_.Add(inst_, t_)
                End If
                ' Idle time equal to the timeout already disconnects: 20 idle minutes against a
                ' timeout of 20.
                If GetIdleMinutes(s_) >= timeouts_(inst_) Then DisconnectSession(s_)
            Catch ex As Exception
                LoggingHelper.LogException(ex, 0)
            End Try
        Next
    End Sub

    Public Sub RemoveSession(ByVal sessionID_ As String)
        ' Application entries are keyed by session ID.
        HttpContext.Current.Application.Remove(sessionID_)
    End Sub

    Public Sub DisconnectAllSessions()
        For Each s_ As Object() In Sessions()
            DisconnectSession(s_)
        Next
    End Sub

    Private Function GetIdleMinutes(ByVal session_ As Object()) As Integer
        If Not TypeOf session_(S_OBJECTS.LASTACCESSED) Is Date Then Return 0
        ' Whole minutes rounded down: 19 minutes 59 seconds gives 19. Without a Date in
        ' LASTACCESSED the session counts as 0 minutes idle and is never timed out.
        Return CInt(Math.Floor((Now - CDate(session_(S_OBJECTS.LASTACCESSED))).TotalMinutes))
    End Function

    'Minutes since the session was last used.
    Public Function GetIdleTime(ByVal auth_ As AuthInfo) As Integer
        Dim s_ As Object() = TryCast(HttpContext.Current.Application(auth_.SessionID), Object())
        If s_ Is Nothing Then Return 0
        Return GetIdleMinutes(s_)
    End Function

    'Milliseconds since 1970-01-01 UTC (JavaScript time).
    Public Function GetServerTimeInMS() As Long
        ' Milliseconds since the Unix epoch in UTC, rounded by CLng to a whole number.
        Return CLng((DateTime.UtcNow - New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalMilliseconds)
    End Function

    'Puts a renewed licence into every session holding the same licence.
    Public Sub UpdateLicense(ByVal license_ As LicenseInfo)
        For Each s_ As Object() In Sessions()
            Dim l_ As LicenseInfo = TryCast(s_(S_OBJECTS.LICENSE), LicenseInfo)
            ' Sessions are matched by licence Code, and the new object replaces the old one in
            ' each matching session array.
            If l_ IsNot Nothing AndAlso l_.Code = license_.Code Then s_(S_OBJECTS.LICENSE) = license_
        Next
    End Sub

    Public Function CreateCache() As Collection
        Return New Collection
    End Function

    'Expands the session variables a view may hold (%USERID%, %INSTANCE%).
    Public Function ViewSubstitute(ByVal auth_ As AuthInfo, ByVal view_ As String) As String
        ' Text without "%" is returned as it is, Nothing included.
        If view_ Is Nothing OrElse Not view_.Contains("%") Then Return view_
        Dim user_ As String = auth_.Username
        If auth_.SessionID <> "" AndAlso HttpContext.Current IsNot Nothing Then
            Dim s_ As Object() = TryCast(HttpContext.Current.Application(auth_.SessionID), Object())
            ' The user name stored in the live session overrides auth_.Username when that session
            ' is found.
            If s_ IsNot Nothing Then user_ = CStr(s_(S_OBJECTS.USERNAME))
        End If
        ' Example: "WHERE(User=CONST(%USERID%))" with user USER1 becomes
        ' "WHERE(User=CONST(USER1))".
        Return view_.Replace("%USERID%", user_).Replace("%INSTANCE%", auth_.Instance)
    End Function

#End Region

#Region "Batches"

    'Applies INS/MOD/DEL records through the service's record methods (in Timestamp order when ordered_); returns the error messages.
    Public Function BatchProcess(ByVal processes_ As ArrayList, ByVal service_ As WebService, ByVal ordered_ As Boolean, ByVal ownTransaction_ As Boolean) As List(Of String)
        Dim messages_ As New List(Of String)
        ' Every item must be a RecordProcessInfo or the Cast fails when enumerated. OrderBy is
        ' stable, so records with equal timestamps keep their list order.
        Dim list_ As IEnumerable(Of RecordProcessInfo) = processes_.Cast(Of RecordProcessInfo)()
        If ordered_ Then list_ = list_.OrderBy(Function(p_) p_.Timestamp)
        ' When ownTransaction_ is False the caller owns the transaction, and this method neither
        ' commits nor rolls back.
        If ownTransaction_ Then service_.BeginTransaction()
        Try
            Dim i_ As Integer = 0
            For Each p_ As RecordProcessInfo In list_.ToList()
                i_ += 1
                ' Progress goes out through MyMessage as position over the total, e.g. "Processing
                ' record 3 of 10".
                service_.MyMessage = "Processing record " & i_.ToString() & " of " & processes_.Count.ToString()
                Try
                    ' An error in one record is caught below and recorded, and the loop goes on to
                    ' the next.
                    Dim rec_ As New RecordSetInfo(p_.Record.Table)
                    rec_.Record = p_.Record
                    Select Case p_.Type
                        Case "INS"
                            p_.Record.NewRecord = True
                            service_.RecordInsert(rec_, False)
                        Case "MOD"
                            p_.Record.NewRecord = False
                            Dim trans_ As Object = service_.GetTransaction()
                            ' MOD reads the stored record matching the incoming record's filter
                            ' and passes the first match as xRecord; a failed lookup becomes that
                            ' record's message.
                            Dim view_ As String = New DataLayer.RecordData(trans_, service_.GetLicense()).GetRecFilter(p_.Record, DataLayer.DataHelper.GetTable(p_.Record.Table, service_.GetLicense(), trans_))
                            rec_.xRecord = DataLayer.DataHelper.FindSet(p_.Record.Table, view_, trans_, service_.GetLicense())(0)
                            service_.RecordModify(rec_)
                        Case "DEL"
                            p_.Record.NewRecord = False
                            ' DEL builds xRecord from the incoming record itself instead of
                            ' reading it from the database.
                            rec_.xRecord = New RecordInfo(p_.Record)
                            service_.RecordDelete(rec_)
                        Case Else
                            Throw New Exception("Unknown batch type " & p_.Type)
                    End Select
                Catch ex As Exception
                    ' Messages read "type table RecID: error", e.g. "MOD Customer 42: ...".
                    messages_.Add(p_.Type & " " & p_.Record.Table & " " & p_.Record.RecID & ": " & ex.Message)
                End Try
            Next
            service_.MyMessage = ""
            ' The transaction is committed even when some records failed; their messages are
            ' returned instead.
            If ownTransaction_ Then service_.CommitTransaction()
        Catch ex As Exception
            ' Only failures outside the per-record handler, such as the commit itself, roll back
            ' and rethrow.
            If ownTransaction_ Then service_.RollbackTransaction()
            Throw
        End Try
        Return messages_
    End Function

#End Region

End Module
