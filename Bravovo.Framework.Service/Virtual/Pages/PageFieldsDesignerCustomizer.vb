' Serves a virtual list page, VP$PageFieldsDesignerCustomizer over VT$PageFields, that lists the
' fields of another page and reorders them. HandleRequest sends "PageFetch" to PageFetch, which
' builds the page definition with four server-side move line actions. It sends "PageRunAction" to
' PageRunAction, which takes the clicked row and action, loads the subject page by the row's
' PageName and moves the field with the row's Name within its Fields list. Every call builds a new
' PageInfo; the class keeps only the auth info given to the constructor, which it also hands to
' its WebService instance.
Imports Bravovo.Framework.DataLayer
Imports Bravovo.Framework.InfoLayer
Imports Bravovo.Framework.LoggingLayer

Namespace Virtual.Pages

  Public Class PageFieldsDesignerCustomizer

    Private m_auth As AuthInfo
    Private m_service As New WebService()

    Sub New(auth_ As AuthInfo)
      m_auth = auth_
      m_service.Auth = auth_
    End Sub

    ''' <summary>
    ''' Dispatches by method name, and any other name returns Nothing. For "PageRunAction", arg1_
    ''' must hold the row's RecordInfo and arg2_ the clicked PageActionInfo, because PageRunAction
    ''' casts them to those types.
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

      l_page.Name = "VP$PageFieldsDesignerCustomizer"
      l_page.Caption = "Fields"
      l_page.SourceID = "VT$PageFields"
      l_page.Type = "List"
      l_page.Icon = "mdi-textbox"
      l_page.LicensePart = "00002"
      l_page.Options = "rowtemplate"

      ' These four names must stay identical to the strings PageRunAction compares against, or a
      ' click falls through and changes nothing.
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
      BuiltinHelper.AddTextField(l_page, "Caption", "Caption", True, 200, "", "", False).Options = "secondary"
      BuiltinHelper.AddOptionField(l_page, "Type", "Type", False, 100, "").Options = "secondary"
      BuiltinHelper.AddBooleanField(l_page, "Editable", "Editable", False, 100, "")
      BuiltinHelper.AddIntegerField(l_page, "Width", "Width", True, 100, "", False)
      BuiltinHelper.AddBooleanField(l_page, "Hidden", "Hidden", True, 100, "")
      BuiltinHelper.AddBooleanField(l_page, "Mandatory", "Mandatory", True, 80, "")

      Return l_page

    End Function

    ''' <summary>
    ''' Always returns an empty string. l_pos starts at 0 and is the index of the current field; it
    ''' is shared by all four blocks, which works because one action name can match at most one
    ''' block.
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

        ' A match at index 0 is skipped, so moving the top field up does nothing. Example:
        ' [A,B,C], Move Up on C: l_pos is 2, RemoveAt(2) gives [A,B], Insert(1,C) gives [A,C,B].
        For Each l_field In l_page.Fields
          If l_field.Name = l_rec.GetValue("Name") And l_pos <> 0 Then
            l_page.Fields.RemoveAt(l_pos)
            l_page.Fields.Insert(l_pos - 1, l_field)
            ' Returning straight after changing the list means the For Each never advances over
            ' the modified collection.
            Return ""
          End If
          l_pos = l_pos + 1
        Next


      End If

      'Move down
      If l_action.Name = "Move Down" Then

        For Each l_field In l_page.Fields
          ' The last field cannot move down. Example: [A,B,C], Move Down on A: 0 < 2, RemoveAt(0)
          ' gives [B,C], Insert(1,A) gives [B,A,C].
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
            ' Example: [A,B,C], Move to Start on C gives [C,A,B].
            l_page.Fields.Insert(0, l_field)
            Return ""
          End If
          l_pos = l_pos + 1
        Next

      End If

      'Move to end
      If l_action.Name = "Move to End" Then

        For Each l_field In l_page.Fields
          ' A field already last is left in place; otherwise it is removed and appended, so
          ' [A,B,C] on A gives [B,C,A].
          If l_field.Name = l_rec.GetValue("Name") And l_pos < l_page.Fields.Count - 1 Then
            l_page.Fields.RemoveAt(l_pos)
            l_page.Fields.Add(l_field)
            Return ""
          End If
          l_pos = l_pos + 1
        Next

      End If

      ' Reached when no field matched, the match was already at the limit, or the action is none
      ' of the four.
      Return ""

    End Function

  End Class

End Namespace
