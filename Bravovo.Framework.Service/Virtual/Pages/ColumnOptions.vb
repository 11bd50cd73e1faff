' Builds the card description for the "VP$ColumnOptions" page over the "VT$Columns" source. The
' constructor keeps the caller's AuthInfo and gives a new WebService the same auth. HandleRequest
' is the entry point and sends "PageFetch" to PageFetch.
Imports Bravovo.Framework.InfoLayer

Namespace Virtual.Pages

Public Class ColumnOptions

  Private m_auth As AuthInfo
  Private m_service As WebService

  Public Sub New(auth_ As AuthInfo)
    m_auth = auth_
    m_service = New WebService
    m_service.Auth = auth_
  End Sub

  ''' <summary>
  ''' Only "PageFetch" is recognised. Any other method name yields Nothing, and the three optional
  ''' arguments are not read here.
  ''' </summary>
  Public Function HandleRequest(method_ As String, Optional ByRef arg1_ As Object = Nothing, Optional ByRef arg2_ As Object = Nothing, Optional ByRef arg3_ As Object = Nothing) As Object
    Select Case method_
      Case "PageFetch" : Return PageFetch()
      Case Else : Return Nothing
    End Select
  End Function

  Private Function PageFetch() As PageInfo
    Dim page As New PageInfo
    page.Name = "VP$ColumnOptions"
    page.Caption = "Column Options"
    page.SourceID = "VT$Columns"
    page.Type = "Card"
    page.Icon = "mdi-table-column-plus-after"
    page.LicensePart = "00002"
    AddTextField(page, "Name", "Name", False, 100, "", "", False)
    ' AddTextField returns the field it just added, so setting "rows:5" here changes that field on
    ' the page.
    AddTextField(page, "FlowField", "Flow Field", True, 100, "", "NotesBox", False).Options = "rows:5"
    AddBooleanField(page, "FlowFilter", "Flow Filter", True, 80, "")
    AddBooleanField(page, "Identity", "Identity", True, 80, "")
    AddBooleanField(page, "Encrypt", "Encrypt", True, 80, "")
    AddBooleanField(page, "Calculated", "Calculated", True, 80, "")
    AddTextField(page, "Formula", "Formula", True, 100, "", "NotesBox", False).Options = "rows:5"
    AddTextField(page, "Options", "Options", True, 100, "", "", False)
    Return page
  End Function

End Class

End Namespace
