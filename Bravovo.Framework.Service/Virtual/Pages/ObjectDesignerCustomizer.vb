' Lists the page objects that may be customised and lets the user open one in the page designer or
' run it. PageFetch sets a view that limits "Xpress Object" rows to pages that are neither virtual
' nor protected. It also sets an open action that computes each record's Customized value and adds
' two client-side line actions. HandleRequest exposes only "PageFetch".
Imports Bravovo.Framework.InfoLayer

Namespace Virtual.Pages

Public Class ObjectDesignerCustomizer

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
    page.Caption = "Customize Pages"
    page.Name = "VP$ObjectDesignerCustomizer"
    page.SourceID = "Xpress Object"
    page.LicensePart = "00002"
    page.Type = "List"
    page.Icon = "mdi-cube-outline"
    page.ShowFilters = True
    page.ShowSorting = True
    page.View = "SORTING(Type,ID) WHERE(Type=CONST(PAGE),Virtual=CONST(False),Protected=CONST(False))"
    page.OpenAction = New PageActionInfo
    page.OpenAction.Name = "OnOpen"
    page.OpenAction.Type = "Custom"
    ' On open, this runs CalculateField on the record, and that supplies the Customized column
    ' added at the end of the field list.
    page.OpenAction.ActionCode = "rec.CalculateField('Customized');"
    page.Options = "rowtemplate"

    Dim designAction = AddCustomAction(page, "Design", "mdi-table-edit", True, False, "")
    ' Design puts the record's name into a WHERE(Name=CONST(...)) filter for the
    ' "VP$PageDesignerCustomizer" card, so a page named Sales opens that designer filtered to
    ' Name=CONST(Sales). Records whose Type is not PAGE load nothing.
    designAction.ActionCode = "if(rec.Virtual)Application.Error('You cannot design virtual objects');" & _
    "if(rec.Type=='PAGE'){Application.App.LoadPage('VP$PageDesignerCustomizer','WHERE(Name=CONST('+rec.Name+'))');};"
    ' Double-clicking a row runs the same Design script.
    designAction.OnDoubleClick = True
    designAction.Options = "lineaction"

    Dim runAction = AddCustomAction(page, "Run", "mdi-play", True, False, "")
    ' Run builds a PageViewer for rec.Name and opens it through Application.RunNext, again only
    ' for PAGE records.
    runAction.ActionCode = "if(rec.Type=='PAGE'){Application.RunNext(function(){ var pge = new PageViewer({ id: rec.Name }); return pge.Open();});};"
    runAction.Options = "lineaction"

    AddTextField(page, "Img", "", False, 20, "", "", False)
    AddIntegerField(page, "ID", "ID", False, 100, "", False).Options = "secondary"
    AddTextField(page, "Name", "Name", False, 300, "", "", False).Options = "primary"
    AddTextField(page, "VersionList", "Version List", False, 100, "", "", False)
    AddTextField(page, "Solution", "Solution", False, 100, "", "", False).Options = "secondary"

    AddDateField(page, "Modified", "Modified", False, 100, "", "", False)
    AddBooleanField(page, "Customized", "Customized", False, 100, "")

    Return page
  End Function
End Class

End Namespace
