' Exposes two virtual tables built from in-memory metadata rather than from table rows. PageFields
' lists the fields of one page definition as records, and it takes inserts, changes and deletes of
' them. HandleRequest maps a method name onto TableFetch (the column layout), RecordInit (default
' values), RecordSet (one record per field) or the edit methods. Each edit method reloads the page
' through Page.GetRecord, using the PageName filter in the view, and UpdateField copies record
' values onto a PageFieldInfo. LicensePartInfo is read-only: it lists the license parts kept in
' application state for the session, sorted, one record per part.
Imports Bravovo.Framework.InfoLayer
Imports System.Collections.Generic
Imports System.Web
Imports System

Namespace Virtual.Tables

''' <summary>
''' Presents a page's field list as the table VT$PageFields. Every operation finds its page by the
''' PageName filter of the view string, so that filter must be present.
''' </summary>
Public Class PageFields

  Private m_auth As AuthInfo
  Private m_service As New WebService

  Public Sub New(ByVal auth_ As AuthInfo)
    m_auth = auth_
    ' The web service gets the same AuthInfo as the Page managers that the methods below create.
    m_service.Auth = auth_
  End Sub

  ''' <summary>
  ''' Any method name not listed returns Nothing, and arg2_ and arg3_ are ignored. For RecordInit
  ''' and RecordSet, arg1_ is the view string. For the edit methods, it is a RecordSetInfo.
  ''' </summary>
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

  ''' <summary>
  ''' The schema is rebuilt on each call and is never cached. Its key is PageName,Name, so a field
  ''' name is unique only within its page.
  ''' </summary>
  Private Function TableFetch() As InfoLayer.TableInfo

    Dim ret_ As New TableInfo
    ret_.Name = "VT$PageFields"
    ret_.LicensePart = "00002"
    ret_.TableKeys.Add(New TableKeyInfo("PageName,Name"))

    Dim name_ As ColumnInfo = BuiltinHelper.AddTextField(ret_, "Name", "Name", New String() {"", "Name,Caption,Type", "Name,Caption,Type", "Name", "WHERE(TableName=FIELD(SourceName), Caption=FILTER(<>DO NOT USE))", "VT$Columns"})
    name_.Options = "anyvalue"
    ' Client-side validation runs when Name changes. It finds the VT$Columns record for the
    ' current SourceName and Name, and copies its Type and Caption. It clears Editable when that
    ' column has a formula, an identity or a flow field.
    name_.ValidateCode = "return $codeblock(function(){return new Record('VT$Columns');},function(r){r.View = 'WHERE(TableName=CONST('+rec.SourceName+'),Name=CONST('+rec.Name+'))';return r.FindFirst();},function(r){rec.Type=r.Type;rec.Caption=r.Caption;if(r.Formula!=''||r.Identity||r.FlowField!='')rec.Editable=false;});"
    BuiltinHelper.AddTextField(ret_, "Caption", "Caption", Nothing)
    BuiltinHelper.AddBooleanField(ret_, "Editable", "Editable")
    BuiltinHelper.AddOptionField(ret_, "Type", "Type", "BigBlob,BigText,Blob,Boolean,Char,Code,Date,Decimal,Integer,Option,Text,Time,Image,DateTime,GUID")
    BuiltinHelper.AddIntegerField(ret_, "Width", "Width")
    BuiltinHelper.AddTextField(ret_, "TabName", "Tab Name", New String() {"", "Name", "Name", "Name", "WHERE(PageName=FIELD(PageName))", "VT$PageTabs"})
    BuiltinHelper.AddTextField(ret_, "Mask", "Mask", Nothing)
    BuiltinHelper.AddTextField(ret_, "Tooltip", "Tooltip", Nothing)
    BuiltinHelper.AddBooleanField(ret_, "Hidden", "Hidden")
    BuiltinHelper.AddDecimalField(ret_, "IncrementDelta", "IncrementDelta", "")
    BuiltinHelper.AddBooleanField(ret_, "Totals", "Totals")
    Dim custom_ As ColumnInfo = BuiltinHelper.AddTextField(ret_, "CustomControl", "CustomControl", New String() {"", "Name", "Name", "Name", "", "VT$CustomControl"})
    custom_.Options = "anyvalue"
    BuiltinHelper.AddBooleanField(ret_, "Mandatory", "Mandatory")
    BuiltinHelper.AddBooleanField(ret_, "LeftColumn", "LeftColumn")
    BuiltinHelper.AddOptionField(ret_, "Importance", "Importance", "Standard,Additional")
    Dim opt_ As ColumnInfo = BuiltinHelper.AddTextField(ret_, "Options", "Options", Nothing)
    ' The option string is used exactly as written.
    opt_.Options = "SkipSanitze"
    BuiltinHelper.AddOptionField(ret_, "TotalsType", "Totals Type", "Sum,Count,Avg,Min,Max")
    BuiltinHelper.AddTextField(ret_, "PageName", "PageName", Nothing)
    BuiltinHelper.AddTextField(ret_, "SourceName", "SourceName", Nothing)
    Return ret_


  End Function

  ''' <summary>
  ''' A new record takes SourceName from the page chosen by the view's PageName filter. It also gets
  ''' Editable True, Width 100 and Importance Standard.
  ''' </summary>
  Private Function RecordInit(ByVal view_ As String) As InfoLayer.RecordSetInfo

    Dim pagemgr_ As New Page(m_auth)

    'filter on the relevant table
    Dim page_ As PageInfo = pagemgr_.GetRecord(InfoHelper.GetFilter("PageName", view_))

    Dim ret_ As RecordSetInfo = BuiltinHelper.RecordInit(TableFetch)
    ret_.SetValue("SourceName", page_.SourceID)
    ret_.SetValue("Editable", True)
    ret_.SetValue("Width", 100)
    ret_.SetValue("Importance", "Standard")
    Return ret_

  End Function

  ''' <summary>
  ''' Returns the page's fields in their stored order. With no Name filter, a record's position in
  ''' this list is the index that RecordModify and RecordDelete later use in page_.Fields.
  ''' </summary>
  Private Function RecordSet(ByRef arg1_ As Object) As List(Of InfoLayer.RecordInfo)

    Dim view_ As String = arg1_
    Dim table_ As TableInfo = TableFetch()
    Dim ret_ As New List(Of InfoLayer.RecordInfo)

    'filter field name
    Dim fieldfilter_ As String = InfoHelper.GetFilter("Name", view_)

    'filter on the relevant table
    Dim pagemgr_ As New Page(m_auth)
    Dim page_ As PageInfo = pagemgr_.GetRecord(InfoHelper.GetFilter("PageName", view_))
    ' Example: with a Name filter of "Amount", only the field named Amount is returned. With no
    ' Name filter, the condition fails and every field is returned.
    For Each pagefield_ As PageFieldInfo In page_.Fields
      'apply filter
      If fieldfilter_ <> "" And pagefield_.Name <> fieldfilter_ Then Continue For
      'add the record to the collection
      Dim record_ As New InfoLayer.RecordInfo("VT$PageFields: " & page_.Name & "," & pagefield_.Name)
      record_.NewRecord = False
      BuiltinHelper.AddValue(record_, table_, "Name", pagefield_.Name)
      BuiltinHelper.AddValue(record_, table_, "Caption", pagefield_.Caption)
      BuiltinHelper.AddValue(record_, table_, "Editable", pagefield_.Editable)
      BuiltinHelper.AddValue(record_, table_, "Type", pagefield_.Type)
      BuiltinHelper.AddValue(record_, table_, "Width", pagefield_.Width)
      BuiltinHelper.AddValue(record_, table_, "TabName", pagefield_.TabName)
      BuiltinHelper.AddValue(record_, table_, "Mask", pagefield_.Mask)
      BuiltinHelper.AddValue(record_, table_, "Tooltip", pagefield_.Tooltip)
      BuiltinHelper.AddValue(record_, table_, "Hidden", pagefield_.Hidden)
      BuiltinHelper.AddValue(record_, table_, "IncrementDelta", pagefield_.IncrementDelta)
      BuiltinHelper.AddValue(record_, table_, "Totals", pagefield_.Totals)
      BuiltinHelper.AddValue(record_, table_, "CustomControl", pagefield_.CustomControl)
      BuiltinHelper.AddValue(record_, table_, "Mandatory", pagefield_.Mandatory)
      BuiltinHelper.AddValue(record_, table_, "LeftColumn", pagefield_.LeftColumn)
      BuiltinHelper.AddValue(record_, table_, "Importance", pagefield_.Importance)
      BuiltinHelper.AddValue(record_, table_, "Options", pagefield_.Options)
      ' TotalsType is not a property of the field. It is read from the field's Options via
      ' GetOption, and UpdateField writes it back into Options.
      BuiltinHelper.AddValue(record_, table_, "TotalsType", pagefield_.GetOption("totalstype"))
      ' PageName and SourceName come from the page, not the field. UpdateField therefore does not
      ' copy them back.
      BuiltinHelper.AddValue(record_, table_, "PageName", page_.Name)
      BuiltinHelper.AddValue(record_, table_, "SourceName", page_.SourceID)
      ret_.Add(record_)
    Next

    Return ret_

  End Function

  ''' <summary>
  ''' Copies the editable record values onto the field. It then reloads the page to decide how
  ''' Options and TotalsType are combined.
  ''' </summary>
  Private Sub UpdateField(ByRef field_ As PageFieldInfo, ByRef rec_ As InfoLayer.RecordSetInfo)

    field_.Name = rec_.GetValue("Name")
    field_.Caption = rec_.GetValue("Caption")
    field_.Editable = rec_.GetValue("Editable")
    field_.Type = rec_.GetValue("Type")
    field_.Width = rec_.GetValue("Width")
    field_.TabName = rec_.GetValue("TabName")
    field_.Mask = rec_.GetValue("Mask")
    field_.Tooltip = rec_.GetValue("Tooltip")
    field_.Hidden = rec_.GetValue("Hidden")
    field_.IncrementDelta = rec_.GetValue("IncrementDelta")
    field_.Totals = rec_.GetValue("Totals")
    field_.CustomControl = rec_.GetValue("CustomControl")
    field_.Mandatory = rec_.GetValue("Mandatory")
    field_.LeftColumn = rec_.GetValue("LeftColumn")
    field_.Importance = rec_.GetValue("Importance")
    field_.Options = rec_.GetValue("Options")

    Dim pagemgr_ As New Page(m_auth)
    Dim pagedef_ As PageInfo = pagemgr_.GetRecord(InfoHelper.GetFilter("PageName", rec_.View))
    ' For pages with LicensePart "00050", the Options text typed by the user is discarded and
    ' rebuilt from TotalsType alone. Example: TotalsType "Sum" gives Options "totalstype:Sum". For
    ' other pages, Options keeps the record's text and TotalsType is ignored.
    If pagedef_.LicensePart = "00050" Then field_.Options = ""

    If rec_.GetValue("TotalsType") <> "" And pagedef_.LicensePart = "00050" Then
      If field_.Options = "" Then
        field_.Options = "totalstype:" + rec_.GetValue("TotalsType")
      Else
        field_.Options += ";totalstype:" + rec_.GetValue("TotalsType")
      End If
    End If


  End Sub

  ''' <summary>
  ''' The new field goes through AddField on the page loaded from the view's PageName filter. The
  ''' method always returns True.
  ''' </summary>
  Private Function RecordInsert(ByRef arg1_ As Object)

    Dim rec_ As InfoLayer.RecordSetInfo = arg1_

    Dim pagemgr_ As New Page(m_auth)
    Dim page_ As PageInfo = pagemgr_.GetRecord(InfoHelper.GetFilter("PageName", rec_.View))

    'add the record
    Dim field_ As New PageFieldInfo
    UpdateField(field_, rec_)
    page_.AddField(field_)
    Return True

  End Function

  Private Function RecordModify(ByRef arg1_ As Object)

    Dim rec_ As InfoLayer.RecordSetInfo = arg1_

    Dim pagemgr_ As New Page(m_auth)
    Dim page_ As PageInfo = pagemgr_.GetRecord(InfoHelper.GetFilter("PageName", rec_.View))
    Dim field_ As PageFieldInfo

    'filter field name
    Dim fieldfilter_ As String = InfoHelper.GetFilter("Name", rec_.View)

    ' Without a Name filter, the view lists every field in page order, so rec_.Position indexes
    ' page_.Fields directly. With a Name filter, the field is looked up by that name.
    If fieldfilter_ = "" Then
      field_ = page_.Fields(rec_.Position)
    Else
      field_ = page_.GetField(fieldfilter_)
    End If
    UpdateField(field_, rec_)
    Return True


  End Function

  ''' <summary>
  ''' Returns True after the removal; any failure surfaces only as an exception from the lookup or
  ''' the removal.
  ''' </summary>
  Private Function RecordDelete(ByRef arg1_ As Object) As Boolean

    Dim rec_ As InfoLayer.RecordSetInfo = arg1_

    'filter on the relevant table
    Dim pagemgr_ As New Page(m_auth)
    Dim page_ As PageInfo = pagemgr_.GetRecord(InfoHelper.GetFilter("PageName", rec_.View))
    ' With a Name filter the view lists that field alone; otherwise Position indexes page_.Fields.
    Dim fieldfilter_ As String = InfoHelper.GetFilter("Name", rec_.View)
    If fieldfilter_ = "" Then
      page_.Fields.RemoveAt(rec_.Position)
    Else
      page_.Fields.Remove(page_.GetField(fieldfilter_))
    End If
    Return True

  End Function


End Class


''' <summary>
''' Lists license parts for display. Only TableFetch, RecordInit and RecordSet are dispatched, so
''' the table takes no edits.
''' </summary>
Public Class LicensePartInfo

  Private m_auth As AuthInfo
  Private m_license As LicenseInfo

  Public Sub New(ByVal auth_ As AuthInfo)
    m_auth = auth_
    ' The license object comes from HttpContext application state, keyed by the session ID. This
    ' constructor therefore needs a current HTTP context.
    m_license = HttpContext.Current.Application(m_auth.SessionID)(Globals.S_OBJECTS.LICENSE)
  End Sub

  Public Function HandleRequest(ByVal method_ As String, Optional ByRef arg1_ As Object = Nothing, Optional ByRef arg2_ As Object = Nothing, Optional ByRef arg3_ As Object = Nothing) As Object
    Select Case method_
      Case "TableFetch"
        Return TableFetch()
      Case "RecordInit"
        Return RecordInit()
      Case "RecordSet"
        Return RecordSet(arg1_)
      Case Else
        Return Nothing
    End Select
  End Function

  Private Function TableFetch() As InfoLayer.TableInfo

    Dim ret_ As New TableInfo
    ret_.Name = "VT$LicensePartInfo"
    ret_.LicensePart = "00002"
    ' Part ID is the only key, and it also names each record.
    ret_.TableKeys.Add(New TableKeyInfo("ID"))
    BuiltinHelper.AddTextField(ret_, "ID", "ID", Nothing)
    BuiltinHelper.AddTextField(ret_, "Name", "Name", Nothing)
    BuiltinHelper.AddTextField(ret_, "Developer", "Developer", Nothing)
    BuiltinHelper.AddTextField(ret_, "Expires", "Expires", Nothing)
    BuiltinHelper.AddTextField(ret_, "Image", "Image", Nothing)
    Return ret_


  End Function

  Private Function RecordInit() As InfoLayer.RecordSetInfo

    Return BuiltinHelper.RecordInit(TableFetch)

  End Function

  Private Function RecordSet(ByRef arg1_ As Object) As List(Of InfoLayer.RecordInfo)

    Dim partid_ As String = arg1_
    Dim ret_ As New List(Of InfoLayer.RecordInfo)
    Dim table_ As TableInfo = TableFetch()

    'sort part
    System.Array.Sort(m_license.AvailableParts.AvailableParts, New PartInfoComparer)


    For Each lpart_ As PartInfo In m_license.AvailableParts.AvailableParts

      'add the record to the collection
      Dim record_ As New InfoLayer.RecordInfo("VT$LicensePartInfo: " & lpart_.ID)
      record_.NewRecord = False
      BuiltinHelper.AddValue(record_, table_, "ID", lpart_.ID)
      BuiltinHelper.AddValue(record_, table_, "Name", lpart_.Name)
      BuiltinHelper.AddValue(record_, table_, "Developer", lpart_.Developer)
      BuiltinHelper.AddValue(record_, table_, "Expires", lpart_.Expires)
      ' The stored base64 PNG is wrapped in an HTML img tag as a data URI, so Image holds markup
      ' rather than raw image data.
      BuiltinHelper.AddValue(record_, table_, "Image", "<img src='data:image/png;base64," & lpart_.ImageBase64 & "' />")
      ret_.Add(record_)

    Next

    Return ret_


  End Function

End Class

End Namespace
