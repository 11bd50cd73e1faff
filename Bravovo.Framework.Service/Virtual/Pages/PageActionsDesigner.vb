' Builds five virtual pages in code: a report list, the user's home page, and designers for page
' tabs, field options and page actions. The two designers can also move a tab or an action inside
' a stored page. Each class takes the caller's AuthInfo and passes it to its own WebService.
' Callers reach a class only through HandleRequest, whose method string picks PageFetch or
' PageRunAction. PageFetch fills a new PageInfo through BuiltinHelper; only RoleCenterPage reads
' data for it. PageRunAction gets the selected record and the clicked action, loads the page named
' by the record's PageName, and reorders one of its lists.
Imports System.Web
Imports System.Data.SqlClient

Imports Bravovo.Framework.InfoLayer
Imports Bravovo.Framework.DataLayer
Imports Ionic.Zip
Imports Bravovo.Framework.Service.Virtual.Tables

Namespace Virtual.Pages
''' <summary>
''' A list over Xpress Object whose View keeps only PAGE rows of one version value, sorted by Type
''' and ID, with New, Delete, Design and Run actions.
''' </summary>
Public Class UserReports
    Private m_auth As AuthInfo
    Private m_service As New WebService

    Public Sub New(ByVal auth_ As AuthInfo)
        m_auth = auth_
        m_service.Auth = auth_
    End Sub

    ''' <summary>
    ''' Only "PageFetch" is answered. Any other method string returns Nothing, and the three
    ''' optional arguments are never read.
    ''' </summary>
    Public Function HandleRequest(ByVal method_ As String, Optional ByRef arg1_ As Object = Nothing, Optional ByRef arg2_ As Object = Nothing, Optional ByRef arg3_ As Object = Nothing) As Object
        Select Case method_
            Case "PageFetch"
                Return PageFetch()

        End Select
        Return Nothing
    End Function


    Private Function PageFetch() As PageInfo
        Dim l_page As New PageInfo
        l_page.Caption = "User Reports"
        l_page.Name = "VP$UserReports"
        l_page.SourceID = "Xpress Object"
        l_page.LicensePart = "00002"
        l_page.Type = "List"
        l_page.Icon = "mdi-chart-areaspline"
        l_page.DeleteAllowed = True
        l_page.InsertAllowed = True

        l_page.View = "SORTING(Type,ID) WHERE(Type=CONST(PAGE), Version=CONST(00050))"
        l_page.Options = "rowtemplate"

        BuiltinHelper.AddNewAction(l_page, "New")
        BuiltinHelper.AddDeleteAction(l_page, "Delete")
        Dim l_designAction = BuiltinHelper.AddCustomAction(l_page, "Design", "mdi-table-edit", True, False, "")
        ' The action code is JavaScript run in the browser. It opens the report designer filtered
        ' to the clicked row, building the WHERE text from rec.Name at run time, and it also fires
        ' on a row double-click.
        l_designAction.ActionCode = "Application.App.LoadPage('VP$ReportDesigner','WHERE(Name=CONST('+rec.Name+'))');"
        l_designAction.OnDoubleClick = True
        l_designAction.Options = "lineaction"

        Dim l_runAction = BuiltinHelper.AddCustomAction(l_page, "Run", "mdi-play", True, False, "")
        ' Run only opens a PageViewer on the row's Name inside Application.RunNext. The server is
        ' given nothing to do for this action.
        l_runAction.ActionCode = "Application.RunNext(function(){ var pge = new PageViewer({ id: rec.Name }); return pge.Open();});"

        BuiltinHelper.AddIntegerField(l_page, "ID", "ID", True, 100, "", False).Options = "secondary"
        BuiltinHelper.AddTextField(l_page, "Name", "Name", True, 300, "", "", False).Options = "primary"
        BuiltinHelper.AddTextField(l_page, "VersionList", "Version List", True, 100, "", "", False)
        BuiltinHelper.AddDateField(l_page, "Modified", "Modified", True, 100, "", "", False)

        Return l_page
    End Function

End Class

''' <summary>
''' Builds the current user's home page as a card. Each tab comes from a row of the role center view
''' for that user and is keyed by its Part Caption.
''' </summary>
Public Class RoleCenterPage
    Private m_auth As AuthInfo
    Private m_service As New WebService

    ''' <summary>
    ''' Holds the records added as tabs so far, keyed by Part Caption. It lives as long as the
    ''' object, and PageFetch adds to it without clearing it. Keys of a Visual Basic Collection
    ''' ignore case, so "Sales" and "SALES" count as the same caption.
    ''' </summary>
    Private m_added As New Collection
    Public Sub New(ByVal auth_ As AuthInfo)
        m_auth = auth_
        m_service.Auth = auth_
    End Sub

    Public Function HandleRequest(ByVal method_ As String, Optional ByRef arg1_ As Object = Nothing, Optional ByRef arg2_ As Object = Nothing, Optional ByRef arg3_ As Object = Nothing) As Object
        Select Case method_
            Case "PageFetch"
                Return PageFetch()

        End Select
        Return Nothing
    End Function


    Private Function PageFetch() As PageInfo
        Dim l_page As New PageInfo
        l_page.Name = "VP$RoleCenterPage"
        l_page.Caption = InfoLayer.Globals.GlobalLanguage("S_HOME")
        l_page.SourceID = "VT$RoleCenter"

        l_page.Type = "Card"
        l_page.Icon = "mdi-view-dashboard"
        l_page.LicensePart = "00002"

        ' SkipErrors is on only for the first fetch. When that fetch gives Nothing, the Xpress
        ' Role Center View is fetched instead, with SkipErrors already back off.
        m_service.SkipErrors = True
        Dim l_RcTable = m_service.TableFetch("Role Center View", True)
        m_service.SkipErrors = False
        If l_RcTable Is Nothing Then
            l_RcTable = m_service.TableFetch("Xpress Role Center View", True)
        End If


        ' Rows are read in the WebService's current transaction and limited to the logged-in user.
        ' The username goes through SanitizeSQL because it is pasted into the view text.
        Dim l_trans = DirectCast(m_service.GetTransaction(), SqlTransaction)
        Dim l_data As New RecordData(l_trans, m_service.GetLicense())
        Dim l_ts As New RecordSetInfo(l_RcTable.Name)
        l_ts.View = "WHERE(UserName=CONST(" + SecurityHelper.SanitizeSQL(m_auth.Username) + "))"
        Dim l_recs = l_data.FindSet(l_ts, l_RcTable, Nothing, False)

        For Each l_rec In l_recs
            Dim l_skip As Boolean = False
            ' An earlier row with the same caption is replaced only if it was marked Overridable;
            ' otherwise the new row is dropped. Example: rows Sales/Overridable/P1, then Sales/not
            ' overridable/P2, then Sales/P3. The first adds a tab, the second replaces it with P2,
            ' and the third is skipped because P2 is not overridable.
            If m_added.Contains(l_rec.GetValue("Part Caption")) Then
                If m_added.Item(l_rec.GetValue("Part Caption")).GetValue("Overridable") = True Then
                    'Previous entry may be overridden, so replace it
                    l_page.RemoveTab(l_rec.GetValue("Part Caption"))
                    m_added.Remove(l_rec.GetValue("Part Caption"))


                Else
                    l_skip = True

                End If

            End If


            ' Any row whose Home Part page the user may not select is dropped. This check runs
            ' after the override step, so a forbidden overriding row still removes the earlier tab
            ' and leaves that caption with no tab.
            If InfoHelper.CanSelect(m_service.MyUserSecurity, "PAGE", l_rec.GetValue("Home Part")) = False Then
                l_skip = True
            End If

            If l_skip = False Then
                Dim l_tab As New PageTabInfo(l_rec.GetValue("Part Caption"), "", l_rec.GetValue("Home Part"), "", l_rec.GetValue("Sort"))
                l_tab.Options = l_rec.GetValue("Options")

                l_page.AddTab(l_tab)
                ' The whole record is stored, not just the tab, so a later row with the same
                ' caption can read its Overridable flag.
                m_added.Add(l_rec, l_rec.GetValue("Part Caption"))


            End If
        Next

        ' Tabs are added in row order, so this sort by each tab's Sort number sets the shown
        ' order. For example, Sort values 30, 10, 20 end up as 10, 20, 30.
        l_page.TabList.Sort(New PageTabComparer())

        Return l_page
    End Function

End Class

''' <summary>
''' A list over VT$PageTabs for editing one page's tabs. Four server-side line actions move the
''' selected tab.
''' </summary>
Public Class PageTabsDesigner
    Private m_auth As AuthInfo
    Private m_service As New WebService

    Public Sub New(ByVal auth_ As AuthInfo)
        m_auth = auth_
        m_service.Auth = auth_
    End Sub

    ''' <summary>
    ''' For PageRunAction, arg1_ must be the selected RecordInfo and arg2_ the clicked
    ''' PageActionInfo. Both are cast with DirectCast, so any other type throws
    ''' InvalidCastException.
    ''' </summary>
    Public Function HandleRequest(ByVal method_ As String, Optional ByRef arg1_ As Object = Nothing, Optional ByRef arg2_ As Object = Nothing, Optional ByRef arg3_ As Object = Nothing) As Object
        Select Case method_
            Case "PageFetch"
                Return PageFetch()
            Case "PageRunAction"
                Return PageRunAction(arg1_, arg2_)

        End Select
        Return Nothing
    End Function

    Private Function PageFetch() As PageInfo
        Dim l_page As New PageInfo
        l_page.Name = "VP$PageTabsDesigner"
        l_page.Caption = "Page Tabs: {PageName}"
        l_page.SourceID = "VT$PageTabs"

        l_page.Type = "List"
        l_page.Icon = "mdi-tab"
        l_page.LicensePart = "00002"


        l_page.InsertAllowed = True
        l_page.DeleteAllowed = True

        l_page.Options = "rowtemplate"

        Dim l_new As New PageActionInfo
        l_new.Name = "New Tab"
        l_new.Type = "New"
        l_page.AddAction(l_new)

        Dim l_d As New PageActionInfo
        l_d.Name = "Delete Tab"
        l_d.Type = "Delete"
        l_d.Options = "lineaction"
        l_page.AddAction(l_d)

        Dim l_up As PageActionInfo
        ' These four action names must match exactly the strings PageRunAction compares against.
        ' An action whose name matches none of them does nothing and returns "".
        l_up = BuiltinHelper.AddCustomAction(l_page, "Move to Start", "mdi-chevron-double-up", True, True, "lineaction")
        l_up.ServerAction = True

        l_up = BuiltinHelper.AddCustomAction(l_page, "Move Up", "mdi-chevron-up", True, True, "lineaction")
        l_up.ServerAction = True

        Dim l_down As PageActionInfo

        l_down = BuiltinHelper.AddCustomAction(l_page, "Move Down", "mdi-chevron-down", True, True, "lineaction")
        l_down.ServerAction = True

        l_down = BuiltinHelper.AddCustomAction(l_page, "Move to End", "mdi-chevron-double-down", True, True, "lineaction")
        l_down.ServerAction = True


        BuiltinHelper.AddTextField(l_page, "Name", "Name", True, 200, "", "", False).Options = "primary"
        BuiltinHelper.AddOptionField(l_page, "ID", "Page", True, 100, "").Options = "secondary"

        BuiltinHelper.AddTextField(l_page, "TabView", "View", True, 200, "", "", False)

        BuiltinHelper.AddTextField(l_page, "Options", "Options", True, 200, "", "", False)
        Return l_page
    End Function

    ''' <summary>
    ''' Loads the page named by the record's PageName through the Page table service. It then moves
    ''' the tab whose Name equals the record's Name within that page's TabList. If nothing matches,
    ''' the tab is already at the edge, or the action is unknown, the list is left as it was and ""
    ''' is returned as well.
    ''' </summary>
    Private Function PageRunAction(ByRef arg1_ As Object, ByRef arg2_ As Object) As String
        Dim l_rec As RecordInfo = DirectCast(arg1_, RecordInfo)
        Dim l_act As PageActionInfo = DirectCast(arg2_, PageActionInfo)

        Dim l_page_service As New Bravovo.Framework.Service.Virtual.Tables.Page(m_auth)
        Dim l_page As PageInfo = l_page_service.GetRecord(l_rec.GetValue("PageName"))

        ' Example: in [A,B,C], moving C up finds it at position 2. RemoveAt(2) leaves [A,B], and
        ' Insert(1,C) gives [A,C,B].
        If (l_act.Name = "Move Up") Then
            Dim l_pos = 0
            ' The loop returns right after changing the list, so enumeration never goes on over a
            ' list it has modified. A tab at position 0 stays where it is and the search
            ' continues, so if names are duplicated a later tab with the same name is moved
            ' instead.
            For Each l_tab As PageTabInfo In l_page.TabList
                If (l_tab.Name = l_rec.GetValue("Name") And l_pos <> 0) Then
                    l_page.TabList.RemoveAt(l_pos)
                    l_page.TabList.Insert(l_pos - 1, l_tab)
                    Return ""
                End If
                l_pos += 1
            Next
        End If

        ' A match is moved only while it is not last. Example: in [A,B,C], moving B down removes
        ' it at position 1, leaving [A,C], and Insert(2,B) gives [A,C,B].
        If (l_act.Name = "Move Down") Then
            Dim l_pos = 0
            For Each l_tab As PageTabInfo In l_page.TabList
                If (l_tab.Name = l_rec.GetValue("Name") And l_pos < l_page.TabList.Count - 1) Then
                    l_page.TabList.RemoveAt(l_pos)
                    l_page.TabList.Insert(l_pos + 1, l_tab)
                    Return ""
                End If
                l_pos += 1
            Next
        End If

        ' Example: in [A,B,C], moving C to the start removes it, leaving [A,B], and inserts it at
        ' 0, giving [C,A,B]. A tab already first is left alone.
        If (l_act.Name = "Move to Start") Then
            Dim l_pos = 0
            For Each l_tab As PageTabInfo In l_page.TabList
                If (l_tab.Name = l_rec.GetValue("Name") And l_pos <> 0) Then
                    l_page.TabList.RemoveAt(l_pos)
                    l_page.TabList.Insert(0, l_tab)
                    Return ""
                End If
                l_pos += 1
            Next
        End If

        ' The last tab is skipped, since removing and appending it would change nothing. Any other
        ' match is removed and appended: moving A in [A,B,C] gives [B,C,A].
        If (l_act.Name = "Move to End") Then
            Dim l_pos = 0
            For Each l_tab As PageTabInfo In l_page.TabList
                If (l_tab.Name = l_rec.GetValue("Name") And l_pos < l_page.TabList.Count - 1) Then
                    l_page.TabList.RemoveAt(l_pos)
                    l_page.TabList.Add(l_tab)
                    Return ""
                End If
                l_pos += 1
            Next
        End If

        Return ""
    End Function

End Class

''' <summary>
''' A card over VT$PageFields for one field's mask, increment delta, totals flag and options. It
''' defines no actions and answers only PageFetch.
''' </summary>
Public Class FieldOptions
    Private m_auth As AuthInfo
    Private m_service As New WebService

    Public Sub New(ByVal auth_ As AuthInfo)
        m_auth = auth_
        m_service.Auth = auth_
    End Sub

    Public Function HandleRequest(ByVal method_ As String, Optional ByRef arg1_ As Object = Nothing, Optional ByRef arg2_ As Object = Nothing, Optional ByRef arg3_ As Object = Nothing) As Object
        Select Case method_
            Case "PageFetch"
                Return PageFetch()
        End Select
        Return Nothing
    End Function

    Private Function PageFetch() As PageInfo
        Dim l_page As New PageInfo
        l_page.Name = "VP$FieldOptions"
        l_page.Caption = "Field Options"
        l_page.SourceID = "VT$PageFields"

        l_page.Type = "Card"
        l_page.Icon = "mdi-textbox"
        l_page.LicensePart = "00002"

        l_page.Options = "rowtemplate"

        BuiltinHelper.AddTextField(l_page, "Name", "Name", False, 100, "", "", False)

        BuiltinHelper.AddTextField(l_page, "Mask", "Mask", True, 80, "", "", False)
        BuiltinHelper.AddDecimalField(l_page, "IncrementDelta", "Delta", True, 80, "")
        BuiltinHelper.AddBooleanField(l_page, "Totals", "Totals", True, 80, "")

        BuiltinHelper.AddTextField(l_page, "Options", "Options", True, 100, "", "", False)
        Return l_page
    End Function

End Class

''' <summary>
''' Follows the PageTabsDesigner pattern, applied to a page's Actions list. It is a list over
''' VT$PageActions with New, Delete and the four server-side move actions.
''' </summary>
Public Class PageActionsDesigner
    Private m_auth As AuthInfo
    Private m_service As New WebService

    Public Sub New(ByVal auth_ As AuthInfo)
        m_auth = auth_
        m_service.Auth = auth_
    End Sub

    Public Function HandleRequest(ByVal method_ As String, Optional ByRef arg1_ As Object = Nothing, Optional ByRef arg2_ As Object = Nothing, Optional ByRef arg3_ As Object = Nothing) As Object
        Select Case method_
            Case "PageFetch"
                Return PageFetch()
            Case "PageRunAction"
                Return PageRunAction(arg1_, arg2_)

        End Select
        Return Nothing
    End Function

    Private Function PageFetch() As PageInfo
        Dim l_page As New PageInfo
        l_page.Name = "VP$PageActionsDesigner"
        l_page.Caption = "Page Actions: {PageName}"
        l_page.SourceID = "VT$PageActions"

        l_page.Type = "List"
        l_page.Icon = "mdi-gesture-tap"
        l_page.LicensePart = "00002"

        l_page.InsertAllowed = True
        l_page.DeleteAllowed = True

        l_page.Options = "rowtemplate"

        Dim l_new As New PageActionInfo
        l_new.Name = "New Action"
        l_new.Type = "New"
        l_page.AddAction(l_new)

        Dim l_d As New PageActionInfo
        l_d.Name = "Delete Action"
        l_d.Type = "Delete"
        l_d.Options = "lineaction"
        l_page.AddAction(l_d)

        Dim l_up As PageActionInfo
        l_up = BuiltinHelper.AddCustomAction(l_page, "Move to Start", "mdi-chevron-double-up", True, True, "lineaction")
        l_up.ServerAction = True

        l_up = BuiltinHelper.AddCustomAction(l_page, "Move Up", "mdi-chevron-up", True, True, "lineaction")
        l_up.ServerAction = True

        Dim l_down As PageActionInfo

        l_down = BuiltinHelper.AddCustomAction(l_page, "Move Down", "mdi-chevron-down", True, True, "lineaction")
        l_down.ServerAction = True

        l_down = BuiltinHelper.AddCustomAction(l_page, "Move to End", "mdi-chevron-double-down", True, True, "lineaction")
        l_down.ServerAction = True


        BuiltinHelper.AddTextField(l_page, "Name", "Name", True, 200, "", "", False).Options = "primary"
        BuiltinHelper.AddOptionField(l_page, "Type", "Type", True, 80, "").Options = "secondary"
        BuiltinHelper.AddTextField(l_page, "ReferencePage", "Reference Page", True, 100, "", "", False)
        BuiltinHelper.AddBooleanField(l_page, "OnDoubleClick", "Double Click", True, 100, "")

        BuiltinHelper.AddBooleanField(l_page, "Reload", "Reload", True, 80, "")
        BuiltinHelper.AddTextField(l_page, "Image", "Image", True, 100, "", "", False)
        BuiltinHelper.AddBooleanField(l_page, "ReloadParent", "Reload Parent", True, 80, "")

        BuiltinHelper.AddBooleanField(l_page, "AvailableOffline", "Avail Offline", True, 80, "")
        BuiltinHelper.AddTextField(l_page, "ActionView", "Action View", True, 200, "", "", False)
        BuiltinHelper.AddBooleanField(l_page, "ServerAction", "Server Action", True, 80, "")
        BuiltinHelper.AddBooleanField(l_page, "RecordRequired", "Record Required", True, 80, "")

        BuiltinHelper.AddTextField(l_page, "Options", "Options", True, 200, "", "", False)
        Return l_page
    End Function

    ''' <summary>
    ''' Makes the same four moves as PageTabsDesigner.PageRunAction, but on l_page.Actions, matching
    ''' on the action Name. Only the first matching action that is able to move is touched, and the
    ''' method returns as soon as it moves.
    ''' </summary>
    Private Function PageRunAction(ByRef arg1_ As Object, ByRef arg2_ As Object) As String
        Dim l_rec As RecordInfo = DirectCast(arg1_, RecordInfo)
        Dim l_act As PageActionInfo = DirectCast(arg2_, PageActionInfo)

        Dim l_page_service As New Bravovo.Framework.Service.Virtual.Tables.Page(m_auth)
        Dim l_page As PageInfo = l_page_service.GetRecord(l_rec.GetValue("PageName"))

        If (l_act.Name = "Move Up") Then
            Dim l_pos = 0
            For Each l_action As PageActionInfo In l_page.Actions
                ' And evaluates both sides on every pass. The position test alone is what stops
                ' the first action from being moved up.
                If (l_action.Name = l_rec.GetValue("Name") And l_pos <> 0) Then
                    l_page.Actions.RemoveAt(l_pos)
                    l_page.Actions.Insert(l_pos - 1, l_action)
                    Return ""
                End If
                l_pos += 1
            Next
        End If

        If (l_act.Name = "Move Down") Then
            Dim l_pos = 0
            For Each l_action As PageActionInfo In l_page.Actions
                If (l_action.Name = l_rec.GetValue("Name") And l_pos < l_page.Actions.Count - 1) Then
                    l_page.Actions.RemoveAt(l_pos)
                    l_page.Actions.Insert(l_pos + 1, l_action)
                    Return ""
                End If
                l_pos += 1
            Next
        End If

        If (l_act.Name = "Move to Start") Then
            Dim l_pos = 0
            For Each l_action As PageActionInfo In l_page.Actions
                If (l_action.Name = l_rec.GetValue("Name") And l_pos <> 0) Then
                    l_page.Actions.RemoveAt(l_pos)
                    l_page.Actions.Insert(0, l_action)
                    Return ""
                End If
                l_pos += 1
            Next
        End If

        If (l_act.Name = "Move to End") Then
            Dim l_pos = 0
            For Each l_action As PageActionInfo In l_page.Actions
                If (l_action.Name = l_rec.GetValue("Name") And l_pos < l_page.Actions.Count - 1) Then
                    l_page.Actions.RemoveAt(l_pos)
                    l_page.Actions.Add(l_action)
                    Return ""
                End If
                l_pos += 1
            Next
        End If

        ' Reached when nothing moved or when the action name is none of the four.
        Return ""
    End Function

End Class

End Namespace
