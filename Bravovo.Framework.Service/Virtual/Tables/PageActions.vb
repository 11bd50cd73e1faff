' Exposes a page's actions as a virtual table, with HandleRequest dispatching each method by name.
' Every call loads the page through Page.GetRecord, filtered by PageName set to the view name.
' RecordSet turns each PageActionInfo into a record, and insert, modify and delete write back into
' page.Actions through UpdateAction. Modify and delete find an action by rec.Position, an index
' into page.Actions, so it relies on the order RecordSet produced. Actions of Type New or Delete
' also switch the page's InsertAllowed and DeleteAllowed flags.
Imports System.Collections.Generic
Imports Bravovo.Framework.InfoLayer

Namespace Virtual.Tables
Public Class PageActions
    Private m_auth As AuthInfo
    Private m_service As New WebService

    Public Sub New(ByVal auth_ As AuthInfo)
        m_auth = auth_
        m_service.Auth = auth_
    End Sub

    Public Function HandleRequest(ByVal method_ As String, Optional ByRef arg1_ As Object = Nothing, Optional ByRef arg2_ As Object = Nothing, Optional ByRef arg3_ As Object = Nothing) As Object
        Select Case method_
            Case "TableFetch"
                Return TableFetch()
            Case "RecordInit"
                Return RecordInit(arg1_)
            Case "RecordSet"
                Return RecordSet(arg1_)
            Case "RecordInsert"
                Return RecordInsert(arg1_)
            Case "RecordModify"
                Return RecordModify(arg1_)
            Case "RecordDelete"
                Return RecordDelete(arg1_)
            Case Else
                Return Nothing
        End Select
    End Function

    'Service Interface Calls
    Private Function TableFetch() As TableInfo
        Dim pageactions As New TableInfo
        pageactions.Name = "VT$PageActions"
        pageactions.LicensePart = "00002"
        ' The composite key matches the record id built in RecordSet: page name, then action name.
        pageactions.TableKeys.Add(New TableKeyInfo("PageName,Name"))
        AddTextField(pageactions, "Name", "Name")
        ' The script stops a change from or to the builtin types New and Delete, and clears
        ' ReferencePage whenever Type is validated.
        AddOptionField(pageactions, "Type", "Type", "Open Page,Custom Action,New,Delete").ValidateCode = "if(rec.xRec.Type.within(['New','Delete']))Application.Error('You cannot change the Type on builtin functions');if(rec.Type.within(['New','Delete']))Application.Error('You cannot change the Type to a builtin function'); rec.ReferencePage = '';"
        ' Lookup into objects whose Type is PAGE; the script allows a value only when Type is Open
        ' Page.
        AddTextField(pageactions, "ReferencePage", "Reference Page", "", "ID,Name", "ID,Name", "Name", "WHERE(Type=CONST(PAGE))", "Xpress Object").ValidateCode = "rec.TestField('Type','Open Page');"
        AddBooleanField(pageactions, "Reload", "Reload")
        ' The lookup table is whatever IconTableName returns, the same name Icon.RecordSet checks
        ' before forwarding.
        AddTextField(pageactions, "Image", "Image", "", "Image,Name", "Image,Name", "Name", "WHERE(Name=FILTER(*%term*))", ApplicationHelper.IconTableName())
        AddBooleanField(pageactions, "ReloadParent", "Reload Parent")
        AddBooleanField(pageactions, "AvailableOffline", "Available Offline")
        AddBooleanField(pageactions, "RecordRequired", "Record Required")
        AddTextField(pageactions, "ActionView", "Action View").Options = "SkipSanitze"
        AddTextField(pageactions, "ActionCode", "Action Code").Options = "SkipSanitze"
        AddBooleanField(pageactions, "ServerAction", "Server Action")
        AddBooleanField(pageactions, "OnDoubleClick", "On Double Click")
        AddTextField(pageactions, "Options", "Options").Options = "SkipSanitze"
        AddTextField(pageactions, "PageName", "PageName")
        Return pageactions
    End Function

    Private Function RecordInit(ByVal view_ As String) As RecordSetInfo
        Dim pagehandler As New Page(m_auth)
        Dim page As PageInfo = pagehandler.GetRecord(InfoHelper.GetFilter("PageName", view_))

        'Set details
        Dim recset As RecordSetInfo = BuiltinHelper.RecordInit(TableFetch())
        ' New action records default to Type Open Page.
        recset.SetValue("Type", "Open Page")
        Return recset
    End Function

    Private Function RecordSet(ByRef arg1_ As Object) As List(Of RecordInfo)
        Dim viewname As String = arg1_
        Dim records As New List(Of RecordInfo)

        'Get data
        Dim pagehandler As New Page(m_auth)
        Dim page As PageInfo = pagehandler.GetRecord(InfoHelper.GetFilter("PageName", viewname))
        ' Produces one record per action, with an id like "VT$PageActions: Customer,Print" for
        ' page Customer and action Print.
        For Each action As PageActionInfo In page.Actions
            Dim table As TableInfo = TableFetch()
            Dim record As New RecordInfo("VT$PageActions: " + page.Name + "," + action.Name)
            record.NewRecord = False
            AddValue(record, table, "Name", action.Name)
            AddValue(record, table, "Type", action.Type)
            AddValue(record, table, "ReferencePage", action.ReferencePage)
            AddValue(record, table, "Reload", action.Reload)
            AddValue(record, table, "Image", action.Image)
            AddValue(record, table, "ReloadParent", action.ReloadParent)
            AddValue(record, table, "AvailableOffline", action.AvailableOffline)
            AddValue(record, table, "RecordRequired", action.RecordRequired)
            AddValue(record, table, "ActionView", action.ActionView)
            AddValue(record, table, "ActionCode", action.ActionCode)
            AddValue(record, table, "ServerAction", action.ServerAction)
            AddValue(record, table, "OnDoubleClick", action.OnDoubleClick)
            AddValue(record, table, "Options", action.Options)
            AddValue(record, table, "PageName", page.Name)
            records.Add(record)
        Next

        Return records
    End Function

    ''' <summary>
    ''' Copies every field from the record onto the action. Type New sets InsertAllowed and Delete
    ''' sets DeleteAllowed on the page. Neither flag is cleared here; only RecordDelete turns them
    ''' off.
    ''' </summary>
    Private Sub UpdateAction(ByRef action As PageActionInfo, ByRef rec As RecordSetInfo, ByVal page_ As PageInfo)
        action.Name = rec.GetValue("Name")
        action.Type = rec.GetValue("Type")
        action.ReferencePage = rec.GetValue("ReferencePage")
        action.Reload = rec.GetValue("Reload")
        action.Image = rec.GetValue("Image")
        action.ReloadParent = rec.GetValue("ReloadParent")
        action.AvailableOffline = rec.GetValue("AvailableOffline")
        action.RecordRequired = rec.GetValue("RecordRequired")
        action.ActionView = rec.GetValue("ActionView")
        action.ActionCode = rec.GetValue("ActionCode")
        action.ServerAction = rec.GetValue("ServerAction")
        action.OnDoubleClick = rec.GetValue("OnDoubleClick")
        action.Options = rec.GetValue("Options")
        If rec.GetValue("Type") = "New" Then page_.InsertAllowed = True
        If rec.GetValue("Type") = "Delete" Then page_.DeleteAllowed = True
    End Sub

    Private Function RecordInsert(ByRef arg1_ As Object)
        Dim rec As RecordSetInfo = arg1_
        Dim pagehandler As New Page(m_auth)
        Dim page As PageInfo = pagehandler.GetRecord(InfoHelper.GetFilter("PageName", rec.View))
        Dim action As New PageActionInfo
        UpdateAction(action, rec, page)
        ' The action is appended, so its position is the last index of page.Actions.
        page.AddAction(action)
        Return True
    End Function

    Private Function RecordModify(ByRef arg1_ As Object)
        Dim rec As RecordSetInfo = arg1_
        Dim pagehandler As New Page(m_auth)
        Dim page As PageInfo = pagehandler.GetRecord(InfoHelper.GetFilter("PageName", rec.View))
        ' The position must match the action's index in the list RecordSet built, or the wrong
        ' action is overwritten.
        Dim action As PageActionInfo = page.Actions(rec.Position)
        UpdateAction(action, rec, page)
        ' Keeps at most one double-click action per page, except that another action with the same
        ' Name keeps its flag because the comparison is by Name.
        If action.OnDoubleClick Then 'If this one just became onDoubleClick, remove it from any previous
            For Each previous As PageActionInfo In page.Actions
                If previous.Name <> action.Name And previous.OnDoubleClick Then
                    previous.OnDoubleClick = False
                End If
            Next
        End If

        Return True
    End Function

    Private Function RecordDelete(ByRef arg1_ As Object) As Boolean
        Dim rec As RecordSetInfo = arg1_
        Dim pagehandler As New Page(m_auth)
        Dim page As PageInfo = pagehandler.GetRecord(InfoHelper.GetFilter("PageName", rec.View))
        ' Deleting a New action turns InsertAllowed off, and deleting a Delete action turns
        ' DeleteAllowed off. The Type is taken from the record's values, not from the stored
        ' action.
        If rec.GetValue("Type") = "New" Then page.InsertAllowed = False
        If rec.GetValue("Type") = "Delete" Then page.DeleteAllowed = False
        ' Removal shifts each later action down one index, so positions taken before the delete no
        ' longer match.
        page.Actions.RemoveAt(rec.Position)
        Return True
    End Function

End Class
End Namespace
