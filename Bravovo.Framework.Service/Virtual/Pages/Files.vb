' Describes the "VP$Files" list page over "VT$FileInfo", with one line action for downloading.
' HandleRequest routes "PageFetch" to PageFetch, which builds a fresh PageInfo on each call.
Imports Bravovo.Framework.InfoLayer

Namespace Virtual.Pages

Public Class Files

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
      Case Else : Return Nothing
    End Select
  End Function


  Private Function PageFetch() As PageInfo
    Dim page As New PageInfo
    page.Caption = "Files"
    page.Name = "VP$Files"
    page.SourceID = "VT$FileInfo"
    page.LicensePart = "00002"
    page.Type = "List"
    page.Icon = "mdi-file-multiple"
    page.Options = "rowtemplate"

    Dim downloadAction = AddCustomAction(page, "Download", "mdi-cloud-download", True, False, "")
    ' GetURL() runs on the server when the page is built, and its result is written into the
    ' script as a literal. rec.Name is joined on in the browser at click time, so the address
    ' opened is that base, then "File/", then the record's name.
    downloadAction.ActionCode = "window.open('" & GetURL() & "File/' + rec.Name);"
    downloadAction.Options = "lineaction"

    AddTextField(page, "Name", "Name", False, 300, "", "", False).Options = "primary"
    AddIntegerField(page, "Size", "Size (bytes)", False, 100, "", False).Options = "secondary"
    AddDateTimeField(page, "Expires", "Expires", False, 200, "").Options = "secondary"
    AddTextField(page, "Type", "Type", False, 100, "", "", False).Options = "secondary"
    Return page
  End Function
End Class

End Namespace
