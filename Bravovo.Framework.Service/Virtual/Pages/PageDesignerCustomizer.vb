' Defines the page designer card for one customizable page and carries out its saves. PageFetch
' adds a promoted Fields tab, open-page actions for the actions and tabs designers, and the
' server-side save actions. HandleRequest sends "PageRunAction" to PageRunAction. For either save
' action, that method reloads the page, clears its cached copy, compiles it against the license,
' writes the result back as the object's BLOB, and marks the page customized.
Imports Bravovo.Framework.InfoLayer
Imports Bravovo.Framework.DataLayer

Namespace Virtual.Pages

Public Class PageDesignerCustomizer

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
    page.Name = "VP$PageDesignerCustomizer"
    page.Caption = "Page Designer - {Name}"
    page.SourceID = "VT$Page"
    page.Type = "Card"
    page.Icon = "mdi-application"
    page.LicensePart = "00002"
    page.AllowExternal = True
    page.View = "WHERE(Customizer=CONST(True))"


    ' This filter links subpage rows whose PageName equals this card's Name. The Actions and Tabs
    ' open-page actions below use the same filter.
    Dim fieldsPageTab = New PageTabInfo("Fields", "", "VP$PageFieldsDesignerCustomizer", "WHERE(PageName=FIELD(Name))", 0)
    fieldsPageTab.Options = "promoted"
    page.AddTab(fieldsPageTab)

    AddCustomAction(page, "Save Page", "mdi-content-save", False, True, "").ServerAction = True
    Dim saveCloseAction = AddCustomAction(page, "Save and Close", "mdi-content-save-outline", False, True, "")
    saveCloseAction.ServerAction = True
    ' Besides the server-side save done in PageRunAction, this action carries client code that
    ' queues closing the viewer through Application.RunNext.
    saveCloseAction.ActionCode = "Application.RunNext(viewer.Close);"
    AddOpenPageAction(page, "Actions", "mdi-gesture-tap", "VP$PageActionsDesignerCustomizer", "WHERE(PageName=FIELD(Name))", False, False)
    AddOpenPageAction(page, "Tabs", "mdi-tab", "VP$PageTabsDesignerCustomizer", "WHERE(PageName=FIELD(Name))", False, False)

    Dim runPageAction = AddCustomAction(page, "Run Page", "mdi-play", False, True, "")
    runPageAction.Reload = False
    runPageAction.ActionCode = "Application.RunNext(function(){ var pge = new PageViewer({ id: rec.Name }); return pge.Open();});"


    AddTextField(page, "Name", "Name", False, 0, "", "", False)
    AddTextField(page, "Caption", "Caption", True, 0, "", "", False)
    AddOptionField(page, "Type", "Type", False, 0, "")
    AddTextField(page, "SourceID", "Source Table", False, 0, "", "", False)
    AddTextField(page, "CustomControl", "Custom Control", False, 0, "", "", False)
    AddTextField(page, "Icon", "Icon", True, 0, "", "", False)
    Return page
  End Function

  Private Function PageRunAction(ByRef arg1_, ByRef arg2_) As String
    Dim rec As RecordInfo = arg1_
    Dim action As PageActionInfo = arg2_

    If action.Name = "Save Page" Or action.Name = "Save and Close" Then

      Dim table As New Tables.Page(m_auth)
      ' The page is read again from Tables.Page using the record's Name, rather than being built
      ' from rec's field values.
      Dim page As PageInfo = table.GetRecord(rec.GetValue("Name"))

      ' The steps run in this order: cache removal, compilation, BLOB write, then customized flag.
      ' Both data writes use the transaction from m_service. Any other action name skips this
      ' block, and the method still returns "".
      CacheHelper.RemovePageFromCache(m_auth.Instance, page.Name, m_service.GetPageCache())

      Dim compiled As String = CompilationHelper.CompilePageInfo(page, m_service.GetLicense)

      DataHelper.UpdateObjectBLOB(m_service.GetTransaction(), compiled, "PAGE", page.Name, page.LicensePart, False)

      DataHelper.UpdateCustomized(m_service.GetTransaction(), "PAGE", page.Name)
    End If
    Return ""
  End Function

End Class

End Namespace
