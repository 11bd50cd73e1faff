' Builds the list page "VP$ObjectDesigner" over the "Xpress Object" source, which lists tables,
' pages and code modules sorted by Type and then ID. Nearly all of its behaviour sits in
' client-side script strings stored in ActionCode. Those scripts branch on the record's Type value
' ('TABL', 'PAGE' or 'CODE') to open the matching designer or viewer. The export and dependency
' actions call server routines through Application.RunNext and $codeblock, then open the returned
' file name. The filter actions narrow the list to one Type. HandleRequest serves only
' "PageFetch".
Imports Bravovo.Framework.InfoLayer

Namespace Virtual.Pages


    Public Class ObjectDesigner

        Private m_auth As AuthInfo
        Private m_service As New WebService

        Sub New(auth_ As AuthInfo)
            m_auth = auth_
            m_service.Auth = auth_
        End Sub

        Public Function HandleRequest(method_ As String, Optional ByRef arg1_ As Object = Nothing, Optional ByRef arg2_ As Object = Nothing, Optional ByRef arg3_ As Object = Nothing)

            Select Case method_
                Case "PageFetch"
                    Return PageFetch()
            End Select

            Return Nothing

        End Function


        Private Function PageFetch() As PageInfo
            Dim page = New PageInfo
            page.Caption = "Object Designer"
            page.Name = "VP$ObjectDesigner"
            page.SourceID = "Xpress Object"
            page.LicensePart = "00002"
            page.Type = "List"
            page.Icon = "mdi-cube-outline"
            ' The view string "SORTING(Type,ID)" orders rows by Type first and then by ID within
            ' each type.
            page.ShowFilters = True
            page.ShowSorting = True
            page.DeleteAllowed = True
            page.InsertAllowed = True
            page.View = "SORTING(Type,ID)"

            ' When the page opens, the client asks each record to calculate its 'Customized'
            ' field, the boolean shown last in the field list.
            page.OpenAction = New PageActionInfo
            page.OpenAction.Name = "OnOpen"
            page.OpenAction.Type = "Custom"
            page.OpenAction.ActionCode = "rec.CalculateField('Customized');"

            page.Options = "rowtemplate"

            BuiltinHelper.AddNewAction(page, "New")
            BuiltinHelper.AddDeleteAction(page, "Delete")

            ' The script raises an error first if the record is virtual, then loads a designer
            ' page chosen by Type. For example, a TABL record named Customer loads
            ' VP$TableDesigner with 'WHERE(Name=CONST(Customer))'. The action also runs on
            ' double-click.
            Dim designAction = BuiltinHelper.AddCustomAction(page, "Design", "mdi-table-edit", True, False, "")
            designAction.ActionCode = "if(rec.Virtual)Application.Error('You cannot design virtual objects');" & _
                                      "if(rec.Type=='TABL'){Application.App.LoadPage('VP$TableDesigner','WHERE(Name=CONST('+rec.Name+'))');};" & _
                                      "if(rec.Type=='PAGE'){Application.App.LoadPage('VP$PageDesigner','WHERE(Name=CONST('+rec.Name+'))');};" & _
                                      "if(rec.Type=='CODE'){Application.App.LoadPage('VP$CodeModuleDesigner','WHERE(Name=CONST('+rec.Name+'))');};"
            designAction.OnDoubleClick = True
            designAction.Options = "lineaction"

            ' TABL opens a PageViewer by table id with a caption built from the name, and PAGE
            ' opens one by page id. CODE loads the module through CODEMODULE and calls its OnRun,
            ' reporting an error when the module has none.
            Dim runAction = BuiltinHelper.AddCustomAction(page, "Run", "mdi-play", True, False, "")
            runAction.ActionCode = "if(rec.Type=='TABL'){Application.RunNext(function(){ var pge = new PageViewer({ tableid: rec.Name, caption: 'Table Viewer: '+rec.Name, icon: 'mdi-play' }); return pge.Open(); });};" & _
                                   "if(rec.Type=='PAGE'){Application.RunNext(function(){ var pge = new PageViewer({ id: rec.Name }); return pge.Open();});};" & _
                                   "if(rec.Type=='CODE'){CODEMODULE(rec.Name,function(c){if(c.OnRun){c.OnRun();}else{Application.Error('OnRun function is required in CodeModule '+rec.Name);}});};"
            runAction.Options = "lineaction"

            ' ApplicationHelper.GetURL() is evaluated here on the server while the page is built,
            ' and its value is embedded as a literal in the script. The client then opens that URL
            ' plus "File/" plus the file name returned from ExportObjects.
            BuiltinHelper.AddCustomAction(page, "Export Source", "mdi-export", False, False, "").ActionCode = _
            "Application.RunNext(" & _
            "function () {" & _
            "return $codeblock(" & _
            "function () {" & _
            "return Application.ExportObjects(rec.View,true);" & _
            "}," & _
            "function (name) {" & _
            "window.open('" & ApplicationHelper.GetURL() & "File/' + name);" & _
            "}" & _
            ");" & _
            "});"

            ' Identical to Export Source except that it passes false instead of true as the second
            ' argument to ExportObjects.
            BuiltinHelper.AddCustomAction(page, "Export Objects", "mdi-export", False, False, "").ActionCode = _
             "Application.RunNext(" & _
            "function () {" & _
            "return $codeblock(" & _
            "function () {" & _
            "return Application.ExportObjects(rec.View,false);" & _
            "}," & _
            "function (name) {" & _
            "window.open('" & ApplicationHelper.GetURL() & "File/' + name);" & _
            "}" & _
            ");" & _
            "});"

            ' Instead of opening a file, its completion step only shows a message, because the
            ' results are fetched from the File list.
            BuiltinHelper.AddCustomAction(page, "Export Source (Individual)", "mdi-export", False, False, "").ActionCode = _
            "Application.RunNext(" & _
            "function () {" & _
            "return $codeblock(" & _
            "function () {" & _
            "return Application.ExportIndividualObjects(rec.View,true);" & _
            "}," & _
            "function () {" & _
            "Application.Message('Done. Please download from the File list');" & _
            "}" & _
            ");" & _
            "});"

            BuiltinHelper.AddCustomAction(page, "Import Objects", "mdi-import", False, False, "").ActionCode = _
            "Application.App.UploadObjects();"

            ' Same pattern as the exports: GetDependencies runs on the current view, and the
            ' returned file name is opened under the embedded URL.
            BuiltinHelper.AddCustomAction(page, "Get Dependencies", "mdi-link", False, False, "").ActionCode = _
            "Application.RunNext(" & _
            "function () {" & _
            "return $codeblock(" & _
            "function () {" & _
            "return Application.GetDependencies(rec.View);" & _
            "}," & _
            "function (name) {" & _
            "window.open('" & ApplicationHelper.GetURL() & "File/' + name);" & _
            "}" & _
            ");" & _
            "});"

            ' Server progress is shown before ResyncTables is called and is hidden in the
            ' completion function that reports success.
            BuiltinHelper.AddCustomAction(page, "Resync Tables", "mdi-cloud-sync", False, False, "").ActionCode = _
            "Application.RunNext(" & _
            "function () {" & _
            "return $codeblock(" & _
            "function () {" & _
            "UI.ShowServerProgress();" & _
            "return Application.ResyncTables(rec.View);" & _
            "}," & _
            "function () {" & _
            "UI.HideServerProgress();" & _
            "Application.Message('Sucessfully resynced sql tables');" & _
            "}" & _
            ");" & _
            "});"

            ' These four actions set a filter on Type using the same codes the Design and Run
            ' scripts test; "All" calls Filter with no value.
            BuiltinHelper.AddCustomAction(page, "Tables", "mdi-table", False, False, "").ActionCode = _
             "Application.RunNext(" & _
            "function(){ return viewer.Filter('Type','TABL'); });"

            BuiltinHelper.AddCustomAction(page, "Pages", "mdi-application", False, False, "").ActionCode = _
             "Application.RunNext(" & _
            "function(){ return viewer.Filter('Type','PAGE'); });"

            BuiltinHelper.AddCustomAction(page, "CodeModules", "mdi-language-javascript", False, False, "").ActionCode = _
             "Application.RunNext(" & _
            "function(){ return viewer.Filter('Type','CODE'); });"

            BuiltinHelper.AddCustomAction(page, "All", "mdi-table-of-contents", False, False, "").ActionCode = _
             "Application.RunNext(" & _
            "function(){ return viewer.Filter('Type'); });"


            ' Img comes first with an empty caption and width 20. Type and Solution are marked
            ' secondary, and Name is marked primary.
            BuiltinHelper.AddTextField(page, "Img", "", False, 20, "", "", False)
            BuiltinHelper.AddOptionField(page, "Type", "Type", True, 100, "").Options = "secondary"
            ' ID is the only field made Mandatory on this page.
            BuiltinHelper.AddIntegerField(page, "ID", "ID", True, 100, "", False).Mandatory = True
            BuiltinHelper.AddTextField(page, "Name", "Name", True, 300, "", "", False).Options = "primary"
            BuiltinHelper.AddTextField(page, "VersionList", "Version List", True, 100, "", "", False)
            BuiltinHelper.AddTextField(page, "Solution", "Solution", True, 100, "", "", False).Options = "secondary"
            BuiltinHelper.AddDateField(page, "Modified", "Modified", True, 100, "", "", False)
            BuiltinHelper.AddBooleanField(page, "Startup", "On Startup", False, 100, "")
            BuiltinHelper.AddBooleanField(page, "Customized", "Customized", True, 100, "")

            Return page

        End Function


    End Class

End Namespace
