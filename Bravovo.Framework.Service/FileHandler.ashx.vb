' Serves one concatenated JavaScript or CSS bundle per request, chosen by the "t" query value and
' shaped by flags such as mobile, ui, bootstrap, plugins, custom and instance. ProcessRequest
' first removes retired asset files, then appends files to a single string buffer in a fixed
' order. It uses AddFilesToBuffer for whole folders and FileCache.GetTextFile for single files.
' Instance settings can swap the skin, recolour it through MergeTheme, override fonts, and add
' output from an extension assembly via ExecuteDll. The buffer is finally handed to
' ApplicationHelper.SendResponse, with gzip allowed only when both the request flag and
' ApplicationHelper.AllowGZip agree.
Imports Bravovo.Framework.InfoLayer

Public Class FileHandler
    Implements System.Web.IHttpHandler

    ''' <summary>
    ''' Returning True lets ASP.NET reuse one instance for many requests; the class keeps no fields,
    ''' so nothing carries over between requests.
    ''' </summary>
    Public ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context_ As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest
        ' This runs before any folder scan on every request. AddFilesToBuffer bundles every file
        ' with the matching extension in a folder, so a retired file left on disk would otherwise
        ' be served again.
        DeleteOldFiles()

        ' The handler file name is stripped to get its folder, and "\f\" is then swapped for the
        ' asset folder. For example, C:\site\f\Bravovo.js gives C:\site\f\, and then
        ' C:\site\Scripts\ below.
        Dim appPath As String = context_.Request.PhysicalPath.Replace("/", "\").Replace("Bravovo.js", "").Replace("Bravovo.css", "")

        Try
            ' Every flag is compared against lowercase literals such as "true" and "js", so values
            ' are lowered here and "TRUE" behaves like "true".
            Dim zip As String = GetParam(context_, "zip", "true").ToLower()
            Dim type As String = GetParam(context_, "t", "").ToLower()
            Dim minify As String = GetParam(context_, "min", "true").ToLower()
            Dim mobile As String = GetParam(context_, "mobile", "false").ToLower()
            Dim custom_ As String = GetParam(context_, "custom", "false").ToLower()
            Dim bootstrap_ As String = GetParam(context_, "bootstrap", "false").ToLower()
            Dim ui_ As String = GetParam(context_, "ui", "true").ToLower()
            Dim plugins_ As String = GetParam(context_, "plugins", "").ToLower()
            Dim includeCustom_ As String = GetParam(context_, "includecustom", "false").ToLower()

            ' Compression is switched off whenever the helper reports that gzip is not allowed,
            ' whatever the zip parameter asked for.
            If ApplicationHelper.AllowGZip(context_) = False
                zip = False
            End If
            Dim buffer As String = ""

            Dim jsm As New JSMinify.JSMinifyHelper
            ' Setting min=false drops the minifier, and the resulting Nothing is passed to every
            ' loader below, including the extension branch.
            If minify = "false" Then jsm = Nothing

            If type = "js" Then
                context_.Response.ContentType = "text/javascript"

                Dim path As String = appPath.Replace("\f\", "\Scripts") & "\"

                ' With custom=true only the custom controls and custom modules are returned, and
                ' the core framework is skipped. The early Return stops the shared SendResponse at
                ' the end from running a second time.
                If custom_ = "true" Then
                    AddFilesToBuffer(path & "UI/CustomControls", buffer, ".js", jsm, False)
                    AddFilesToBuffer(path & "Modules/Custom", buffer, ".js", jsm, False)

                    ApplicationHelper.SendResponse(context_, buffer, zip, False)

                    Return
                End If

                'Set order
                buffer &= FileCache.GetTextFile(path & "jQuery/JQuery.js", jsm, True) & vbCrLf
                buffer &= FileCache.GetTextFile(path & "jQuery/LZString.js", jsm, True) & vbCrLf
                buffer &= FileCache.GetTextFile(path & "jQuery/LocalForage.js", jsm, True) & vbCrLf
                ' Position in the buffer is load order for the browser, so jQuery and its helpers
                ' come first and every plugin and framework script follows them.
                If bootstrap_ = "true" Then
                    buffer &= FileCache.GetTextFile(path & "bootstrap/bootstrap.js", jsm, True) & vbCrLf
                End If
                If ui_ = "true" Then
                    If mobile = "true" Then
                        AddFilesToBuffer(path & "jQuery/Plugins/Mobile", buffer, ".js", jsm, True)
                    Else
                        AddFilesToBuffer(path & "jQuery/Plugins/Desktop", buffer, ".js", jsm, True)
                    End If
                End If
                ' GetFiles does not recurse, so this top-level Plugins scan does not repeat the
                ' Mobile, Desktop or UI subfolders loaded around it.
                AddFilesToBuffer(path & "jQuery/Plugins", buffer, ".js", jsm, True)
                If ui_ = "true" Then
                    AddFilesToBuffer(path & "jQuery/Plugins/UI", buffer, ".js", jsm, True)
                Else
                    ' Without the full UI, callers pick UI plugins by name. For example,
                    ' plugins=grid,codemirror loads Scripts\jQuery\Plugins\UI\grid.js minified and
                    ' Scripts\codemirror.js with no minifier.
                    If plugins_ <> "" Then
                        For Each p As String In plugins_.Split(",")

                            If p = "codemirror"
                                buffer &= FileCache.GetTextFile(path & p & ".js", Nothing, True) & vbCrLf
                            Else
                                ' Names that resolve outside the UI plugin folder, such as
                                ' "..\..\Application", are skipped rather than read.
                                If Not IsInFolder(path & "jQuery/Plugins/UI/", path & "jQuery/Plugins/UI/" & p & ".js") Then Continue For
                                buffer &= FileCache.GetTextFile(path & "jQuery/Plugins/UI/" & p & ".js", jsm, True) & vbCrLf
                            End If
                        Next
                    End If
                End If
                ' JQGrid is added only for desktop clients that take the full UI.
                If mobile = "false" And ui_ = "true" Then buffer &= FileCache.GetTextFile(path & "jQuery/JQGrid.js", jsm, True) & vbCrLf


                buffer &= FileCache.GetTextFile(path & "Application.js", jsm, False) & vbCrLf
                buffer &= FileCache.GetTextFile(path & "Module.js", jsm, True) & vbCrLf
                buffer &= FileCache.GetTextFile(path & "Record.js", jsm, True) & vbCrLf
                buffer &= FileCache.GetTextFile(path & "Table.js", jsm, True) & vbCrLf
                buffer &= FileCache.GetTextFile(path & "CodeModule.js", jsm, True) & vbCrLf
                buffer &= FileCache.GetTextFile(path & "Page.js", jsm, True) & vbCrLf
                buffer &= FileCache.GetTextFile(path & "Timer.js", jsm, True) & vbCrLf
                buffer &= FileCache.GetTextFile(path & "Batch.js", jsm, True) & vbCrLf
                If ui_ = "true" Then
                    ' CodeMirror is always given Nothing as its minifier, even when minification
                    ' is on.
                    buffer &= FileCache.GetTextFile(path & "CodeMirror.js", Nothing, True) & vbCrLf
                    buffer &= FileCache.GetTextFile(path & "UI/PageViewer.js", jsm, True) & vbCrLf
                    buffer &= FileCache.GetTextFile(path & "UI/CodeViewer.js", jsm, True) & vbCrLf
                    buffer &= FileCache.GetTextFile(path & "UI/FilterWindow.js", jsm, True) & vbCrLf
                    buffer &= FileCache.GetTextFile(path & "UI/OptionsWindow.js", jsm, True) & vbCrLf
                    ' The mobile and desktop control sets are mutually exclusive. Only one
                    ' Window/Control base and its matching control family is bundled.
                    If mobile= "true"
                        buffer &= FileCache.GetTextFile(path & "UI/MobileWindow.js", jsm, True) & vbCrLf
                        buffer &= FileCache.GetTextFile(path & "UI/MobileControl.js", jsm, True) & vbCrLf
                        buffer &= FileCache.GetTextFile(path & "UI/MobileControls/FilterToolbar.js", jsm, True) & vbCrLf
                        buffer &= FileCache.GetTextFile(path & "UI/MobileControls/Grid.js", jsm, True) & vbCrLf
                        buffer &= FileCache.GetTextFile(path & "UI/MobileControls/Textbox.js", jsm, True) & vbCrLf
                        buffer &= FileCache.GetTextFile(path & "UI/MobileControls/DatePicker.js", jsm, True) & vbCrLf
                        buffer &= FileCache.GetTextFile(path & "UI/MobileControls/Combobox.js", jsm, True) & vbCrLf
                        buffer &= FileCache.GetTextFile(path & "UI/MobileControls/Spinner.js", jsm, True) & vbCrLf
                        buffer &= FileCache.GetTextFile(path & "UI/MobileControls/Checkbox.js", jsm, True) & vbCrLf
                        buffer &= FileCache.GetTextFile(path & "UI/MobileControls/TimePicker.js", jsm, True) & vbCrLf
                    Else
                        buffer &= FileCache.GetTextFile(path & "UI/Window.js", jsm, True) & vbCrLf
                        buffer &= FileCache.GetTextFile(path & "UI/Control.js", jsm, True) & vbCrLf
                        buffer &= FileCache.GetTextFile(path & "UI/Controls/FilterToolbar.js", jsm, True) & vbCrLf
                        buffer &= FileCache.GetTextFile(path & "UI/Controls/Grid.js", jsm, True) & vbCrLf
                        buffer &= FileCache.GetTextFile(path & "UI/Controls/Textbox.js", jsm, True) & vbCrLf
                        buffer &= FileCache.GetTextFile(path & "UI/Controls/DatePicker.js", jsm, True) & vbCrLf
                        buffer &= FileCache.GetTextFile(path & "UI/Controls/Combobox.js", jsm, True) & vbCrLf
                        buffer &= FileCache.GetTextFile(path & "UI/Controls/Spinner.js", jsm, True) & vbCrLf
                        buffer &= FileCache.GetTextFile(path & "UI/Controls/Checkbox.js", jsm, True) & vbCrLf
                        buffer &= FileCache.GetTextFile(path & "UI/Controls/TimePicker.js", jsm, True) & vbCrLf
                        buffer &= FileCache.GetTextFile(path & "UI/Controls/DateTimePicker.js", jsm, True) & vbCrLf
                    End If
                End If
                ' Modules come after all framework and UI scripts, so module code can rely on them
                ' being defined.
                AddFilesToBuffer(path & "Modules", buffer, ".js", jsm, False)

                If includeCustom_ = "true" Then
                    AddFilesToBuffer(path & "UI/CustomControls", buffer, ".js", jsm, False)
                    AddFilesToBuffer(path & "Modules/Custom", buffer, ".js", jsm, False)
                End If

                ' The instance id is not lowercased, unlike the other parameters; it is passed to
                ' LoadInstance as sent.
                Dim inst_ As String = GetParam(context_, "instance", "none")
                If inst_ <> "none" Then
                    Dim instance_ As InstanceInfo = ApplicationHelper.LoadInstance(inst_)
                    If instance_ IsNot Nothing AndAlso instance_.Extend <> "" Then
                        ' Script text from the instance's extension assembly goes last, after core
                        ' and custom scripts. It is minified here directly because it does not
                        ' come from FileCache.
                        Dim data_ As String = ExecuteDll(instance_.Extend, "GetScripts")
                        If jsm IsNot Nothing
                            buffer &= jsm.Minify(data_) & vbCrLf
                        Else
                            buffer &= data_ & vbCrLf
                        End If
                    End If
                End If

            ElseIf type = "css" Then
                context_.Response.ContentType = "text/css"

                Dim path As String = appPath.Replace("\f\", "\Styles") & "\"
                Dim skinPath As String = appPath.Replace("\f\", "\Skins") & "\"

                ' As with scripts, custom=true returns only the Styles\Custom sheets and nothing
                ' else.
                If custom_ = "true" Then
                    AddFilesToBuffer(path & "Custom", buffer, ".css", jsm, False)

                    ApplicationHelper.SendResponse(context_, buffer, zip, False)

                    Return
                End If


                ' A non-empty plugins list returns just those sheets, such as plugins=grid giving
                ' Styles\grid.css, and skips the skin and base styles. Names resolving outside
                ' Styles are ignored.
                If plugins_ <> "" Then
                    For Each p As String In plugins_.Split(",")
                        If Not IsInFolder(path, path & p & ".css") Then Continue For
                        buffer &= FileCache.GetTextFile(path & p & ".css") & vbCrLf
                    Next

                    ApplicationHelper.SendResponse(context_, buffer, zip, False)

                    Return
                End If



                Dim skinString As String = ""
                Dim inst_ As String = GetParam(context_, "instance", "none")
                ' With no instance, the classic or mobile-classic skin is used with the fixed
                ' default colours from MergeTheme.
                If inst_.ToLower() = "none" Then
                    If mobile = "true" Then
                        buffer &= MergeTheme(Nothing, FileCache.GetTextFile(skinPath & "mobile-classic\skin.css", Nothing, False))
                    Else
                        buffer &= MergeTheme(Nothing, FileCache.GetTextFile(skinPath & "classic\skin.css", Nothing, False))
                    End If
                Else
                    Dim instance_ As InstanceInfo = ApplicationHelper.LoadInstance(inst_)
                    If instance_ IsNot Nothing Then
                        ' Mobile skins live in folders prefixed "mobile-". For example, Skin
                        ' "blue" on mobile becomes "mobile-blue".
                        If mobile = "true" And instance_.Skin <> "" Then instance_.Skin = "mobile-" & instance_.Skin
                        ' A missing skin folder or an empty skin name falls back to classic or
                        ' mobile-classic. For example, "mobile-blue" without a Skins\mobile-blue
                        ' folder becomes "mobile-classic".
                        If New IO.DirectoryInfo(skinPath & instance_.Skin).Exists = False Or instance_.Skin = "" Then
                            If mobile <> "true" Then
                                instance_.Skin = "classic"
                            Else
                                instance_.Skin = "mobile-classic"
                            End If
                        End If
                        buffer &= MergeTheme(instance_, FileCache.GetTextFile(skinPath & instance_.Skin & "\skin.css", Nothing, False))
                        
                        If instance_.Font = "" Then instance_.Font = "Arial"
                        ' Square brackets in the stored font become double quotes. For example,
                        ' "[Open Sans], Arial" becomes "Open Sans", Arial in quotes, so multi-word
                        ' names are valid CSS.
                        instance_.Font = instance_.Font.Replace("[", """").Replace("]", """")
                        ' The font rules are collected in skinString and appended only at the very
                        ' end. Placed last, they win over earlier rules of equal specificity in
                        ' the skin and base styles.
                        skinString &= ".app-label{font-family: " & instance_.Font & ";}"
                        skinString &= ".app-control{font-family: " & instance_.Font & ";}"
                        skinString &= ".ui-widget{font-family: " & instance_.Font & ";}"
                        skinString &= ".mobilebtn{font-family: " & instance_.Font & ";}"
                        skinString &= ".ui-widget input, .ui-widget select, .ui-widget textarea, .ui-widget button{font-family: " & instance_.Font & ";}"
                        skinString &= "body,input,select,textarea,button,.ui-btn{font-family: " & instance_.Font & ";}"
                    End If
                End If

                ' The minifier argument is omitted, so base and platform stylesheets are read with
                ' Nothing as minifier.
                AddFilesToBuffer(path, buffer, ".css", , True)

                ' Only one of the Desktop or Mobile style folders is added after the shared
                ' top-level Styles files.
                If mobile <> "true" Then
                    AddFilesToBuffer(path & "Desktop", buffer, ".css", , True)
                Else
                    AddFilesToBuffer(path & "Mobile", buffer, ".css", , True)
                End If

                If includeCustom_ = "true" Then AddFilesToBuffer(path & "Custom", buffer, ".css", jsm, False)

                ' The extension's GetStyles output is appended as returned, before the font
                ' overrides.
                If inst_ <> "none" Then
                    Dim instance_ As InstanceInfo = ApplicationHelper.LoadInstance(inst_)
                    If instance_ IsNot Nothing AndAlso instance_.Extend <> "" Then
                        Dim data_ As String = ExecuteDll(instance_.Extend, "GetStyles")
                        buffer &= data_ & vbCrLf
                    End If
                End If

                buffer &= skinString

            Else
                ' Any "t" other than js or css is reported through the shared error helper. An
                ' exception thrown from there ends in the 404 below.
                InfoLayer.Globals.ThrowError("ERR_INVFILE", "", "", "", "")
            End If

            ' This is the single send point for full bundles; the custom and plugin branches send
            ' and return early.
            ApplicationHelper.SendResponse(context_, buffer, zip, False)

        Catch ex As Exception
            ' Any failure while building is logged and answered with status 404, and no bundle is
            ' sent.
            Framework.LoggingLayer.LoggingHelper.LogException(ex, 0)
            context_.Response.StatusCode = 404
        End Try
    End Sub

    ''' <summary>
    ''' The buffer is passed ByRef so each folder's files are appended to the caller's string in
    ''' place. A folder that does not exist adds nothing.
    ''' </summary>
    Private Sub AddFilesToBuffer(path_ As String, ByRef buffer_ As String, extension_ As String, Optional minify_ As JSMinify.JSMinifyHelper = Nothing, Optional cache_ As Boolean = True)
        Dim di_ As New IO.DirectoryInfo(path_)
        If di_.Exists = True Then
            Dim fi_ As IO.FileInfo() = di_.GetFiles()
            ' GetFiles does not promise an order, so files are sorted by name to make bundle order
            ' stable. For example, A.js loads before B.js.
            Array.Sort(Of IO.FileInfo)(fi_, Function(fi1 As IO.FileInfo, fi2 As IO.FileInfo) String.Compare(fi1.Name, fi2.Name))

            For Each i As IO.FileInfo In fi_
                If i.Extension = extension_ Then
                    ' Moment.js and files starting "ej2-" are always read with Nothing as
                    ' minifier, whatever minify_ holds.
                    If i.Name = "Moment.js" Or i.Name.StartsWith("ej2-") Then
                        buffer_ &= FileCache.GetTextFile(i.FullName, Nothing, cache_) & vbCrLf
                    Else
                        buffer_ &= FileCache.GetTextFile(i.FullName, minify_, cache_) & vbCrLf
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Both paths are expanded with GetFullPath first, so segments like ".." are resolved before
    ''' the prefix test.
    ''' </summary>
    Private Function IsInFolder(folder_ As String, file_ As String) As Boolean
        Dim base_ As String = IO.Path.GetFullPath(folder_)
        ' The trailing separator stops a sibling folder from matching. For example, base "...\UI\"
        ' does not prefix "...\UIX\a.js", while "...\UI" would.
        If Not base_.EndsWith(IO.Path.DirectorySeparatorChar.ToString()) Then base_ &= IO.Path.DirectorySeparatorChar
        ' The comparison ignores case, in line with how Windows paths are matched.
        Return IO.Path.GetFullPath(file_).StartsWith(base_, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Request(id_) looks in the query string, form, cookies and server variables in turn. A
    ''' parameter is therefore absent only when none of them has it.
    ''' </summary>
    Private Function GetParam(ByRef context_ As System.Web.HttpContext, id_ As String, default_ As String) As String
        If context_.Request(id_) Is Nothing Then
            ' Only the default is lowercased here; a supplied value comes back as sent, and most
            ' callers lower it themselves.
            Return default_.ToLower()
        Else
            Return context_.Request(id_)
        End If
    End Function

    ''' <summary>
    ''' Paths are built from the application root, not from the handler's folder, so the cleanup
    ''' targets the same Scripts, Styles and Images trees whatever URL reached the handler.
    ''' </summary>
    Private Sub DeleteOldFiles()
        'Update 20/02/2015
        Dim root_ As String = Web.HttpContext.Current.Request.PhysicalApplicationPath

        DeleteFile(root_ & "Scripts\AppLoader.js")
        DeleteFile(root_ & "Scripts\jQuery\JSBeautifier.js")
        DeleteFile(root_ & "Scripts\jQuery\JSTree.js")
        DeleteFile(root_ & "Scripts\jQuery\Prism.js")
        DeleteFile(root_ & "Scripts\jQuery\Plugins\Desktop\DDSlick.js")
        DeleteFile(root_ & "Scripts\jQuery\Plugins\Desktop\MorrisChart.js")
        DeleteFile(root_ & "Scripts\jQuery\Plugins\Desktop\Rafael.js")
        DeleteFile(root_ & "Scripts\jQuery\Plugins\Desktop\Throbber.js")
        'Update 18/11/2015
        DeleteFile(root_ & "Scripts\jQuery\Plugins\Desktop\Knob.js")
        DeleteFile(root_ & "Scripts\jQuery\Plugins\JSTree.js")
        'Update 15/02/2016
        DeleteFile(root_ & "Scripts\jQuery\Plugins\sweet-alert.js")
        DeleteFile(root_ & "Scripts\jQuery\Plugins\Scheduler.js")
        'Update 20/11/2018
        DeleteFile(root_ & "Scripts\UI\CustomControls\BarChart.js")
        DeleteFile(root_ & "Scripts\UI\CustomControls\DonutChart.js")
        DeleteFile(root_ & "Scripts\UI\CustomControls\Scheduler.js")
        DeleteFile(root_ & "Scripts\UI\CustomControls\RosterPage.js")
        DeleteFile(root_ & "Scripts\UI\CustomControls\Wizard.js")
        DeleteFile(root_ & "Scripts\UI\CustomControls\MOBILEWizard.js")

        DeleteFile(root_ & "Styles\Desktop\CodeMirror.css")
        DeleteFile(root_ & "Styles\Desktop\MorrisChart.css")
        DeleteFile(root_ & "Styles\Desktop\Throbber.css")
        DeleteFile(root_ & "Styles\slicknav.css")
        'Update 15/02/2016
        DeleteFile(root_ & "Styles\sweet-alert.css")
        DeleteFile(root_ & "Styles\Scheduler.css")
        DeleteFile(root_ & "Styles\Croppic.css")

        DeleteFile(root_ & "Images\ActionIcons.zip")
        DeleteFile(root_ & "Images\Icons.zip")
        DeleteFile(root_ & "Images\MobileIcons.zip")

        'Update 25/06/2017
        DeleteFile(root_ & "Scripts\jQuery\Plugins\Boxy.js")
        DeleteFile(root_ & "Scripts\jQuery\Plugins\Chartist.js")
        DeleteFile(root_ & "Scripts\jQuery\Plugins\Croppic.js")
        DeleteFile(root_ & "Scripts\jQuery\Plugins\DDSlick.js")
        DeleteFile(root_ & "Scripts\jQuery\Plugins\Knob.js")
        DeleteFile(root_ & "Scripts\jQuery\Plugins\Kudos.js")
        DeleteFile(root_ & "Scripts\jQuery\Plugins\LightGallery.js")
        DeleteFile(root_ & "Scripts\jQuery\Plugins\PowerTour.js")
        DeleteFile(root_ & "Scripts\jQuery\Plugins\SimpleColor.js")
        DeleteFile(root_ & "Scripts\jQuery\Plugins\SweetAlert.js")
        DeleteFile(root_ & "Scripts\jQuery\Plugins\Trumbowyg.js")
        DeleteFile(root_ & "Scripts\jQuery\Plugins\WheelMenu.js")

        DeleteFile(root_ & "Scripts\jQuery\Plugins\UI\Croppic.js")

        'Update 12/12/2018
        DeleteFile(root_ & "Scripts\jQuery\QUnit.js")


        'Update 08/04/2019
        DeleteFile(root_ & "Scripts\jQuery\Plugins\Desktop\QTip.js")
        DeleteFile(root_ & "Styles\Desktop\QTip.css")
    End Sub

    ''' <summary>
    ''' File.Delete does not throw for a file that is already gone. Any other error is swallowed, so
    ''' the cleanup never stops a bundle from being served.
    ''' </summary>
    Private Sub DeleteFile(path_ As String)
        Try
            IO.File.Delete(path_)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' ExecuteDll expects the session's extension collection to hold the assembly under the key
    ''' "Extend.&lt;name&gt;.dll" and the type "Bravovo.Framework.Extend.&lt;name&gt;". The method
    ''' is called with no arguments on a new instance.
    ''' </summary>
    Private Function ExecuteDll(name_ As String, method_ As String) As String
        Dim asm As Reflection.Assembly = CType(Globals.GlobalWebSession(Globals.S_OBJECTS.G_EXTEND), Collection)("Extend." & name_ & ".dll")
        Dim type As Type = asm.GetType("Bravovo.Framework.Extend." & name_)
        Try
            ' The returned value goes through ProcessVaraiables before use. If the call or that
            ' processing throws, the error is dropped and an empty string is returned.
            Return ApplicationHelper.ProcessVaraiables(type.InvokeMember(method_, System.Reflection.BindingFlags.InvokeMethod, Nothing, Activator.CreateInstance(type), Nothing))
        Catch ex As Exception

        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Each %TOKEN% placeholder in the skin CSS is swapped for a colour. A Nothing instance gets
    ''' the fixed palette, and an instance passes the same colours to DefaultValue as fallbacks.
    ''' Placeholders not listed here stay in the CSS unchanged.
    ''' </summary>
    Private Function MergeTheme(instance_ As InstanceInfo, css_ As String) as String
        If instance_ IsNot Nothing
            css_ = css_.Replace("%HEADERCOLOR%", InfoHelper.DefaultValue(instance_.HeaderColor, "#deedf7"))
            css_ = css_.Replace("%HEADERTEXTCOLOR%", InfoHelper.DefaultValue(instance_.HeaderTextColor, "#000000"))
            css_ = css_.Replace("%HOVERCOLOR%", InfoHelper.DefaultValue(instance_.HoverColor, "#e4f1fb"))
            css_ = css_.Replace("%FORMCOLOR%", InfoHelper.DefaultValue(instance_.FormColor, "#f6f6f6"))
            css_ = css_.Replace("%FORMTEXTCOLOR%", InfoHelper.DefaultValue(instance_.FormTextColor, "#2779aa"))
            css_ = css_.Replace("%ACTIVEBORDERCOLOR%", InfoHelper.DefaultValue(instance_.ActiveBorderColor, "#2694e8"))
            css_ = css_.Replace("%INACTIVEBORDERCOLOR%", InfoHelper.DefaultValue(instance_.InactiveBorderColor, "#aed0ea"))
        Else
            css_ = css_.Replace("%HEADERCOLOR%", "#deedf7")
            css_ = css_.Replace("%HEADERTEXTCOLOR%", "#000000")
            css_ = css_.Replace("%HOVERCOLOR%", "#e4f1fb")
            css_ = css_.Replace("%FORMCOLOR%", "#f6f6f6")
            css_ = css_.Replace("%FORMTEXTCOLOR%", "#2779aa")
            css_ = css_.Replace("%ACTIVEBORDERCOLOR%", "#2694e8")
            css_ = css_.Replace("%INACTIVEBORDERCOLOR%", "#aed0ea")
        End If

        Return css_
    End Function

End Class
