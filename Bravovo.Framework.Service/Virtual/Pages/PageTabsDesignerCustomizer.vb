' Serves a virtual list page, VP$PageTabsDesignerCustomizer over VT$PageTabs, that lists the tabs
' of a page by name and reorders them. HandleRequest sends "PageFetch" to PageFetch, which builds
' the definition with four server-side move line actions. It sends "PageRunAction" to
' PageRunAction, which loads the subject page by the row's PageName and moves the tab whose Name
' matches within TabList. The reordering follows the same rules as the field reordering, applied
' to TabList instead of Fields.
Imports Bravovo.Framework.DataLayer
Imports Bravovo.Framework.InfoLayer
Imports Bravovo.Framework.LoggingLayer

Namespace Virtual.Pages

  Public Class PageTabsDesignerCustomizer

    Private m_auth As AuthInfo
    Private m_service As New WebService()

    Sub New(auth_ As AuthInfo)
      m_auth = auth_
      m_service.Auth = auth_
    End Sub

    ''' <summary>
    ''' Unknown method names return Nothing; PageRunAction expects arg1_ to be the row's RecordInfo
    ''' and arg2_ the clicked PageActionInfo.
    ''' </summary>
    Public Function HandleRequest(method_ As String, Optional ByRef arg1_ As Object = Nothing, Optional ByRef arg2_ As Object = Nothing, Optional ByRef arg3_ As Object = Nothing) As Object

      Select Case method_
        Case "PageFetch" : Return PageFetch()
        Case "PageRunAction" : Return PageRunAction(arg1_, arg2_)
        Case Else : Return Nothing
      End Select

    End Function

    Private Function PageFetch() As PageInfo

      Dim l_page As New PageInfo()

      l_page.Name = "VP$PageTabsDesignerCustomizer"
      l_page.Caption = "Page Tabs: {PageName}"
      l_page.SourceID = "VT$PageTabs"
      l_page.Type = "List"
      l_page.Icon = "mdi-tab"
      l_page.LicensePart = "00002"
      l_page.Options = "rowtemplate"

      ' The action names set here are the exact strings PageRunAction tests, so renaming one here
      ' without changing it there leaves that button without effect.
      Dim l_actMoveToStart As PageActionInfo = BuiltinHelper.AddCustomAction(l_page, "Move to Start", "mdi-chevron-double-up", True, True, "lineaction")
      l_actMoveToStart.ServerAction = True
      Dim l_actMoveUp As PageActionInfo = BuiltinHelper.AddCustomAction(l_page, "Move Up", "mdi-chevron-up", True, True, "lineaction")
      l_actMoveUp.ServerAction = True
      Dim l_actMoveDown As PageActionInfo = BuiltinHelper.AddCustomAction(l_page, "Move Down", "mdi-chevron-down", True, True, "lineaction")
      l_actMoveDown.ServerAction = True
      Dim l_actMoveToEnd As PageActionInfo = BuiltinHelper.AddCustomAction(l_page, "Move to End", "mdi-chevron-double-down", True, True, "lineaction")
      l_actMoveToEnd.ServerAction = True


      'Add fields
      BuiltinHelper.AddTextField(l_page, "Name", "Name", False, 200, "", "", False).Options = "primary"

      Return l_page

    End Function

    ''' <summary>
    ''' Always returns an empty string. l_pos is the index of the tab being examined and starts at
    ''' 0; only one action block can run, so sharing it is fine.
    ''' </summary>
    Private Function PageRunAction(ByRef arg1_ As Object, ByRef arg2_ As Object) As String

      Dim l_rec As RecordInfo = arg1_
      Dim l_action As PageActionInfo = arg2_
      Dim l_tab As PageTabInfo
      Dim l_table As New Tables.Page(m_auth)
      Dim l_page As PageInfo
      Dim l_pos As Integer

      'Read subject page
      l_page = l_table.GetRecord(l_rec.GetValue("PageName"))

      'Move up
      If l_action.Name = "Move Up" Then

        ' If two tabs share a Name, the first one not at index 0 is moved. Example: [T1,T2,T3],
        ' Move Up on T2: RemoveAt(1) gives [T1,T3], Insert(0,T2) gives [T2,T1,T3].
        For Each l_tab In l_page.TabList
          If l_tab.Name = l_rec.GetValue("Name") And l_pos <> 0 Then
            l_page.TabList.RemoveAt(l_pos)
            l_page.TabList.Insert(l_pos - 1, l_tab)
            ' Leaving the loop at once keeps the enumerator from running over the list just
            ' changed.
            Return ""
          End If
          l_pos = l_pos + 1
        Next


      End If

      'Move down
      If l_action.Name = "Move Down" Then

        For Each l_tab In l_page.TabList
          ' The last tab cannot move down. Count is taken before RemoveAt, so l_pos + 1 is still a
          ' valid insert index afterwards.
          If l_tab.Name = l_rec.GetValue("Name") And l_pos < l_page.TabList.Count - 1 Then
            l_page.TabList.RemoveAt(l_pos)
            l_page.TabList.Insert(l_pos + 1, l_tab)
            Return ""
          End If
          l_pos = l_pos + 1
        Next

      End If

      'Move to start
      If l_action.Name = "Move to Start" Then

        For Each l_tab In l_page.TabList
          ' Example: [T1,T2,T3], Move to Start on T3: RemoveAt(2) then Insert(0) gives [T3,T1,T2];
          ' a tab already first is skipped.
          If l_tab.Name = l_rec.GetValue("Name") And l_pos <> 0 Then
            l_page.TabList.RemoveAt(l_pos)
            l_page.TabList.Insert(0, l_tab)
            Return ""
          End If
          l_pos = l_pos + 1
        Next

      End If

      'Move to end
      If l_action.Name = "Move to End" Then

        For Each l_tab In l_page.TabList
          ' Example: [T1,T2,T3] on T1 gives [T2,T3,T1]; the last tab fails the index test and
          ' stays.
          If l_tab.Name = l_rec.GetValue("Name") And l_pos < l_page.TabList.Count - 1 Then
            l_page.TabList.RemoveAt(l_pos)
            l_page.TabList.Add(l_tab)
            Return ""
          End If
          l_pos = l_pos + 1
        Next

      End If

      ' Nothing matched or the action is unknown; the loaded page is left unchanged.
      Return ""

    End Function

  End Class

End Namespace
