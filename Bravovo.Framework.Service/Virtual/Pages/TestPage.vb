' Builds the card page "VP$TestPage" over "VT$TestTable" as a catalogue of page features. These
' include open-page and dialog actions, a client script that returns a value, a server action, two
' progress loops, tabs, and one field from each BuiltinHelper field kind. HandleRequest routes
' "PageFetch" and "PageRunAction". PageRunAction answers only the "Test Server" action, and
' TestSubPage is embedded both as a dialog and as a tab.
Imports Bravovo.Framework.InfoLayer

Namespace Virtual.Pages


    Public Class TestPage

        Private m_auth As AuthInfo
        Private m_service As New WebService

        Sub New(auth_ As AuthInfo)
            m_auth = auth_
            m_service.Auth = auth_
        End Sub

        Public Function HandleRequest(method_ As String, Optional ByRef arg1_ As Object = Nothing, Optional ByRef arg2_ As Object = Nothing, Optional ByRef arg3_ As Object = Nothing)

            Select Case method_
                Case "PageFetch"
                    ' arg1_ is passed along to PageFetch, which never reads it.
                    Return PageFetch(arg1_)
                Case "PageRunAction"
                    Return PageRunAction(arg1_, arg2_)

            End Select

            Return Nothing

        End Function

        Private Function PageFetch(ByRef arg1_) As PageInfo
            Dim page = New PageInfo
            page.Caption = "Test Page"
            page.Name = "VP$TestPage"
            page.SourceID = "VT$TestTable"
            page.LicensePart = "00002"
            page.Type = "Card"
            page.Icon = "users1"

            ' The "Open" action reopens this same page, filtered to the current record's ID.
            BuiltinHelper.AddOpenPageAction(page, "Open", "", "VP$TestPage", "WHERE (ID=FIELD(ID))", True, True)

            BuiltinHelper.AddCustomAction(page, "Test", "", False, True, "").ActionCode = "return 'Test';"

            BuiltinHelper.AddCustomAction(page, "Test Server", "", False, True, "").ServerAction = True

            ' Nothing is passed as the page, and the returned actions are assigned as the open and
            ' close handlers; neither is given any ActionCode.
            page.OpenAction = BuiltinHelper.AddCustomAction(Nothing, "OnOpen", "", False, False, "")
            page.CloseAction = BuiltinHelper.AddCustomAction(Nothing, "OnClose", "", False, False, "")

            ' $loop calls the function with a counter i and repeats while it returns $next. Once i
            ' reaches 200, the progress display is hidden.
            BuiltinHelper.AddCustomAction(page, "Test Progress", "", False, True, "").ActionCode =
                "return $loop(function(i){" & _
                "Application.ShowProgress('Testing Progress '+i);" & _
                "if(i < 200)return $next;" & _
                "Application.HideProgress();" & _
                "});"

            ' This variant passes i and 200 as current and total, so i=50 shows 50 of 200.
            BuiltinHelper.AddCustomAction(page, "Test Progress %", "", False, True, "").ActionCode =
                "return $loop(function(i){" & _
                "Application.ShowProgress('Testing Percentage',null,i,200);" & _
                "if(i < 200)return $next;" & _
                "Application.HideProgress();" & _
                "});"

            BuiltinHelper.AddOpenPageAction(page, "Test Dialog", "", "VP$TestSubPage", "WHERE (ID=FIELD(ID))", True, True).Options = "dialog"

            ' Tab 1 is a factbox with no page of its own. Tab 2 embeds VP$TestSubPage filtered on
            ' ID, and Description is placed on Tab 1 through its sixth argument.
            page.AddTab(New PageTabInfo("Tab 1", "factbox", "", "", 0))
            page.AddTab(New PageTabInfo("Tab 2", "", "VP$TestSubPage", "WHERE (ID=FIELD(ID))", 0))

            BuiltinHelper.AddIntegerField(page, "ID", "ID", True, 200, "", False)
            ' The "mobileonly" and "desktoponly" options are combined in one semicolon-separated
            ' string.
            BuiltinHelper.AddTextField(page, "Code", "Code", True, 200, "", "", False).Options = "mobileonly;desktoponly"
            BuiltinHelper.AddTextField(page, "Description", "Description", True, 200, "Tab 1", "", False)
            BuiltinHelper.AddDateField(page, "Date", "Date", True, 200, "", "", False)
            BuiltinHelper.AddOptionField(page, "Option", "Option", True, 200, "")
            BuiltinHelper.AddBooleanField(page, "Boolean", "Boolean", True, 200, "")
            ' IncrementDelta sets 0.5 as the step value for the Decimal field.
            BuiltinHelper.AddDecimalField(page, "Decimal", "Decimal", True, 200, "").IncrementDelta = 0.5D
            BuiltinHelper.AddTimeField(page, "Time", "Time", True, 200, "")
            BuiltinHelper.AddDateTimeField(page, "DateTime", "DateTime", True, 200, "")
            BuiltinHelper.AddTextField(page, "Lookup", "Lookup", True, 200, "", "", False)
            BuiltinHelper.AddTextField(page, "Lookup2", "Lookup2", True, 200, "", "", False)
            Return page
        End Function

        ''' <summary>
        ''' record is cast but not used. Only "Test Server" returns "Server Test!", and every other
        ''' action returns "".
        ''' </summary>
        Private Function PageRunAction(ByRef arg1_ As Object, ByRef arg2_ As Object) As Object
            Dim record As RecordInfo = arg1_
            Dim action As PageActionInfo = arg2_

            If action.Name = "Test Server" Then
                Return "Server Test!"
            End If

            Return ""
        End Function

    End Class

End Namespace
