Imports System.Web
Imports Bravovo.Framework.InfoLayer
Imports System.Web.Caching
Imports System.IO

Public Class URLHandler
    Implements IHttpHandler

    ''' <summary>
    ''' Returns True, so ASP.NET may reuse one instance for many requests. Each piece of request
    ''' data stays in locals of ProcessRequest, and the class declares no fields.
    ''' </summary>
    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Routes a request by testing its path in a fixed order: short URL, language check, Pages/,
    ''' site root, ProfileImage, Calendar, File/InlineFile, static files, extension 404, and finally
    ''' the path as an instance name. The first branch that matches writes the response and exits.
    ''' Any exception that escapes a branch is logged by the outer Catch and answered with a 404.
    ''' </summary>
    Sub ProcessRequest(ByVal context_ As HttpContext) Implements IHttpHandler.ProcessRequest
        Try
            Dim response = context_.Response
            ' Defaults every response to public caching for seven days. Branches that serve
            ' per-user or generated content switch this back to NoCache.
            response.Cache.SetCacheability(HttpCacheability.Public)
            response.Cache.SetExpires(DateTime.Now.AddDays(7))

            Dim url = ApplicationHelper.GetURL
            Dim path = context_.Request.Url.AbsolutePath
            Dim query = context_.Request.QueryString
            ' Makes the path relative to the application, comparing case-insensitively. For
            ' example, with ApplicationPath "/app", the URL "/App/Images/x.png" becomes
            ' "/Images/x.png" here and "Images/x.png" after the slash trim below.
            If path.ToLower.StartsWith(context_.Request.ApplicationPath.ToLower) Then
                path = path.Substring(context_.Request.ApplicationPath.Length)
            End If
            If path.StartsWith("/") Then
                path = path.Substring(1)
            End If

            LoggingLayer.LoggingHelper.LogDebug("New request: URL: " & url & ", Path: " & path, 0)

            'SHORTENED URL
            If Not path.Contains("/") Then
                Try
                    Dim processed As String = URLShortenerHelper.ProcessURL(path)
                    If processed IsNot Nothing Then
                        response.StatusCode = 301
                        response.StatusDescription = "Moved Permanently"
                        response.RedirectLocation = processed
                        response.Flush()
                        Exit Sub
                    End If
                Catch ex As Exception

                End Try
            End If

            'LANGUAGE IS NOT LOADED
            If InfoLayer.Globals.Language Is Nothing And Not path.Contains(".png") Then
                Call ApplicationHelper.OuputPage(context_, S_PAGES.ERR_LANGUAGE, "", "")
                Exit Sub
            End If

            'ALLOW GZIP TRANSPORT
            Call ApplicationHelper.AllowGZip(context_)

            'CHECK PATHS AND FILES
            Dim file_path = context_.Request.PhysicalPath
            ' The FileInfo from the mapped physical path supplies Name, Extension and Exists to
            ' the File, Pages, static and 404 branches below.
            Dim file_info = New FileInfo(file_path)

            'PAGES
            If path.StartsWith("Pages/") Then
                Dim page As Integer = 0
                ' The whole file name must parse as an integer. "Pages/1342" gives page 1342,
                ' while "Pages/abc" or "Pages/5.htm" leaves page at 0.
                Call Integer.TryParse(file_info.Name, page)
                Call ApplicationHelper.OuputPage(context_, page, SecurityHelper.SanitizeString(query.Item("instance")), SecurityHelper.SanitizeString(query.Item("mobile")))
                Exit Sub
            End If

            'HOME PAGE
            If path = "" Then
                'REDIRECT TO DEFAULT
                Try
                    ' With a default instance set, a root request that lacks a trailing slash is
                    ' redirected to the base URL plus its original query. One that has the slash
                    ' takes the default instance as its path and continues to the instance branch
                    ' at the end. If reading the setting throws, the path stays "" and the normal
                    ' homepage is served.
                    If My.Settings.DEFAULT_INSTANCE <> "" Then
                        If Not context_.Request.Url.AbsolutePath.EndsWith("/") Then
                            Dim rest As String = context_.Request.ServerVariables("QUERY_STRING")
                            If rest <> "" Then
                                rest = "?" & rest
                            End If
                            context_.Response.StatusCode = 301
                            context_.Response.StatusDescription = "Moved Permanently"
                            context_.Response.RedirectLocation = url & rest
                            context_.Response.Flush()
                            Exit Sub
                        Else
                            path = My.Settings.DEFAULT_INSTANCE
                        End If
                    End If
                Catch ex As Exception

                End Try
                'NORMAL HOMEPAGE
                If path = "" Then
                    ' Pages\Index.htm, when present, replaces the generated list of installed
                    ' instances.
                    If (New FileInfo(context_.Request.PhysicalApplicationPath & "Pages\Index.htm")).Exists Then
                        Call ApplicationHelper.OutputPageTemplate(context_, "Index", New PageParameter() {}, "text/html")
                    Else
                        Call ApplicationHelper.OutputPageTemplate(context_, "AppMessage", {
                                                      New PageParameter("TITLE", "Instances Installed"),
                                                      New PageParameter("MESSAGE", ApplicationHelper.PrintInstances),
                                                      New PageParameter("ICON", "mdi-application")
                                                  }, "text/html")
                    End If
                    Exit Sub
                End If
            End If

            'FILES
            If path.Contains("/ProfileImage/") Then
                ' Segments are counted from the end. For "Acme/ProfileImage/bob", split is
                ' {"Acme","ProfileImage","bob"}, so the user is split(2) and the instance is
                ' split(0). Fewer than three segments throws, and the outer Catch returns a 404.
                Dim split = path.Split("/")
                Dim userName As String = HttpUtility.UrlEncode(SecurityHelper.SanitizeString(split(split.Length - 1)))
                Dim instanceName As String = SecurityHelper.SanitizeString(split(split.Length - 3))
                ' Single quotes in the user name become the literal text SINGLEQUOTE so they
                ' cannot end the quoted value inside the p argument. The endpoint returns the
                ' Base64 image in element 0 and its content type in element 1.
                Dim result As String() = ApplicationHelper.ExecuteEndpoint(Of String())(url & "q/?e=Server&m=ProfileImage&p={instance_: '" & instanceName & "',user_: '" & userName.Replace("'", "SINGLEQUOTE") & "'}", 10000)
                context_.Response.ContentType = result(1)
                context_.Response.Cache.SetCacheability(HttpCacheability.NoCache)
                context_.Response.BinaryWrite(Convert.FromBase64String(result(0)))
                Exit Sub
            End If

            'CALENDAR
            If path.Contains("/Calendar/") Then
                Dim split = path.Split("/")
                ' For "Acme/Calendar/Event/42.ics", id is "42", calendarMethod is "Event" (so
                ' m=EventCalendar), and instance is split(0) = "Acme". The id goes into p without
                ' quotes, while the instance is single-quoted.
                Dim id As String = SecurityHelper.SanitizeString(split(split.Length - 1)).ToLower.Replace(".ics", "")
                Dim calendarMethod As String = SecurityHelper.SanitizeString(split(split.Length - 2))
                Dim instance As String = SecurityHelper.SanitizeString(split(split.Length - 4))
                ' The base URL's scheme is switched to https before CALENDAR_URL is appended.
                Dim calendar As String = ApplicationHelper.ExecuteEndpoint(Of String)(url.Replace("http:", "https:") & My.Settings.CALENDAR_URL & "&m=" & calendarMethod & "Calendar&p={id: " & id & ",instance: '" & instance & "'}", 10000)
                context_.Response.AddHeader("Content-Type", "text/Calendar")
                context_.Response.AddHeader("Content-Disposition", "inline; filename=my_ical.ics")
                context_.Response.AddHeader("Cache-Control", "no-cache, must-revalidate")
                ' An Expires date one year in the past, together with no-cache, makes clients
                ' fetch the calendar again each time.
                context_.Response.AddHeader("Expires", Now.AddYears(-1).ToString("yyyyMMddTHHmmssZ"))
                context_.Response.Cache.SetCacheability(HttpCacheability.NoCache)
                context_.Response.Write(calendar)
                Exit Sub
            End If

            'DOWNLOAD FILE AND INLINE FILE
            If path.StartsWith("File/") Or path.StartsWith("InlineFile/") Then
                Dim name As String = SecurityHelper.SanitizeString(file_info.Name)
                ' Element 0 of the result supplies MimeType through late binding. Element 1 is the
                ' Base64 content, either as one string or as an array of chunks that are joined
                ' before decoding.
                Dim downloadedFile As Object() = ApplicationHelper.DownloadFile(name)
                Dim res As String = ""
                If downloadedFile(1).GetType() Is GetType(String()) Then
                    res = String.Join("", CType(downloadedFile(1), String()))
                Else
                    res = CStr(downloadedFile(1))
                End If
                Dim file As Byte() = Convert.FromBase64String(res)
                context_.Response.Cache.SetCacheability(HttpCacheability.NoCache)
                ' InlineFile/ omits the attachment disposition, so the browser may display the
                ' file instead of saving it.
                If Not path.StartsWith("InlineFile/") Then
                    context_.Response.AppendHeader("Content-Disposition", "attachment; filename=" & name)
                End If
                context_.Response.AppendHeader("Content-Length", file.Length.ToString)
                context_.Response.ContentType = CStr(downloadedFile(0).MimeType)
                context_.Response.BinaryWrite(file)
                context_.Response.Flush()
                Exit Sub
            End If

            'STATIC FILES SINGLETON
            If (file_info.Exists And (path.StartsWith("Images/") Or path.StartsWith("Skins/") Or path.StartsWith("Updates/") Or path.StartsWith("Custom/") Or path.StartsWith("Assets/") Or path.Contains("favicon") Or path.Contains("manifest.json") Or path.Contains("service-worker.js") Or path.Contains("service-worker-mobile.js"))) Then
                context_.Response.ContentType = GetContentTypeFromExt(file_info.Extension)
                ' The extension comparison is case-sensitive, so ".JS" is sent through GetFile as
                ' binary.
                If file_info.Extension = ".js" Or file_info.Extension = ".css" Or file_info.Extension = ".json" Then
                    Dim instance As String = SecurityHelper.SanitizeString(CStr(InfoHelper.DefaultValue(query.Item("instance"), "")))
                    ' With an instance in the query, the %PARAM:...% placeholders in the cached
                    ' text are filled in and the result is never cached. If the instance does not
                    ' load, the version and minify placeholders become empty strings.
                    If instance <> "" Then
                        Dim iv As String = ""
                        Dim minify As String = ""
                        Dim iinfo As InstanceInfo = ApplicationHelper.LoadInstance(instance)
                        If iinfo IsNot Nothing Then
                            iv = iinfo.Version
                            ' MINIFY is "true" when instance caching is not disabled, and "false"
                            ' otherwise.
                            minify = (Not iinfo.DisableCacheValue).ToString.ToLower
                        End If
                        Dim text As String = FileCache.GetTextFile(file_info.FullName)
                        text = text.Replace("%PARAM:INSTANCE%", instance.ToUpper)
                        text = text.Replace("%PARAM:INSTANCEVERSION%", iv)
                        text = text.Replace("%PARAM:MINIFY%", minify)
                        context_.Response.Cache.SetCacheability(HttpCacheability.NoCache)
                        Call ApplicationHelper.SendResponse(context_, text, False, True)
                        Exit Sub
                    Else
                        ' Only the exact name service-worker.js loses the seven-day public
                        ' caching. Every other script, stylesheet or JSON file keeps it.
                        If file_info.Name = "service-worker.js" Then
                            context_.Response.Cache.SetCacheability(HttpCacheability.NoCache)
                        End If
                        Call ApplicationHelper.SendResponse(context_, FileCache.GetTextFile(file_info.FullName), False, True)
                        Exit Sub
                    End If
                Else
                    Call ApplicationHelper.SendResponse(context_, FileCache.GetFile(file_info.FullName), False)
                    Exit Sub
                End If
            End If

            'HANDLE TYPELESS CALLS
            If file_info.Extension <> "" Then
                context_.Response.StatusCode = 404
                Exit Sub
            End If

            Try
                ' The remaining path is treated as an instance name. If LoadInstance returns
                ' Nothing, or any step below throws, control reaches the final 404.
                Dim instance As String = SecurityHelper.SanitizeString(path)
                Dim rest As String = ""

                ' ORGPARAMS is rebuilt only from whitelisted keys. For
                ' "?pageid=5&foo=1&mobile=yes", rest becomes "pageid=5": foo is not listed and
                ' mobile is not "true" or "false".
                For Each key As String In query.AllKeys
                    If ValidateParameter(key, query(key)) Then
                        If rest = "" Then
                            rest &= key & "=" & query(key)
                        Else
                            rest &= "&" & key & "=" & query(key)
                        End If
                    End If
                Next
                rest = SecurityHelper.SanitizeString(rest)
                If HttpContext.Current IsNot Nothing Then
                    rest = HttpContext.Current.Server.HtmlDecode(rest)
                End If
                Dim iinfo As InstanceInfo = ApplicationHelper.LoadInstance(instance)
                If iinfo IsNot Nothing Then
                    instance = instance.ToLower
                    Dim image As String = iinfo.Image
                    If image = "" Then
                        image = "Logo.png"
                    End If
                    If Not image.ToLower.StartsWith("http") Then
                        ' A relative image name is resolved under the application's Images folder.
                        ' An empty name falls back to Logo.png first.
                        image = url & "Images/" & image
                    End If
                    Dim parampage = "App"
                    Dim extraParams As String = ""

                    If query.Item("pageid") IsNot Nothing Then
                        extraParams &= "&pageid=" & SecurityHelper.SanitizeString(query.Item("pageid"))
                    End If

                    If query.Item("recid") IsNot Nothing Then
                        extraParams &= "&rid=" & SecurityHelper.SanitizeString(query.Item("recid"))
                    End If

                    If query.Item("initview") IsNot Nothing Then
                        extraParams &= "&initview=" & SecurityHelper.SanitizeString(query.Item("initview"))
                    End If

                    If query.Item("frame") IsNot Nothing Then
                        ' A frame value other than true or false throws, which the inner Catch
                        ' logs before the request ends as 404. Without a frame parameter the page
                        ' is sent with X-Frame-Options DENY, which forbids embedding it in a
                        ' frame.
                        If Not ValidateParameter("frame", query.Item("frame")) Then Throw New Exception("")
                        parampage = "AppFrame"
                        extraParams &= "&frame=" & SecurityHelper.SanitizeString(query.Item("frame"))
                    Else
                        context_.Response.AddHeader("X-Frame-Options", "DENY")
                    End If

                    If query.Item("user") IsNot Nothing Then
                        extraParams &= "&user=" & SecurityHelper.SanitizeString(query.Item("user"))
                    End If

                    ' pass, returnurl and custom reach PAGEPARAMS only. ValidateParameter rejects
                    ' these keys, so they never appear in ORGPARAMS.
                    If query.Item("pass") IsNot Nothing Then
                        extraParams &= "&pass=" & SecurityHelper.SanitizeString(query.Item("pass"))
                    End If

                    If query.Item("debug") IsNot Nothing AndAlso ValidateParameter("debug", query.Item("debug")) Then
                        extraParams &= "&debug=" & SecurityHelper.SanitizeString(query.Item("debug"))
                    End If

                    If query.Item("auth") IsNot Nothing Then
                        extraParams &= "&auth=" & SecurityHelper.SanitizeString(query.Item("auth"))
                    End If

                    If query.Item("token") IsNot Nothing Then
                        extraParams &= "&token=" & SecurityHelper.SanitizeString(query.Item("token"))
                    End If

                    If query.Item("returnurl") IsNot Nothing Then
                        extraParams &= "&returnurl=" & SecurityHelper.SanitizeString(query.Item("returnurl"))
                    End If

                    If query.Item("custom") IsNot Nothing Then
                        extraParams &= "&custom=" & SecurityHelper.SanitizeString(query.Item("custom"))
                    End If

                    If iinfo.AvailableOfflineValue Then
                        extraParams &= "&offline=true"
                    End If

                    If ApplicationHelper.WindowsUser <> "" Then
                        extraParams &= "&windowsauth=true"
                    End If

                    'CHECK EXTERNAL ACCESS
                    If query.Item("external") IsNot Nothing Then
                        Dim externalId As String = HttpUtility.UrlEncode(SecurityHelper.SanitizeString(query.Item("external")))
                        Dim accessToken As String() = ApplicationHelper.ExecuteEndpoint(Of String())(url & "q/?e=Server&m=ExternalAccess&p={instance_: '" & instance & "',id_: '" & externalId & "'}", 10000)
                        ' This assignment replaces every parameter gathered so far, including
                        ' offline and windowsauth, with the page id and token returned for the
                        ' external id.
                        extraParams = "&pageid=" & accessToken(0) & "&token=" & accessToken(1)
                    End If

                    ' Only the exact lowercase value "true" selects the mobile page.
                    If query.Item("mobile") = "true" Then
                        If Not ValidateParameter("mobile", query.Item("mobile")) Then Throw New Exception("")
                        parampage = "AppMobile"
                    End If

                    ' The instance name has been lowercased by this point, and the image URL is
                    ' URL-encoded, so it stays a single value in the parameter string.
                    Dim pageparams As String = "ver=5.24.0&instance=" & instance & "&updates=" & My.Settings.CHECK_UPDATES.ToString & "&title=" & SecurityHelper.SanitizeString(iinfo.SiteTitle) & "&img=" & HttpUtility.UrlEncode(image) & extraParams
                    Call ApplicationHelper.OutputPageTemplate(context_, parampage, {
                                                  New PageParameter("PAGEPARAMS", pageparams),
                                                  New PageParameter("INSTANCE", instance),
                                                  New PageParameter("ORGPARAMS", rest),
                                                  New PageParameter("MINIFY", (Not iinfo.DisableCacheValue).ToString.ToLower)
                                              }, "text/html")
                    Exit Sub
                End If
            Catch ex As Exception
                ' Failures in the instance branch are logged at debug level only and then fall
                ' through to the 404 below.
                LoggingLayer.LoggingHelper.LogDebug(ex.Message, 0)
            End Try

            'PAGE NOT FOUND
            context_.Response.StatusCode = 404

        Catch ex As Exception
            LoggingLayer.LoggingHelper.LogException(ex, 0)
            context_.Response.StatusCode = 404
        End Try
    End Sub

    ''' <summary>
    ''' Allows a query key into ORGPARAMS only when it is one of the listed names. Key comparisons
    ''' are case-sensitive. frame, mobile and debug must also have the value true or false, in any
    ''' letter case. Every other key returns False.
    ''' </summary>
    Private Function ValidateParameter(ByVal key_ As String, ByVal value_ As String) As Boolean
        If key_ = "pageid" Or key_ = "recid" Or key_ = "initview" Or key_ = "user" Or key_ = "auth" Or key_ = "external" Or key_ = "token" Then
            Return True
        ElseIf key_ = "frame" Or key_ = "mobile" Or key_ = "debug" Then
            If value_.ToLower <> "true" And value_.ToLower <> "false" Then
                Return False
            Else
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Maps an extension to a MIME type with case-sensitive matching. Anything unlisted, such as
    ''' ".svg" or ".PNG", is sent as text/html.
    ''' </summary>
    Private Function GetContentTypeFromExt(ByVal ext_ As String) As String
        Select Case ext_
            Case ".png"
                Return "image/png"
            Case ".gif"
                Return "image/gif"
            Case ".jpg"
                Return "image/jpg"
            Case ".css"
                Return "text/css"
            Case ".js"
                Return "text/javascript"
            Case ".json"
                Return "application/json"
            Case Else
                Return "text/html"
        End Select
    End Function
End Class
