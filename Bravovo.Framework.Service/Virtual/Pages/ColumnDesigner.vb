' Builds, on each request, a fresh description of the list page "VP$ColumnDesigner" over the
' "VT$Columns" source, where column definitions are added, deleted and edited in a grid. The
' constructor stores the caller's AuthInfo and also hands it to its own WebService instance.
' HandleRequest dispatches by method name, and PageFetch assembles the page in three steps: row
' actions first, then two dialog actions that open related designers for the selected column, then
' the grid fields in display order.
Imports Bravovo.Framework.InfoLayer

Namespace Virtual.Pages

    Public Class ColumnDesigner

        Private m_auth As AuthInfo
        Private m_service As New WebService

        Sub New(auth_ As AuthInfo)
            m_auth = auth_
            m_service.Auth = auth_
        End Sub

        ''' <summary>
        ''' Only "PageFetch" yields a result; any other method name falls through to Nothing, and
        ''' the three ByRef arguments are accepted but never read here.
        ''' </summary>
        Public Function HandleRequest(method_ As String, Optional ByRef arg1_ As Object = Nothing, Optional ByRef arg2_ As Object = Nothing, Optional ByRef arg3_ As Object = Nothing)

            Select Case method_
                Case "PageFetch"
                    Return PageFetch()
            End Select

            Return Nothing

        End Function

        Private Function PageFetch() As PageInfo
            Dim page = New PageInfo
            page.Name = "VP$ColumnDesigner"
            page.Caption = "Columns"
            page.SourceID = "VT$Columns"
            page.Type = "List"
            page.Icon = "mdi-table-column"
            page.LicensePart = "00002"
            page.InsertAllowed = True
            page.DeleteAllowed = True
            page.Options = "rowtemplate"

            ' The New and Delete actions are built directly as typed PageActionInfo objects; only
            ' the delete carries "lineaction".
            Dim newAction = New PageActionInfo
            newAction.Name = "New Column"
            newAction.Type = "New"
            page.AddAction(newAction)

            Dim delAction = New PageActionInfo
            delAction.Name = "Delete Column"
            delAction.Type = "Delete"
            delAction.Options = "lineaction"
            page.AddAction(delAction)

            ' Both dialogs filter their target page by the current row's TableName and Name, so
            ' they always open on the single column selected.
            BuiltinHelper.AddOpenPageAction(page, "Lookup Details", "mdi-table-search", "VP$LookupDesigner", "WHERE(TableName=FIELD(TableName), Name=FIELD(Name))", True, True).Options = "dialog;lineaction"

            BuiltinHelper.AddOpenPageAction(page, "Column Options", "mdi-table-column-plus-after", "VP$ColumnOptions", "WHERE(TableName=FIELD(TableName), Name=FIELD(Name))", True, True).Options = "dialog;lineaction"

            ' Fields are appended in the order shown; the "primary" and "secondary" options go to
            ' Name, Caption and Type.
            BuiltinHelper.AddTextField(page, "Key", "", False, 20, "", "", False)
            BuiltinHelper.AddTextField(page, "Name", "Name", True, 100, "", "", False).Options = "primary"
            BuiltinHelper.AddTextField(page, "Caption", "Caption", True, 100, "", "", False).Options = "secondary"
            BuiltinHelper.AddOptionField(page, "Type", "Type", True, 80, "").Options = "secondary"
            BuiltinHelper.AddTextField(page, "Size", "Size", True, 80, "", "", False)
            BuiltinHelper.AddBooleanField(page, "Small", "Small", True, 80, "")
            BuiltinHelper.AddTextField(page, "DecimalPlaces", "Scale / Precision", True, 80, "", "", False)
            BuiltinHelper.AddTextField(page, "OptionString", "Option String", True, 100, "", "", False)
            BuiltinHelper.AddTextField(page, "OptionCaption", "Option Caption", True, 100, "", "", False)
            BuiltinHelper.AddBooleanField(page, "Lookup", "Lookup", False, 80, "")
            BuiltinHelper.AddTextField(page, "InitValue", "Init Value", True, 100, "", "", False)


            Return page
        End Function


    End Class

End Namespace
