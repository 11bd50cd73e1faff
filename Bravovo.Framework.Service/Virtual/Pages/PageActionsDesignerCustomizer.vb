' Lists the actions of one page and reorders them on the server. PageFetch declares four line
' actions marked ServerAction. When one of them runs, HandleRequest passes the selected row and
' the triggering action to PageRunAction. That method loads the page named by the row's PageName
' and moves the matching entry in its Actions list. The page designer card opens this list with
' WHERE(PageName=FIELD(Name)).
Imports Bravovo.Framework.InfoLayer

Namespace Virtual.Pages

Public Class PageActionsDesignerCustomizer

  Private m_auth As AuthInfo
  Private m_service As WebService

  Public Sub New(auth_ As AuthInfo)
    m_auth = auth_
    m_service = New WebService
    m_service.Auth = auth_
  End Sub

  Public Function HandleRequest(method_ As String, Optional ByRef arg1_ As Object = Nothing, Optional ByRef arg2_ As Object = Nothing, Optional ByRef arg3_ As Object = Nothing) As Object
    Select Case method_
      Case "PageFetch" : Return PageFetch()
      Case "PageRunAction" : Return PageRunAction(arg1_, arg2_)
      Case Else : Return Nothing
    End Select
  End Function

  Private Function PageFetch() As PageInfo
    Dim page As New PageInfo
    page.Name = "VP$PageActionsDesignerCustomizer"
    page.Caption = "Page Actions: {PageName}"
    page.SourceID = "VT$PageActions"
    page.Type = "List"
    page.Icon = "mdi-gesture-tap"
    page.LicensePart = "00002"
    page.Options = "rowtemplate"

    AddCustomAction(page, "Move to Start", "mdi-chevron-double-up", True, True, "lineaction").ServerAction = True
    AddCustomAction(page, "Move Up", "mdi-chevron-up", True, True, "lineaction").ServerAction = True
    AddCustomAction(page, "Move Down", "mdi-chevron-down", True, True, "lineaction").ServerAction = True
    AddCustomAction(page, "Move to End", "mdi-chevron-double-down", True, True, "lineaction").ServerAction = True

    AddTextField(page, "Name", "Name", False, 200, "", "", False).Options = "primary"
    AddOptionField(page, "Type", "Type", False, 80, "").Options = "secondary"
    AddTextField(page, "Image", "Image", True, 100, "", "", False)

    Return page
  End Function
  ''' <summary>
  ''' arg1_ is read as the selected RecordInfo and arg2_ as the action that fired. Each branch
  ''' returns "" as soon as it moves an entry, so at most one move happens per call. A name that
  ''' matches nothing, or an action already at the limit, leaves the list as it was and still
  ''' returns "".
  ''' </summary>
  Private Function PageRunAction(ByRef arg1_, ByRef arg2_) As String
    Dim rec As RecordInfo = arg1_
    Dim action As PageActionInfo = arg2_
    Dim table As New Tables.Page(m_auth)
    Dim page As PageInfo = table.GetRecord(rec.GetValue("PageName"))

    If action.Name = "Move Up" Then
      Dim i = 0
      For Each act As PageActionInfo In page.Actions
        ' With actions A, B, C and B selected, i is 1. Removing it leaves A, C, and inserting at 0
        ' gives B, A, C. An entry already at index 0 is skipped, and the loop goes on to any later
        ' entry with the same name.
        If act.Name = rec.GetValue("Name") And i <> 0 Then
          ' The return right after RemoveAt and Insert means the For Each never advances over the
          ' list it has just changed.
          page.Actions.RemoveAt(i)
          page.Actions.Insert(i - 1, act)
          Return ""
        End If
        i += 1
      Next
    End If
    If action.Name = "Move Down" Then
      Dim i = 0
      For Each act As PageActionInfo In page.Actions
        If act.Name = rec.GetValue("Name") And i < (page.Actions.Count - 1) Then
          page.Actions.RemoveAt(i)
          page.Actions.Insert(i + 1, act)
          Return ""
        End If
        i += 1
      Next
    End If
    If action.Name = "Move to Start" Then
      Dim i = 0
      For Each act As PageActionInfo In page.Actions
        If act.Name = rec.GetValue("Name") And i <> 0 Then
          page.Actions.RemoveAt(i)
          page.Actions.Insert(0, act)
          Return ""
        End If
        i += 1
      Next
    End If
    If action.Name = "Move to End" Then
      Dim i = 0
      For Each act As PageActionInfo In page.Actions
        If act.Name = rec.GetValue("Name") And i < (page.Actions.Count - 1) Then
          page.Actions.RemoveAt(i)
          ' For Move to End on A in A, B, C, i is 0. Removing it leaves B, C, and Add appends it
          ' to give B, C, A.
          page.Actions.Add(act)
          Return ""
        End If
        i += 1
      Next
    End If

    Return ""
  End Function

End Class

End Namespace
