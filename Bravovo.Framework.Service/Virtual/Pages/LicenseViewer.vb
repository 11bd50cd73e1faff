' Describes the "VP$LicenseViewer" card over "VT$License". It has a "Client Information" factbox
' tab and a promoted "License Parts" tab that embeds the "VP$LicenseViewerSubpage" page defined
' alongside it. An open-page action leads to the license list, and HandleRequest dispatches only
' "PageFetch".
Imports Bravovo.Framework.InfoLayer

Namespace Virtual.Pages

Public Class LicenseViewer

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
    page.Name = "VP$LicenseViewer"
    page.Caption = "License Viewer"
    page.SourceID = "VT$License"
    page.Type = "Card"
    page.Icon = "mdi-certificate"
    page.LicensePart = "00002"
    page.AddTab(New PageTabInfo("Client Information", "factbox", "", "", 0))
    ' The third argument names the page embedded in this tab. It must equal the Name that
    ' LicenseViewerSubpage.PageFetch sets.
    page.AddTab(New PageTabInfo("License Parts", "promoted", "VP$LicenseViewerSubpage", "", 0))
    AddOpenPageAction(page, "Select License", "mdi-certificate", "License List", "", False, True)

    AddTextField(page, "Code", "Code", False, 0, "", "", False)
    AddDateField(page, "LicenseDate", "License Date", False, 0, "", "", False)
    AddTextField(page, "Program", "Program", False, 0, "", "", False)
    AddTextField(page, "ProgramVersion", "Program Version", False, 0, "", "", False)
    ' The client name and the four address fields pass "Client Information", the caption of the
    ' factbox tab above, while the other fields pass an empty string there.
    AddTextField(page, "ClientName", "Client Name", False, 0, "Client Information", "", False)
    AddTextField(page, "ResellName", "Resell Name", False, 0, "", "", False)
    AddTextField(page, "AuthCode", "Auth Code", False, 0, "", "", False)
    AddTextField(page, "Address1", "Address 1", False, 0, "Client Information", "", False)
    AddTextField(page, "Address2", "Address 2", False, 0, "Client Information", "", False)
    AddTextField(page, "Address3", "Address 3", False, 0, "Client Information", "", False)
    AddTextField(page, "Address4", "Address 4", False, 0, "Client Information", "", False)
    AddTextField(page, "Developer", "Developer", False, 0, "", "", False)
    AddTextField(page, "UserCount", "User Count", False, 0, "", "", False)
    Return page
  End Function


End Class

End Namespace
