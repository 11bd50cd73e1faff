' Serves the card page VP$ReportDesigner over VT$Page, where a page record is edited as a user
' report. PageFetch defines the card: a Columns tab showing VP$ReportFieldsDesigner rows whose
' PageName equals this record's Name, two save actions, an options dialog and a client-side open
' action. PageRunAction handles both saves by reloading the page record, setting it up as a
' report, dropping it from the page cache, compiling it and storing the compiled script.
Imports Bravovo.Framework.DataLayer
Imports Bravovo.Framework.InfoLayer
Imports Bravovo.Framework.LoggingLayer

Namespace Virtual.Pages

  Public Class ReportDesigner

    Private m_auth As AuthInfo
    Private m_service As New WebService()

    Sub New(auth_ As AuthInfo)
      m_auth = auth_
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

      Dim l_page As New PageInfo()

      l_page.Name = "VP$ReportDesigner"
      l_page.Caption = "User Report - {Name}"
      l_page.SourceID = "VT$Page"
      l_page.Type = "Card"
      l_page.Icon = "mdi-chart-areaspline"
      l_page.LicensePart = "00002"
      l_page.AllowExternal = True

      'Add tabs
      Dim l_tab1 As New PageTabInfo("Columns", "", "VP$ReportFieldsDesigner", "WHERE(PageName=FIELD(Name))", 0)
      l_tab1.Options = "promoted"
      l_page.AddTab(l_tab1)

      'Add actions
      Dim l_save As PageActionInfo = BuiltinHelper.AddCustomAction(l_page, "Save Report", "mdi-content-save", False, True, "")
      l_save.ServerAction = True
      ' Runs the same server save as Save Report; its client code then queues viewer.Close.
      Dim l_closesave As PageActionInfo = BuiltinHelper.AddCustomAction(l_page, "Save and Close", "mdi-content-save-outline", False, True, "")
      l_closesave.ServerAction = True
      l_closesave.ActionCode = "Application.RunNext(viewer.Close);"
      ' Opens VP$ReportOptions as a dialog, filtered to the page whose Name matches this record.
      Dim l_props As PageActionInfo = BuiltinHelper.AddOpenPageAction(l_page, "Report Options", "mdi-chart-areaspline", "VP$ReportOptions", "WHERE(Name=FIELD(Name))", True, True)
      l_props.Options = "dialog"

      ' Built with no owning page and set as the open action; its client code sets rec.LicensePart
      ' to the same value the save step writes.
      l_page.OpenAction = BuiltinHelper.AddCustomAction(Nothing, "OnOpen", "", False, False, "")
      l_page.OpenAction.ActionCode = "Application.RunNext(function(){rec.LicensePart='00050';});"

      'Add fields
      BuiltinHelper.AddTextField(l_page, "Name", "Name", False, 0, "", "", False)
      BuiltinHelper.AddTextField(l_page, "Caption", "Report Caption", True, 0, "", "", False)
      BuiltinHelper.AddTextField(l_page, "SourceID", "Report Source", True, 0, "", "", False)
      BuiltinHelper.AddTextField(l_page, "Icon", "Icon", True, 0, "", "", False)


      Return l_page

    End Function

    ''' <summary>
    ''' Only the two save actions do anything; any other action returns an empty string, as does
    ''' every path.
    ''' </summary>
    Private Function PageRunAction(ByRef arg1_ As Object, ByRef arg2_ As Object) As String

      Dim l_rec As RecordInfo = arg1_
      Dim l_action As PageActionInfo = arg2_

      'Save page report designer
      If l_action.Name = "Save Report" Or l_action.Name = "Save and Close" Then

        Dim l_table As New Tables.Page(m_auth)
        Dim l_page As PageInfo

        'Read subject page
        l_page = l_table.GetRecord(l_rec.GetValue("Name"))

        'Setup as user report
        l_page.LicensePart = "00050"
        ' Together these settings turn the saved page into a report: a list rendered by the Report
        ' custom control, with SkipRecordLoad set.
        l_page.Type = "List"
        l_page.CustomControl = "Report"
        l_page.SkipRecordLoad = True

        'Remove from cache
        CacheHelper.RemovePageFromCache(m_auth.Instance, l_page.Name, m_service.GetPageCache())

        Dim script_ As String
        ' The stored object is this compiled script, built from the updated PageInfo and the
        ' current license, not the PageInfo itself.
        script_ = CompilationHelper.CompilePageInfo(l_page, m_service.GetLicense())
        ' Stores the script as the PAGE object under the page name and the new LicensePart, then
        ' marks it as customized; both calls use the transaction from m_service.
        DataHelper.UpdateObjectBLOB(m_service.GetTransaction(), script_, "PAGE", l_page.Name, l_page.LicensePart, False)
        DataHelper.UpdateCustomized(m_service.GetTransaction(), "PAGE", l_page.Name)

      End If

      Return ""

    End Function
  End Class

End Namespace
