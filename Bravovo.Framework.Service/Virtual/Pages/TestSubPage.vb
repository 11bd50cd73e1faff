' Builds the list page "VP$TestSubPage" over the same "VT$TestTable" as TestPage, which shows it
' in its "Tab 2" tab and its "Test Dialog" action, each filtered by ID. It repeats TestPage's
' fields but leaves Description off any tab. It adds a factbox tab that shows the "Solutions" page
' filtered by the row's Description. HandleRequest answers only "PageFetch" and returns Nothing
' for any other name.
Imports Bravovo.Framework.InfoLayer

Namespace Virtual.Pages


    Public Class TestSubPage

        Private m_auth As AuthInfo
        Private m_service As New WebService

        Sub New(auth_ As AuthInfo)
            m_auth = auth_
            m_service.Auth = auth_
        End Sub

        Public Function HandleRequest(method_ As String, Optional ByRef arg1_ As Object = Nothing, Optional ByRef arg2_ As Object = Nothing, Optional ByRef arg3_ As Object = Nothing)

            Select Case method_
                Case "PageFetch"
                    ' arg1_ is forwarded to PageFetch but never read there.
                    Return PageFetch(arg1_)
            End Select

            Return Nothing

        End Function

        Private Function PageFetch(ByRef arg1_) As PageInfo
            Dim page = New PageInfo
            page.Caption = "Test Sub Page"
            page.Name = "VP$TestSubPage"
            page.SourceID = "VT$TestTable"
            page.LicensePart = "00002"
            page.Type = "List"
            page.Icon = "users1"

            ' The factbox filter links each row to Solutions records with an equal Description.
            page.AddTab(New PageTabInfo("Tab 3", "factbox", "Solutions", "WHERE (Description=FIELD(Description))", 0))

            ' The field list matches TestPage's order, widths and options, so both pages show the
            ' same record shape.
            BuiltinHelper.AddIntegerField(page, "ID", "ID", True, 200, "", False)
            BuiltinHelper.AddTextField(page, "Code", "Code", True, 200, "", "", False).Options = "mobileonly;desktoponly"
            BuiltinHelper.AddTextField(page, "Description", "Description", True, 200, "", "", False)
            BuiltinHelper.AddDateField(page, "Date", "Date", True, 200, "", "", False)
            BuiltinHelper.AddOptionField(page, "Option", "Option", True, 200, "")
            BuiltinHelper.AddBooleanField(page, "Boolean", "Boolean", True, 200, "")
            BuiltinHelper.AddDecimalField(page, "Decimal", "Decimal", True, 200, "").IncrementDelta = 0.5D
            BuiltinHelper.AddTimeField(page, "Time", "Time", True, 200, "")
            BuiltinHelper.AddDateTimeField(page, "DateTime", "DateTime", True, 200, "")
            BuiltinHelper.AddTextField(page, "Lookup", "Lookup", True, 200, "", "", False)
            BuiltinHelper.AddTextField(page, "Lookup2", "Lookup2", True, 200, "", "", False)
            Return page
        End Function

    End Class

End Namespace
