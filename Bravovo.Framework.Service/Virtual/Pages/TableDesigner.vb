' Defines the table designer card and the user sessions list, and carries out the designer's save
' actions. On any of the three save actions, PageRunAction loads the definition through GetRecord
' and creates or alters the database table or view. It then gathers dependencies and rebuilds the
' Xpress Foreign Key rows in UpdateForeignKeys. Finally it stores the serialized definition as a
' TABL object and may export its source to the solution's repository folder. UpdateForeignKeys
' spots renamed columns by comparing Name with XName, so it must run before XName is reset.
Imports Bravovo.Framework.InfoLayer
Imports System.Data.SqlClient
Imports Bravovo.Framework.DataLayer

Namespace Virtual.Pages

''' <summary>
''' A card for one table definition from VT$Table. It has tabs for columns and keys and actions to
''' save, edit code, run the table and open its history.
''' </summary>
Public Class TableDesigner
Private m_auth As Global.Bravovo.Framework.InfoLayer.AuthInfo
Private m_service As WebService = New WebService

Public Sub New(auth_ As AuthInfo)
  m_auth = auth_
  m_service.Auth = auth_
End Sub

Public Function HandleRequest(method_ As String, Optional ByRef arg1_ As Object = Nothing, Optional ByRef arg2_ As Object = Nothing, Optional ByRef arg3_ As Object = Nothing) As Object
  Select Case method_
    Case "PageFetch"
      Return PageFetch()
    Case "PageRunAction"
      Return PageRunAction(arg1_, arg2_)
  End Select
  Return Nothing
End Function

Private Function PageFetch() As PageInfo
  Dim xPage As New PageInfo
  xPage.Name = "VP$TableDesigner"
  xPage.Caption = "Table Designer - {Name}"
  xPage.SourceID = "VT$Table"
  xPage.Type = "Card"
  xPage.Icon = "mdi-table"
  xPage.LicensePart = "00002"
  xPage.AllowExternal = True
  ' The Columns and Table Keys tabs use WHERE(TableName=FIELD(Name)), so they show only rows of
  ' the open table. The Linked View tab has neither a page nor a view.
  Dim oColumnTab As New PageTabInfo("Columns", "", "VP$ColumnDesigner", "WHERE(TableName=FIELD(Name))", 0)
  oColumnTab.Options = "promoted"
  xPage.AddTab(oColumnTab)
  xPage.AddTab(New PageTabInfo("Table Keys", "factbox", "VP$TableKeysDesigner", "WHERE(TableName=FIELD(Name))", 0))
  xPage.AddTab(New PageTabInfo("Linked View", "factbox", "", "", 0))
  Dim xAction As PageActionInfo = BuiltinHelper.AddCustomAction(xPage, "Save Table", "mdi-content-save", False, True, "")
  xAction.ServerAction = True
  ' Runs the same server save as Save Table, then its client code closes the viewer.
  Dim xActionSC As PageActionInfo = BuiltinHelper.AddCustomAction(xPage, "Save and Close", "mdi-content-save-outline", False, True, "")
  xActionSC.ServerAction = True
  xActionSC.ActionCode = "Application.RunNext(viewer.Close);"
  ' Its only difference from Save Table is that its name contains "no key", which PageRunAction
  ' turns into True for UpdateTable.
  Dim xActionNoKeys As PageActionInfo = BuiltinHelper.AddCustomAction(xPage, "Save Table (no keys)", "mdi-content-save", False, True, "")
  xActionNoKeys.ServerAction = True
  Dim xActionCode As PageActionInfo = BuiltinHelper.AddCustomAction(xPage, "Edit Code", "mdi-language-javascript", False, True, "")
  xActionCode.ActionCode = "Application.RunNext(function(){ var code = new CodeViewer({ type: 'TABL', id: rec.Name, caption: 'Code Viewer: '+rec.Name, icon: 'mdi-language-javascript' }); return code.Open(viewer); }); return '';"
  xActionCode.Reload = False
  Dim xActionRun As PageActionInfo = BuiltinHelper.AddCustomAction(xPage, "Run Table", "mdi-play", False, True, "")
  xActionRun.Reload = False
  xActionRun.ActionCode = "Application.RunNext(function(){ var pge = new PageViewer({ tableid: rec.Name, caption: 'Table Viewer: '+rec.Name, icon: 'mdi-play' }); return pge.Open(); }); return '';"
  BuiltinHelper.AddOpenPageAction(xPage, "History", "mdi-history", "Object History", "WHERE(Type=CONST(TABL), Name=FIELD(Name))", False, False)
  BuiltinHelper.AddTextField(xPage, "Name", "Name", False, 0, "", "", False)
  BuiltinHelper.AddTextField(xPage, "LicensePart", "License Part", True, 0, "", "", False)
  BuiltinHelper.AddTextField(xPage, "LinkedView", "Linked View", True, 0, "Linked View", "NotesBox", False).Options = "rows:20;hidelabel"
  BuiltinHelper.AddBooleanField(xPage, "DelayIns", "Delay Insert", True, 0, "")
  BuiltinHelper.AddTextField(xPage, "Options", "Options", True, 0, "", "", False)
  Return xPage
End Function

''' <summary>
''' Only the three save actions do work here. Every other action returns "" without touching
''' anything.
''' </summary>
Private Function PageRunAction(ByRef arg1_ As Object, ByRef arg2_ As Object) As Object
  Dim xRecord As RecordInfo = arg1_
  Dim xAction As PageActionInfo = arg2_
  If xAction.Name = "Save Table" Or xAction.Name = "Save and Close" Or xAction.Name = "Save Table (no keys)" Then
    ' If no definition is stored yet, GetRecord returns a bare TableInfo holding only the name,
    ' and that is what gets saved.
    Dim xTable As TableInfo = GetRecord(xRecord.GetValue("Name"))
    Dim xTran As SqlTransaction = CType(m_service.GetTransaction, SqlTransaction)
    Dim xTableData As TableData = New TableData(xTran, CType(m_service.GetLicense, LicenseInfo))
    xTableData.RowVersions = m_service.MyInstance.RowVersionEnabledValue
    ' A table without a LinkedView is checked with TableExists and may skip keys. One with a
    ' LinkedView is checked with ViewExists and always updated with False for that flag.
    If (xTable.LinkedView = "") Then
      If Not xTableData.TableExists(xTable.Name) Then
        xTableData.CreateTable(xTable)
      Else
        ' "Save Table (no keys)" contains "no key", so this passes True. "Save Table" and "Save
        ' and Close" pass False.
        xTableData.UpdateTable(xTable, xAction.Name.Contains("no key"))
      End If
    Else
      If Not xTableData.ViewExists(xTable.Name) Then
        xTableData.CreateTable(xTable)
      Else
        xTableData.UpdateTable(xTable, False)
      End If
    End If
    Dim xDepends As List(Of String) = xTableData.GetDependencies(xTable.FriendlyName)
    If (xTable.LinkedView = "") Then

      ' For a plain table, its view's dependencies are added too, except names containing "$". For
      ' example, {"Sales Report", "View$Other"} adds only "Sales Report".
      Dim xDepends2 As List(Of String) = xTableData.GetDependencies("View$" & xTable.FriendlyName)
      For Each str As String In xDepends2
        If Not str.Contains("$") Then xDepends.Add(str)
      Next

    End If
    CacheHelper.RemoveTableFromCache(m_auth.Instance, xTable.Name, m_service.GetTableCache)
    ' This must run before the XName reset below, because renames are detected by Name differing
    ' from XName. After the reset, the stored definition holds no pending rename.
    UpdateForeignKeys(xTable)
    For Each oColumn As ColumnInfo In xTable.Columns
      oColumn.XName = oColumn.Name
    Next
    ' Depends and the reset XName values are set before CompileTableInfo serializes the
    ' definition, so both end up in the stored text.
    xTable.Depends = xDepends
    Dim sValue As String = InfoLayer.CompilationHelper.CompileTableInfo(xTable, m_service.GetLicense)
    xTran = CType(m_service.GetTransaction, SqlTransaction)
    Bravovo.Framework.DataLayer.DataHelper.UpdateObjectBLOB(xTran, sValue, "TABL", xTable.Name, xTable.LicensePart, False)
    xTran = CType(m_service.GetTransaction, SqlTransaction)
    Bravovo.Framework.DataLayer.DataHelper.UpdateCustomized(xTran, "TABL", xTable.Name)
    ' The object row is found by FriendlyName to read its Solution. The table's source is exported
    ' only when that solution's setup has a non-empty Repo Folder.
    Dim xRecordSet As List(Of RecordInfo) = Bravovo.Framework.DataLayer.DataHelper.FindSet("Xpress Object", "WHERE(Type=CONST(TABL),Name=CONST(" & xTable.FriendlyName & "))", m_service.GetTransaction, m_service.GetLicense, Nothing)
    If xRecordSet.Count > 0 Then
      Dim xRecordSet2 As List(Of RecordInfo) = Bravovo.Framework.DataLayer.DataHelper.FindSet("Xpress Solution Setup", "WHERE(Name=CONST(" + xRecordSet(0).GetValue("Solution") + "))", m_service.GetTransaction, m_service.GetLicense, Nothing)
      If xRecordSet2.Count > 0 Then
        If (InfoHelper.DefaultValue(xRecordSet2(0).GetValue("Repo Folder"), "") <> "") Then
          ApplicationHelper.ExportObjectSource(m_service.GetTransaction, m_service.GetLicense, "TABL", xTable.Name, xRecordSet2(0).GetValue("Repo Folder"))
        End If
      End If
    End If
  End If
  Return ""
End Function

''' <summary>
''' Returns the cached definition if there is one; otherwise it loads the definition with
''' DataHelper.GetTable and caches it. The empty TableInfo built in the Catch branch is cached as
''' well, so later calls for the same name get it from the cache.
''' </summary>
Private Function GetRecord(name_ As String) As TableInfo
  Dim xTable As TableInfo
  Try
    xTable = CacheHelper.CheckCacheForTable(m_auth.Instance, name_, m_service.GetTableCache)
    If xTable Is Nothing Then
      xTable = Bravovo.Framework.DataLayer.DataHelper.GetTable(name_, m_service.GetLicense, m_service.GetTransaction, False)
      CacheHelper.AddTableToCache(m_auth.Instance, xTable, m_service.GetTableCache)
    End If
  Catch ex As Exception
    ' Only a table with no stored definition yet starts as an empty one; other errors are raised.
    If Bravovo.Framework.DataLayer.DataHelper.SelectObjectBLOB(m_service.GetTransaction, "TABL", name_, True) <> "" Then Throw
    xTable = New TableInfo
    xTable.Name = name_
    CacheHelper.AddTableToCache(m_auth.Instance, xTable, m_service.GetTableCache)
  End Try
  Return xTable
End Function

''' <summary>
''' Rebuilds the Xpress Foreign Key rows of a table that is not a linked view. First it deletes all
''' rows whose Table is this table. Then it updates rows that name a renamed column. Finally it
''' writes one row for each column whose lookup table has a single-column first key.
''' </summary>
Private Sub UpdateForeignKeys(table_ As TableInfo)
  If table_.LinkedView <> "" Then Return
  Dim xData As RecordData = New RecordData(CType(m_service.GetTransaction, SqlTransaction), m_service.GetLicense)
  Dim xRecordSet As New RecordSetInfo("Xpress Foreign Key")
  xData.Init(xRecordSet)
  xRecordSet.View = "WHERE(Table=CONST(" & table_.Name & "))"
  xData.DeleteAll(xRecordSet, Nothing)

  xRecordSet = New RecordSetInfo
  For Each column As ColumnInfo In table_.Columns
    ' For a renamed column, rows of this table whose Field, or rows pointing at this table whose
    ' Foreign Field, still holds the old name are rewritten to the new name.
    If column.Name <> column.XName Then

      Dim xTableFK As TableInfo = m_service.TableFetch("Xpress Foreign Key", True)

      xRecordSet = New RecordSetInfo("Xpress Foreign Key")
      xData.Init(xRecordSet)
      xRecordSet.View = "WHERE(Table=CONST(" & table_.Name & "),Field=CONST(" & column.XName & "))"
      Dim xResults As List(Of Bravovo.Framework.InfoLayer.RecordInfo) = xData.FindSet(xRecordSet, xTableFK, Nothing, False)
      For Each xRecord As RecordInfo In xResults
        xRecordSet.Record = xRecord
        xRecordSet.xRecord.SetValue("Table", xRecord.GetValue("Table"))
        xRecordSet.xRecord.SetValue("Field", xRecord.GetValue("Field"))
        xRecordSet.xRecord.SetValue("Foreign Table", xRecord.GetValue("Foreign Table"))
        xRecordSet.xRecord.SetValue("Foreign Field", xRecord.GetValue("Foreign Field"))
        xRecordSet.SetValue("Field", column.Name)
        xData.Modify(xRecordSet, True)
      Next
      xRecordSet = New RecordSetInfo("Xpress Foreign Key")
      xData.Init(xRecordSet)
      xRecordSet.View = "WHERE(Foreign Table=CONST(" & table_.Name & "),Foreign Field=CONST(" & column.XName & "))"
      xResults = xData.FindSet(xRecordSet, xTableFK, Nothing, False)
      For Each xRecord As RecordInfo In xResults
        xRecordSet.Record = xRecord
        xRecordSet.xRecord.SetValue("Table", xRecord.GetValue("Table"))
        xRecordSet.xRecord.SetValue("Field", xRecord.GetValue("Field"))
        xRecordSet.xRecord.SetValue("Foreign Table", xRecord.GetValue("Foreign Table"))
        xRecordSet.xRecord.SetValue("Foreign Field", xRecord.GetValue("Foreign Field"))
        xRecordSet.SetValue("Foreign Field", column.Name)
        xData.Modify(xRecordSet, True)
      Next
    End If
    If column.LookupTable <> "" Then
      Try
        Dim table2 As TableInfo = Nothing
        If column.LookupTable <> table_.Name Then
          table2 = m_service.TableFetch(column.LookupTable, True)
        Else
          ' A lookup into the table itself uses the in-memory definition, because the new
          ' definition is stored only after this method returns.
          table2 = table_
        End If
        ' Example: first-key columns "No." split into one part, so the column is kept; "Document
        ' No.,Line No." split into two, so the column is skipped. Any error in this block, such as
        ' a failed fetch or a table with no keys, also skips the column.
        If table2.TableKeys(0).Columns.Split(","c).Length > 1 Then Continue For
      Catch ex As Exception
        Continue For
      End Try
      xRecordSet = New RecordSetInfo("Xpress Foreign Key")
      xData.Init(xRecordSet)
      xRecordSet.SetValue("Table", table_.Name)
      xRecordSet.SetValue("Field", column.Name)
      xRecordSet.SetValue("Foreign Table", column.LookupTable)
      xRecordSet.SetValue("Foreign Field", column.LookupField)
      ' If the insert throws for any reason, the row is treated as existing and modified instead.
      Try
        xData.Insert(xRecordSet, Nothing, False)
      Catch ex As Exception
        xRecordSet.Record.NewRecord = False
        xData.Modify(xRecordSet, True)
      End Try
    End If
  Next
End Sub

End Class

''' <summary>
''' Lists VT$UserSession rows, with every field added with False as its fourth argument. Its only
''' action is a Delete-type line action named Kill Session.
''' </summary>
Public Class UserSessions
Private m_auth As Global.Bravovo.Framework.InfoLayer.AuthInfo
Private m_service As WebService = New WebService

Public Sub New(auth_ As AuthInfo)
  m_auth = auth_
  m_service.Auth = auth_
End Sub

''' <summary>
''' Only "PageFetch" is answered; any other method returns Nothing.
''' </summary>
Public Function HandleRequest(method_ As String, Optional ByRef arg1_ As Object = Nothing, Optional ByRef arg2_ As Object = Nothing, Optional ByRef arg3_ As Object = Nothing) As Object
  Select Case method_
    Case "PageFetch"
      Return PageFetch()
  End Select
    Return Nothing
End Function

Private Function PageFetch() As PageInfo
  Dim xPage As New PageInfo
  xPage.Caption = "User Sessions"
  xPage.Name = "VP$UserSessions"
  xPage.SourceID = "VT$UserSession"
  xPage.LicensePart = "00002"
  xPage.Type = "List"
  xPage.Icon = "mdi-account-multiple-plus"
  xPage.Options = "rowtemplate"
  Dim xAction As New Bravovo.Framework.InfoLayer.PageActionInfo
  xAction.Name = "Kill Session"
  xAction.Type = "Delete"
  xAction.Options = "lineaction"
  xPage.AddAction(xAction)
  BuiltinHelper.AddTextField(xPage, "AuthID", "Auth ID", False, 200, "", "", False).Options = "primary"
  BuiltinHelper.AddTextField(xPage, "Username", "Username", False, 200, "", "", False).Options = "secondary"
  BuiltinHelper.AddTextField(xPage, "Instance", "Instance", False, 200, "", "", False).Options = "secondary"
  BuiltinHelper.AddTextField(xPage, "IdleTime", "Idle Time", False, 200, "", "", False)
  BuiltinHelper.AddTextField(xPage, "RequestTime", "Request Time (ms)", False, 200, "", "", False)
  BuiltinHelper.AddTextField(xPage, "LastRequest", "Last Request", False, 200, "", "", False)
  Return xPage
End Function

End Class

End Namespace
