' Builds four pages in code: a card for editing page definitions, and lists for failed logins,
' extensions and table keys. Each class keeps the caller's AuthInfo and a WebService bound to that
' same auth. Each exposes HandleRequest, which maps a method name to a private handler and returns
' Nothing for any name it doesn't know. PageFetch describes the fields, tabs and actions as a
' PageInfo. Where PageRunAction exists, it receives the record and the clicked action and does the
' server-side work for actions flagged ServerAction.
Option Strict Off
Option Explicit On
Imports System.Collections.Generic
Imports Bravovo.Framework.DataLayer
Imports Bravovo.Framework.InfoLayer
Imports System.Web
Imports System.Data.SqlClient
Imports System.IO
Namespace Virtual.Pages

    Public Class PageDesigner
        Private m_auth As AuthInfo
        ''' <summary>
        ''' Every instance creates its own WebService, which supplies the transaction, license and
        ''' page cache used by PageRunAction.
        ''' </summary>
        Private m_service As New WebService

        Public Sub New(auth_ As AuthInfo)
            MyBase.New()
            Me.m_auth = auth_
            ' The handlers use m_service only after this line, so their transaction and license
            ' lookups run under the caller's auth.
            Me.m_service.Auth = auth_
        End Sub

        ''' <summary>
        ''' For PageRunAction, arg1_ must be a RecordInfo and arg2_ a PageActionInfo. The shown
        ''' cases never read arg3_.
        ''' </summary>
        Public Function HandleRequest(ByVal method_ As String, Optional ByRef arg1_ As Object = Nothing, Optional ByRef arg2_ As Object = Nothing, Optional ByRef arg3_ As Object = Nothing) As Object
            Select Case method_
                Case "PageFetch"
                    Return Me.PageFetch()
                Case "PageRunAction"
                    Return Me.PageRunAction(arg1_, arg2_)
                Case Else
                    Return Nothing
            End Select
        End Function

        Private Overloads Function PageFetch() As PageInfo
            Dim page_ As New PageInfo
            page_.Name = "VP$PageDesigner"
            page_.Caption = "Page Designer - {Name}"
            page_.SourceID = "VT$Page"
            page_.Type = "Card"
            page_.Icon = "mdi-application"
            page_.LicensePart = "00002"
            page_.AllowExternal = True
            ' The filter links the subpage's rows to the record being edited: each row whose
            ' PageName equals this record's Name. The option "promoted" is set only on this tab.
            Dim tab_ As New PageTabInfo("Fields", String.Empty, "VP$PageFieldsDesigner", "WHERE(PageName=FIELD(Name))", 0)
            tab_.Options = "promoted"
            page_.AddTab(tab_)
            ' These two factbox tabs have no subpage of their own. The field calls below place
            ' fields in them by passing the same tab name ("Options" or "Events") as their last
            ' argument.
            page_.AddTab(New PageTabInfo("Options", "factbox", String.Empty, String.Empty, 0))
            page_.AddTab(New PageTabInfo("Events", "factbox", String.Empty, String.Empty, 0))
            Dim a As PageActionInfo
            ' The action name must match the string compared in PageRunAction. Otherwise setting
            ' ServerAction sends the click to the server, but nothing gets saved.
            a = AddCustomAction(page_, "Save Page", "mdi-content-save", False, True)
            a.ServerAction = True
            a = AddCustomAction(page_, "Save and Close", "mdi-content-save-outline", False, True)
            a.ServerAction = True
            ' The server-side save for "Save and Close" is the same as for "Save Page". This
            ' client code only adds closing the viewer through RunNext.
            a.ActionCode = "Application.RunNext(viewer.Close);"
            ' Client script that opens a code viewer keyed on the current record's Name.
            AddCustomAction(page_, "Edit Code", "mdi-language-javascript", False, True).ActionCode =
                "Application.RunNext(function(){ var code = new CodeViewer({ type: 'PAGE', id: rec.Name, caption: 'Code Viewer: '+rec.Name, icon: 'mdi-language-javascript' }); return code.Open(viewer); }); return '';"
            AddOpenPageAction(page_, "Actions", "mdi-gesture-tap", "VP$PageActionsDesigner", "WHERE(PageName=FIELD(Name))")
            AddOpenPageAction(page_, "Tabs", "mdi-tab", "VP$PageTabsDesigner", "WHERE(PageName=FIELD(Name))")
            Dim run_ As PageActionInfo = AddCustomAction(page_, "Run Page", "mdi-play", False, True)
            ' Running the page opens a separate viewer, and Reload is turned off for this action.
            run_.Reload = False
            run_.ActionCode =
                "Application.RunNext(function(){ var pge = new PageViewer({ id: rec.Name }); return pge.Open();});"
            ' Shows history rows whose Type is the constant PAGE and whose Name equals this
            ' record's Name.
            AddOpenPageAction(page_, "History", "mdi-history", "Object History", "WHERE(Type=CONST(PAGE), Name=FIELD(Name))")
            ' The client concatenates the record's SourceID into the filter string and opens the
            ' table designer on that table.
            AddCustomAction(page_, "Design Source", "mdi-table-edit", True, False).ActionCode =
                "Application.App.LoadPage('VP$TableDesigner','WHERE(Name=CONST('+rec.SourceID+'))');"
            ' Name is the only field here that gets False as its fourth argument; every other
            ' field gets True.
            AddTextField(page_, "Name", "Name", False, 0)
            AddTextField(page_, "Caption", "Caption", True, 0)
            AddTextField(page_, "LicensePart", "License Part", True, 0)
            AddOptionField(page_, "Type", "Type", True, 0)
            AddTextField(page_, "SourceID", "Source Table", True, 0)
            AddTextField(page_, "PageView", "View", True, 0)
            AddTextField(page_, "CustomControl", "Custom Control", True, 0)
            AddTextField(page_, "Icon", "Icon", True, 0)
            AddBooleanField(page_, "InsertAllowed", "On New", True, 0, "Events")
            AddBooleanField(page_, "DeleteAllowed", "On Delete", True, 0, "Events")
            AddBooleanField(page_, "OnOpen", "On Open", True, 0, "Events")
            AddBooleanField(page_, "OnClose", "On Close", True, 0, "Events")
            AddBooleanField(page_, "ShowFilters", "Show Filters", True, 0, "Options")
            AddBooleanField(page_, "ShowSorting", "Show Sorting", True, 0, "Options")
            AddBooleanField(page_, "RunFunctionOnCancel", "Run Action on Cancel", True, 0, "Options")
            AddBooleanField(page_, "RunDblClickOnNew", "Run Open on New", True, 0, "Options")
            AddBooleanField(page_, "SkipRecordLoad", "Skip Load", True, 0, "Options")
            AddBooleanField(page_, "AllowExternal", "Allow External", True, 0, "Options")
            AddBooleanField(page_, "NoCache", "No Cache", True, 0, "Options")
            AddBooleanField(page_, "GlobalCache", "Global Cache", True, 0, "Options")
            AddBooleanField(page_, "AvailableOffline", "Offline Avail", True, 0, "Options")
            AddTextField(page_, "Options", "Options", True, 0, "Options")
            Return page_
        End Function

        ''' <summary>
        ''' Only "Save Page" and "Save and Close" do any work here. Any other action falls through
        ''' and returns an empty string. Either DirectCast throws if its argument is not the
        ''' expected type.
        ''' </summary>
        Private Overloads Function PageRunAction(ByRef arg1_ As Object, ByRef arg2_ As Object) As String
            Dim rec_ As RecordInfo = DirectCast(arg1_, RecordInfo)
            Dim action_ As PageActionInfo = DirectCast(arg2_, PageActionInfo)
            If action_.Name = "Save Page" Or action_.Name = "Save and Close" Then
                ' Reloads the page definition from the page table by the record's Name, so
                ' compilation uses the stored values rather than the RecordInfo passed in.
                Dim pginfo_ As PageInfo = New Tables.Page(Me.m_auth).GetRecord(rec_.GetValue("Name"))
                ' The cached copy of the page is dropped before its source is rebuilt and stored.
                CacheHelper.RemovePageFromCache(Me.m_auth.Instance, pginfo_.Name, Me.m_service.GetPageCache)
                ' The compiled string is what gets written as the object's BLOB below and what the
                ' export step writes out.
                Dim source_ As String = CompilationHelper.CompilePageInfo(pginfo_, Me.m_service.GetLicense)
                ' save new page source
                DataHelper.UpdateObjectBLOB(Me.m_service.GetTransaction, source_, "PAGE", pginfo_.Name, pginfo_.LicensePart, False)
                'clear customized flags
                DataHelper.UpdateCustomized(Me.m_service.GetTransaction, "PAGE", pginfo_.Name)
                'export new source to repo
                Dim objects_ As List(Of RecordInfo) = DataHelper.FindSet("Xpress Object", "WHERE(Type=CONST(PAGE),Name=CONST(" & pginfo_.Name & "))", Me.m_service.GetTransaction, Me.m_service.GetLicense)
                ' Export happens only when an object row exists for this page. Only the first
                ' matching row's Solution is used to find the solution setup.
                If objects_.Count > 0 Then
                    Dim solutions_ = DataHelper.FindSet("Xpress Solution Setup", "WHERE(Name=CONST(" + objects_(0).GetValue("Solution") + "))", Me.m_service.GetTransaction, Me.m_service.GetLicense)
                    If solutions_.Count > 0 Then
                        ' DefaultValue turns a missing Repo Folder into "", so a solution with no
                        ' folder set skips the export. The page is still saved and compiled.
                        If InfoHelper.DefaultValue(solutions_(0).GetValue("Repo Folder"), "") <> "" Then
                            ApplicationHelper.ExportObjectSource(Me.m_service.GetTransaction, Me.m_service.GetLicense, "PAGE", pginfo_.Name, solutions_(0).GetValue("Repo Folder"))
                        End If
                    End If
                End If

            End If
            ' Every path returns an empty string, including actions this method ignores.
            Return ""
        End Function

    End Class

    ''' <summary>
    ''' Failed-login list with no server-side actions of its own. HandleRequest answers only
    ''' PageFetch, so a PageRunAction request returns Nothing.
    ''' </summary>
    Public Class FailedLogins
        Private m_auth As AuthInfo
        Private m_service As New WebService

        Public Sub New(auth_ As AuthInfo)
            MyBase.New()
            Me.m_auth = auth_
            Me.m_service.Auth = auth_
        End Sub

        Public Function HandleRequest(ByVal method_ As String, Optional ByRef arg1_ As Object = Nothing, Optional ByRef arg2_ As Object = Nothing, Optional ByRef arg3_ As Object = Nothing) As Object
            Select Case method_
                Case "PageFetch"
                    Return Me.PageFetch()
                Case Else
                    Return Nothing
            End Select
        End Function
        Private Function PageFetch() As PageInfo
            Dim page_ As New PageInfo
            page_.Caption = "Failed Logins"
            page_.Name = "VP$FailedLogins"
            page_.SourceID = "VT$FailedLogin"
            page_.LicensePart = "00002"
            page_.Type = "List"
            page_.Icon = "mdi-account-alert"
            page_.Options = "rowtemplate"
            Dim a As New PageActionInfo
            a.Name = "Reset Login"
            ' "Reset Login" is a Delete action shown on each row ("lineaction"), so resetting a
            ' login means deleting its failed-login record.
            a.Type = "Delete"
            a.Options = "lineaction"
            page_.AddAction(a)
            ' Under the "rowtemplate" page option, "primary" and "secondary" mark how each column
            ' appears in the row. All three fields get False as their fourth argument.
            AddTextField(page_, "Username", "Username", False, 200).Options = "primary"
            AddIntegerField(page_, "FailedCount", "Failed Count", False, 200).Options = "secondary"
            AddTimeField(page_, "LockedUntil", "Locked Until", False, 200).Options = "secondary"
            Return page_
        End Function
    End Class

    ''' <summary>
    ''' Extension list with two custom actions. One asks the server to reload extensions, and the
    ''' other starts an upload in the client.
    ''' </summary>
    Public Class Extensions
        Private m_auth As AuthInfo
        Private m_service As New WebService

        Public Sub New(auth_ As AuthInfo)
            MyBase.New()
            Me.m_auth = auth_
            Me.m_service.Auth = auth_
        End Sub

        Public Function HandleRequest(ByVal method_ As String, Optional ByRef arg1_ As Object = Nothing, Optional ByRef arg2_ As Object = Nothing, Optional ByRef arg3_ As Object = Nothing) As Object
            Select Case method_
                Case "PageFetch"
                    Return Me.PageFetch()
                Case "PageRunAction"
                    Return Me.PageRunAction(arg1_, arg2_)
                Case Else
                    Return Nothing
            End Select
        End Function

        Private Function PageFetch() As PageInfo
            Dim page_ As New PageInfo
            page_.Caption = "Extensions"
            page_.Name = "VP$Extensions"
            page_.SourceID = "VT$Extension"
            page_.LicensePart = "00002"
            page_.Type = "List"
            page_.Icon = "mdi-google-circles-extended"
            page_.Options = "rowtemplate"
            Dim a As PageActionInfo
            a = AddCustomAction(page_, "Reload Extensions", "mdi-refresh", False, True)
            a.ServerAction = True
            ' Reload is set on this server action, unlike the Run Page action above, which turns
            ' it off.
            a.Reload = True
            ' Upload is handled entirely by client script and never reaches PageRunAction.
            AddCustomAction(page_, "Upload Extension", "mdi-cloud-upload", False, True).ActionCode = "Application.App.UploadExtension();"
            AddTextField(page_, "Name", "Name", False, 200).Options = "primary"
            AddTextField(page_, "Path", "Path", False, 400).Options = "secondary"
            Return page_
        End Function

        Private Function PageRunAction(ByRef arg1_ As Object, ByRef arg2_ As Object) As String
            Dim rec_ = DirectCast(arg1_, RecordInfo)
            Dim action_ = DirectCast(arg2_, PageActionInfo)
            ' The name must match the one given to the action in PageFetch exactly, or the reload
            ' silently does nothing.
            If action_.Name = "Reload Extensions" Then
                ' Reads the physical application path from HttpContext.Current, so this needs a
                ' live HTTP request. Outside one, Current is Nothing and this line throws.
                ApplicationHelper.LoadExtensions(HttpContext.Current.Request.PhysicalApplicationPath)
            End If
            Return ""
        End Function
    End Class

    ''' <summary>
    ''' Table-key list with row-level New and Delete actions and no server-side action handling. A
    ''' PageRunAction request gets Nothing from HandleRequest.
    ''' </summary>
    Public Class TableKeysDesigner
        Private m_auth As AuthInfo
        Private m_service As New WebService

        Public Sub New(auth_ As AuthInfo)
            MyBase.New()
            Me.m_auth = auth_
            Me.m_service.Auth = auth_
        End Sub

        Public Function HandleRequest(ByVal method_ As String, Optional ByRef arg1_ As Object = Nothing, Optional ByRef arg2_ As Object = Nothing, Optional ByRef arg3_ As Object = Nothing) As Object
            Select Case method_
                Case "PageFetch"
                    Return Me.PageFetch()
                Case Else
                    Return Nothing
            End Select
        End Function

        Private Function PageFetch() As PageInfo
            Dim page_ As New PageInfo
            page_.Name = "VP$TableKeysDesigner"
            page_.Caption = "Table Keys"
            page_.SourceID = "VT$TableKeys"
            page_.Type = "List"
            page_.Icon = "mdi-key"
            page_.LicensePart = "00002"
            page_.Options = "rowtemplate"
            Dim a As New PageActionInfo
            a.Name = "New Key"
            a.Type = "New"
            ' Both actions rely only on their Type ("New", "Delete"). Neither sets ActionCode or
            ' ServerAction.
            page_.AddAction(a)
            Dim d As New PageActionInfo
            d.Name = "Delete Key"
            d.Type = "Delete"
            d.Options = "lineaction"
            page_.AddAction(d)
            ' Columns is the primary cell and Unique the secondary one under the "rowtemplate"
            ' option. The remaining fields only have widths of 80 or 150.
            AddTextField(page_, "Columns", "Columns", True, 150).Options = "primary"
            AddBooleanField(page_, "HideSort", "Hide from Sort", True, 80)
            AddTextField(page_, "Included", "Included", True, 150)
            AddTextField(page_, "Sorting", "Sorting", True, 150)
            AddBooleanField(page_, "Unique", "Unique", True, 80).Options = "secondary"
            AddTextField(page_, "FilterDef", "Filter", True, 150)
            Return page_
        End Function

    End Class

End Namespace
