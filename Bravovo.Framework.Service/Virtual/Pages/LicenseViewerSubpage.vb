' Describes the "VP$LicenseViewerSubpage" list over "VT$LicensePartInfo", which is shown inside
' the "License Parts" tab of the license viewer card. HandleRequest returns the page for
' "PageFetch" and Nothing otherwise.
Imports Bravovo.Framework.InfoLayer

Namespace Virtual.Pages

Public Class LicenseViewerSubpage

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
    page.Name = "VP$LicenseViewerSubpage"
    page.Caption = "License Parts"
    page.SourceID = "VT$LicensePartInfo"
    page.Type = "List"
    page.Icon = "mdi-webpack"
    page.LicensePart = "00002"
    ' Page options are a semicolon-separated list, so both "rowtemplate" and "nomultiselect" apply
    ' here.
    page.Options = "rowtemplate;nomultiselect"
    ' The image column has an empty caption. Expires is added through AddTextField, not
    ' AddDateField as LicenseDate is on the viewer card.
    AddTextField(page, "Image", "", False, 50, "", "", False)
    AddTextField(page, "ID", "ID", False, 80, "", "", False).Options = "secondary"
    AddTextField(page, "Name", "Name", False, 200, "", "", False).Options = "primary"
    AddTextField(page, "Developer", "Developer", False, 80, "", "", False).Options = "secondary"
    AddTextField(page, "Expires", "Expires", False, 80, "", "", False).Options = "secondary"
    Return page
  End Function

End Class

End Namespace
