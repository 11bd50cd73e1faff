' Defines the "VP$InstanceEditor" card over "VT$Instance", with its fields split between the
' default area and a single "Theme" tab. The constructor copies the caller's auth onto a new
' WebService. HandleRequest hands "PageFetch" to PageFetch, and any other method name gets
' Nothing.
Imports Bravovo.Framework.InfoLayer

Namespace Virtual.Pages

Public Class InstanceEditor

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
    page.Name = "VP$InstanceEditor"
    page.Caption = "Instance Editor"
    page.SourceID = "VT$Instance"
    page.Type = "Card"
    page.Icon = "mdi-tooltip-edit"
    page.LicensePart = "00002"
    ' The tab caption "Theme" is the same string passed as the sixth argument of the appearance
    ' fields below, so keep the two in step when renaming either.
    page.AddTab(New PageTabInfo("Theme", "", "", "", 0))
    ' Every field on this card passes 0 as the fifth argument, whereas the list pages in this
    ' folder pass values such as 100 or 300 there.
    AddTextField(page, "SiteTitle", "Site Title", True, 0, "", "", False)
    AddTextField(page, "Image", "Image", True, 0, "", "", False)
    AddTextField(page, "Domain", "Domain", True, 0, "", "", False)
    AddBooleanField(page, "OfflineAvailable", "Offline Available", True, 0, "")
    AddIntegerField(page, "Timeout", "Timeout", True, 0, "", False)
    AddBooleanField(page, "DateFix", "Date Fix", True, 0, "")
    ' The first argument is "DisableCache" while the caption reads "Developer Mode", so code that
    ' reads the record must use the former.
    AddBooleanField(page, "DisableCache", "Developer Mode", True, 0, "")
    AddTextField(page, "LicenseGroup", "License Group", True, 0, "", "", False)
    AddBooleanField(page, "RowVersionEnabled", "Row Version Enabled", True, 0, "")
    AddTextField(page, "Skin", "Skin", True, 0, "Theme", "", False)
    AddTextField(page, "Font", "Font", True, 0, "Theme", "", False)
    ' The colour fields pass "ColorPicker" in the seventh slot, the same slot that holds
    ' "NotesBox" for the multi-line fields on other pages.
    AddTextField(page, "HeaderColor", "Header Colour", True, 0, "Theme", "ColorPicker", False)
    AddTextField(page, "HeaderTextColor", "Header Text Colour", True, 0, "Theme", "ColorPicker", False)
    AddTextField(page, "HoverColor", "Hover Colour", True, 0, "Theme", "ColorPicker", False)
    AddTextField(page, "FormColor", "Form Colour", True, 0, "Theme", "ColorPicker", False)
    AddTextField(page, "FormTextColor", "Form Text Colour", True, 0, "Theme", "ColorPicker", False)
    AddTextField(page, "ActiveBorderColor", "Active Border Colour", True, 0, "Theme", "ColorPicker", False)
    AddTextField(page, "InactiveBorderColor", "Inactive Border Colour", True, 0, "Theme", "ColorPicker", False)
    Return page
  End Function

End Class

End Namespace
