Imports Bravovo.Framework.DataLayer
Imports Bravovo.Framework.InfoLayer
Imports Bravovo.Framework.LoggingLayer

Namespace Virtual.Pages

  ''' <summary>
  ''' Dialog card over a page record that holds the report's filter, group and sort field lists. It
  ''' defines no actions, and HandleRequest answers only PageFetch.
  ''' </summary>
  Public Class ReportOptions

    Private m_auth As AuthInfo
    Private m_service As New WebService()

    ''' <summary>
    ''' The same AuthInfo is stored in m_auth and assigned to the WebService, so both carry the
    ''' caller's authentication.
    ''' </summary>
    Sub New(auth_ As AuthInfo)
      m_auth = auth_
      m_service.Auth = auth_
    End Sub

    Public Function HandleRequest(method_ As String, Optional ByRef arg1_ As Object = Nothing, Optional ByRef arg2_ As Object = Nothing, Optional ByRef arg3_ As Object = Nothing) As Object

      Select Case method_
        Case "PageFetch" : Return PageFetch()
        ' The arguments are ignored, and every other method name, PageRunAction included, returns
        ' Nothing.
        Case Else : Return Nothing
      End Select

    End Function

    Private Function PageFetch() As PageInfo

      Dim l_page As New PageInfo()

      l_page.Name = "VP$ReportOptions"
      ' Unlike the line designers, this card reads from VT$Page, and its caption carries a {Name}
      ' placeholder in braces.
      l_page.Caption = "Report Options - {Name}"
      l_page.SourceID = "VT$Page"
      l_page.Type = "Card"
      l_page.Icon = "mdi-chart-areaspline"
      l_page.LicensePart = "00002"
      l_page.AllowExternal = True

      'Add fields
      Dim l_fltext As PageFieldInfo = BuiltinHelper.AddTextField(l_page, "FilterFields", "Filter Fields", True, 0, "", "", False)
      ' Each of the three list fields follows one pattern: a text field of width 0 whose
      ' CustomControl is then set to MultiSelect.
      l_fltext.CustomControl = "MultiSelect"
      Dim l_grptext As PageFieldInfo = BuiltinHelper.AddTextField(l_page, "GroupFields", "Group Fields", True, 0, "", "", False)
      l_grptext.CustomControl = "MultiSelect"
      Dim l_srttext As PageFieldInfo = BuiltinHelper.AddTextField(l_page, "SortFields", "Sorting Fields", True, 0, "", "", False)
      l_srttext.CustomControl = "MultiSelect"


      ' A new PageInfo is built on every PageFetch call, and nothing is cached between requests.
      Return l_page

    End Function

  End Class

End Namespace
