' Serves the list page VP$ReportFieldsDesigner over VT$PageFields that edits the columns of a user
' report, shown as the Columns tab of VP$ReportDesigner. Unlike the plain field list, columns can
' be inserted and deleted through actions of the built-in New and Delete types, and each column
' has a TotalsType option. HandleRequest routes "PageFetch" to the definition builder and
' "PageRunAction" to the reordering code. The reordering loads the report page by the row's
' PageName and moves the column with the row's Name within Fields.
Imports Bravovo.Framework.DataLayer
Imports Bravovo.Framework.InfoLayer
Imports Bravovo.Framework.LoggingLayer

Namespace Virtual.Pages

  Public Class ReportFieldsDesigner

    Private m_auth As AuthInfo
    Private m_service As New WebService()

    Sub New(auth_ As AuthInfo)
      m_auth = auth_
      m_service.Auth = auth_
    End Sub

    ''' <summary>
    ''' Any other method name returns Nothing. For "PageRunAction", arg1_ must hold the row's
    ''' RecordInfo and arg2_ the clicked PageActionInfo.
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

      l_page.Name = "VP$ReportFieldsDesigner"
      l_page.Caption = "Report Columns"
      l_page.SourceID = "VT$PageFields"
      l_page.Type = "List"
      l_page.Icon = "mdi-chart-areaspline"
      l_page.LicensePart = "00002"
      ' Insert and delete are switched on here, and the New Column and Delete Column actions below
      ' use the matching built-in types.
      l_page.InsertAllowed = True
      l_page.DeleteAllowed = True
      l_page.Options = "rowtemplate"

      Dim l_newfield As New PageActionInfo()
      l_newfield.Name = "New Column"
      l_newfield.Type = "New"
      l_page.AddAction(l_newfield)

      ' Delete Column is not marked as a server action, and PageRunAction has no branch for it, so
      ' reaching it there would return an empty string with no change.
      Dim l_delfield As New PageActionInfo()
      l_delfield.Name = "Delete Column"
      l_delfield.Type = "Delete"
      l_delfield.Options = "lineaction"
      l_page.AddAction(l_delfield)

      ' The names given here must match the strings compared in PageRunAction, or the click does
      ' nothing.
      Dim l_actMoveToStart As PageActionInfo = BuiltinHelper.AddCustomAction(l_page, "Move to Start", "mdi-chevron-double-up", True, True, "lineaction")
      l_actMoveToStart.ServerAction = True
      Dim l_actMoveUp As PageActionInfo = BuiltinHelper.AddCustomAction(l_page, "Move Up", "mdi-chevron-up", True, True, "lineaction")
      l_actMoveUp.ServerAction = True
      Dim l_actMoveDown As PageActionInfo = BuiltinHelper.AddCustomAction(l_page, "Move Down", "mdi-chevron-down", True, True, "lineaction")
      l_actMoveDown.ServerAction = True
      Dim l_actMoveToEnd As PageActionInfo = BuiltinHelper.AddCustomAction(l_page, "Move to End", "mdi-chevron-double-down", True, True, "lineaction")
      l_actMoveToEnd.ServerAction = True

      'Add fields
      BuiltinHelper.AddTextField(l_page, "Name", "Name", True, 200, "", "", False).Options = "primary"
      BuiltinHelper.AddTextField(l_page, "Caption", "Caption", True, 200, "", "", False).Options = "secondary"
      BuiltinHelper.AddOptionField(l_page, "Type", "Type", False, 100, "").Options = "secondary"
      BuiltinHelper.AddIntegerField(l_page, "Width", "Width", True, 100, "", False)
      BuiltinHelper.AddOptionField(l_page, "TotalsType", "TotalsType", True, 100, "")


      Return l_page

    End Function

    ''' <summary>
    ''' Always returns an empty string. l_pos is the index of the current column, starting at 0, and
    ''' only one of the four blocks can match the action name.
    ''' </summary>
    Private Function PageRunAction(ByRef arg1_ As Object, ByRef arg2_ As Object) As String

      Dim l_rec As RecordInfo = arg1_
      Dim l_action As PageActionInfo = arg2_
      Dim l_field As PageFieldInfo
      Dim l_table As New Tables.Page(m_auth)
      Dim l_page As PageInfo
      Dim l_pos As Integer

      'Read subject page
      l_page = l_table.GetRecord(l_rec.GetValue("PageName"))

      'Move up
      If l_action.Name = "Move Up" Then

        ' If two columns share a Name, the first one not at index 0 is moved; a first column asked
        ' to move up stays put.
        For Each l_field In l_page.Fields
          If l_field.Name = l_rec.GetValue("Name") And l_pos <> 0 Then
            l_page.Fields.RemoveAt(l_pos)
            l_page.Fields.Insert(l_pos - 1, l_field)
            ' Returning here stops the For Each before it could step over the changed list.
            Return ""
          End If
          l_pos = l_pos + 1
        Next


      End If

      'Move down
      If l_action.Name = "Move Down" Then

        For Each l_field In l_page.Fields
          ' Example with [A,B,C,D], Move Down on B: 1 < 3, RemoveAt(1) gives [A,C,D], Insert(2,B)
          ' gives [A,C,B,D]. Count is read before removal, so l_pos + 1 is still a valid index.
          If l_field.Name = l_rec.GetValue("Name") And l_pos < l_page.Fields.Count - 1 Then
            l_page.Fields.RemoveAt(l_pos)
            l_page.Fields.Insert(l_pos + 1, l_field)
            Return ""
          End If
          l_pos = l_pos + 1
        Next

      End If

      'Move to start
      If l_action.Name = "Move to Start" Then

        For Each l_field In l_page.Fields
          If l_field.Name = l_rec.GetValue("Name") And l_pos <> 0 Then
            l_page.Fields.RemoveAt(l_pos)
            ' Example: [A,B,C,D], Move to Start on C gives [C,A,B,D].
            l_page.Fields.Insert(0, l_field)
            Return ""
          End If
          l_pos = l_pos + 1
        Next

      End If

      'Move to end
      If l_action.Name = "Move to End" Then

        For Each l_field In l_page.Fields
          ' A column already last is skipped; otherwise it is removed and appended, so [A,B,C,D]
          ' on B gives [A,C,D,B].
          If l_field.Name = l_rec.GetValue("Name") And l_pos < l_page.Fields.Count - 1 Then
            l_page.Fields.RemoveAt(l_pos)
            l_page.Fields.Add(l_field)
            Return ""
          End If
          l_pos = l_pos + 1
        Next

      End If

      ' No column matched, it was already at the limit, or the action is not one of the four
      ' moves.
      Return ""

    End Function

  End Class

End Namespace
