Imports System.Runtime.CompilerServices
Imports Bravovo.Framework.InfoLayer

''' <summary>
''' Builders for the built-in virtual tables (VT$) and pages (VP$).
''' </summary>
Public Module BuiltinHelper

#Region "Table columns"

    ''' <summary>
    ''' Builds the column here, but returns whatever table_.AddColumn returns for it, so the public
    ''' builders set extra properties (OptionString, DecimalPlaces, lookups) on that returned object
    ''' rather than on the local col.
    ''' </summary>
    Private Function AddColumn(table_ As TableInfo, name_ As String, caption_ As String, type_ As String) As ColumnInfo
        Dim col As New ColumnInfo
        col.Name = name_
        col.Caption = caption_
        col.Type = type_
        ' A size of 250 is set only for "Text" and "Code". "BigText" and every other type keep the
        ' size ColumnInfo starts with.
        If type_ = "Text" Or type_ = "Code" Then col.Size = 250
        Return table_.AddColumn(col)
    End Function

    'lookup_: LookupCategoryField, LookupColumns, LookupColumnCaptions, LookupField, LookupFilters, LookupTable, LookupDisplayField
    Private Function SetLookup(col As ColumnInfo, lookup_ As String()) As ColumnInfo
        ' A Nothing array leaves the lookup properties untouched. A ParamArray called with no
        ' extra arguments passes an empty array, not Nothing, so all seven properties are then set
        ' to "" (the loop runs from 0 to -1 and every slot stays Nothing).
        If lookup_ Is Nothing Then Return col
        ' l(6) has seven slots (0 to 6), one per lookup property in the order of the comment
        ' above. Extra arguments past the seventh are ignored, and missing ones stay Nothing. For
        ' example, {"", "No,Name"} gives LookupColumns "No,Name" and "" for the other six.
        Dim l(6) As String
        For i As Integer = 0 To Math.Min(lookup_.Length, 7) - 1
            ' Nothing elements passed by the caller become "" here. Slots the loop never reaches
            ' are turned into "" by the If(...) calls below.
            l(i) = If(lookup_(i), "")
        Next
        col.LookupCategoryField = If(l(0), "")
        col.LookupColumns = If(l(1), "")
        col.LookupColumnCaptions = If(l(2), "")
        col.LookupField = If(l(3), "")
        col.LookupFilters = If(l(4), "")
        col.LookupTable = If(l(5), "")
        col.LookupDisplayField = If(l(6), "")
        Return col
    End Function

    ''' <summary>
    ''' The lookup arguments are positional and follow the order in the comment above SetLookup, so
    ''' to set only LookupTable the caller must pass five leading values first.
    ''' </summary>
    <Extension()>
    Public Function AddTextField(table_ As TableInfo, name_ As String, caption_ As String, ParamArray lookup_ As String()) As ColumnInfo
        Return SetLookup(AddColumn(table_, name_, caption_, "Text"), lookup_)
    End Function

    <Extension()>
    Public Function AddBigTextField(table_ As TableInfo, name_ As String, caption_ As String, ParamArray lookup_ As String()) As ColumnInfo
        Return SetLookup(AddColumn(table_, name_, caption_, "BigText"), lookup_)
    End Function

    ''' <summary>
    ''' Code fields take no lookup arguments, but AddColumn still gives them the 250 size.
    ''' </summary>
    <Extension()>
    Public Function AddCodeField(table_ As TableInfo, name_ As String, caption_ As String) As ColumnInfo
        Return AddColumn(table_, name_, caption_, "Code")
    End Function

    <Extension()>
    Public Function AddBooleanField(table_ As TableInfo, name_ As String, caption_ As String) As ColumnInfo
        Return AddColumn(table_, name_, caption_, "Boolean")
    End Function

    <Extension()>
    Public Function AddIntegerField(table_ As TableInfo, name_ As String, caption_ As String) As ColumnInfo
        Return AddColumn(table_, name_, caption_, "Integer")
    End Function

    <Extension()>
    Public Function AddDateField(table_ As TableInfo, name_ As String, caption_ As String) As ColumnInfo
        Return AddColumn(table_, name_, caption_, "Date")
    End Function

    <Extension()>
    Public Function AddTimeField(table_ As TableInfo, name_ As String, caption_ As String) As ColumnInfo
        Return AddColumn(table_, name_, caption_, "Time")
    End Function

    <Extension()>
    Public Function AddDateTimeField(table_ As TableInfo, name_ As String, caption_ As String) As ColumnInfo
        Return AddColumn(table_, name_, caption_, "DateTime")
    End Function

    ''' <summary>
    ''' The same string is stored as both the option values and their captions, so a field built
    ''' here always shows its raw option values.
    ''' </summary>
    <Extension()>
    Public Function AddOptionField(table_ As TableInfo, name_ As String, caption_ As String, optionString_ As String) As ColumnInfo
        Dim col As ColumnInfo = AddColumn(table_, name_, caption_, "Option")
        col.OptionString = optionString_
        col.OptionCaption = optionString_
        Return col
    End Function

    ''' <summary>
    ''' The decimal places are stored as the given string, with no parsing or check.
    ''' </summary>
    <Extension()>
    Public Function AddDecimalField(table_ As TableInfo, name_ As String, caption_ As String, decimalPlaces_ As String) As ColumnInfo
        Dim col As ColumnInfo = AddColumn(table_, name_, caption_, "Decimal")
        col.DecimalPlaces = decimalPlaces_
        Return col
    End Function

    ''' <summary>
    ''' Adds a field to a virtual record, typed and captioned from the table's column of that name.
    ''' </summary>
    <Extension()>
    Public Sub AddValue(record_ As RecordInfo, table_ As TableInfo, name_ As String, value_ As Object)
        ' The column may be missing. In that case the field falls back to type "Text" with its own
        ' name as the caption, instead of failing.
        Dim col As ColumnInfo = table_.Column(name_)
        Dim field As RecordFieldInfo = record_.GetRecordField(name_)
        ' An existing field of that name is reused, so calling this again for the same name
        ' overwrites its type, caption and value rather than adding a duplicate.
        If field Is Nothing Then
            field = New RecordFieldInfo
            field.Name = name_
            record_.Fields.Add(field)
        End If
        If col Is Nothing Then
            field.Type = "Text"
            field.Caption = name_
        Else
            field.Type = col.Type
            field.Caption = col.Caption
        End If
        field.Value = value_
    End Sub

    ''' <summary>
    ''' A blank record set for a virtual table: what RecordData.Init does, without a database.
    ''' </summary>
    <Extension()>
    Public Function RecordInit(table_ As TableInfo) As RecordSetInfo
        ' Builds both Record and xRecord with the same field layout. Each field in xRecord is a
        ' distinct RecordFieldInfo built from its Record counterpart, so the two records do not
        ' share field instances.
        Dim rec As New RecordSetInfo(table_.Name)
        ' Both records take the Table that the RecordSetInfo constructor set up from table_.Name.
        rec.Record = New RecordInfo With {.NewRecord = True, .Table = rec.Table}
        rec.xRecord = New RecordInfo With {.NewRecord = True, .Table = rec.Table}
        rec.Position = 0
        rec.Blank = True
        rec.Count = 0
        rec.View = ""
        rec.Keys = New List(Of String)
        ' Each entry in Functions is a two-element object array {key, code}. Trigger code is keyed
        ' "Insert", "Modify" or "Delete", while validation code further down is keyed by column
        ' name in the same list. Only non-empty code is added.
        If table_.InsertCode <> "" Then rec.Functions.Add(New Object() {"Insert", table_.InsertCode})
        If table_.ModifyCode <> "" Then rec.Functions.Add(New Object() {"Modify", table_.ModifyCode})
        If table_.DeleteCode <> "" Then rec.Functions.Add(New Object() {"Delete", table_.DeleteCode})
        rec.DelayInsert = table_.DelayInsert
        ' Fields are added in column order, so field order in the record set follows
        ' table_.Columns.
        For Each col As ColumnInfo In table_.Columns
            Dim field As New RecordFieldInfo With {.Name = col.Name, .Caption = col.Caption, .Type = col.Type}
            rec.Record.Fields.Add(field)
            rec.xRecord.Fields.Add(New RecordFieldInfo(field))
            ' A column with a lookup display field gets a companion field named "FF$" plus the
            ' column name, placed right after it with the same caption and type. For example,
            ' column "Customer" yields the fields "Customer" and "FF$Customer" in both records.
            If col.LookupDisplayField <> "" Then
                Dim ff As New RecordFieldInfo With {.Name = "FF$" & col.Name, .Caption = col.Caption, .Type = col.Type}
                rec.Record.Fields.Add(ff)
                rec.xRecord.Fields.Add(New RecordFieldInfo(ff))
            End If
            If col.ValidateCode <> "" Then rec.Functions.Add(New Object() {col.Name, col.ValidateCode})
            ' Keys lists primary-key columns in column order and leaves out identity columns. A
            ' table whose only key is an identity column ends up with an empty Keys list.
            If col.PrimaryKey And Not col.Identity Then rec.Keys.Add(col.Name)
        Next
        Return rec
    End Function

    ''' <summary>
    ''' Converts text to the column's type (as RecordFieldInfo.SetValue does).
    ''' </summary>
    <Extension()>
    Public Function ProcessValue(col_ As ColumnInfo, value_ As String) As Object
        ' The conversion happens in the four-argument RecordFieldInfo constructor; the temporary
        ' field is thrown away and only its Value is kept.
        Return New RecordFieldInfo(col_.Name, col_.Type, value_, col_.Caption).Value
    End Function

#End Region

#Region "Page fields and actions"

    ''' <summary>
    ''' Unlike AddColumn, this returns the local field itself, not a value from page_.AddField.
    ''' Nothing for tabName_ or customControl_ is stored as "".
    ''' </summary>
    Private Function AddPageField(page_ As PageInfo, name_ As String, caption_ As String, type_ As String, editable_ As Boolean, width_ As Integer, tabName_ As String, Optional customControl_ As String = "", Optional hidden_ As Boolean = False) As PageFieldInfo
        Dim field As New PageFieldInfo
        field.Name = name_
        field.Caption = caption_
        field.Type = type_
        field.Editable = editable_
        field.Width = width_
        field.TabName = If(tabName_, "")
        field.CustomControl = If(customControl_, "")
        field.Hidden = hidden_
        page_.AddField(field)
        Return field
    End Function

    ''' <summary>
    ''' These page overloads share names with the table builders and are told apart by the extension
    ''' receiver (PageInfo versus TableInfo). Only the Text, Integer and Date versions let the
    ''' caller hide a field, and only Text and Date accept a custom control.
    ''' </summary>
    <Extension()>
    Public Function AddTextField(page_ As PageInfo, name_ As String, caption_ As String, editable_ As Boolean, width_ As Integer, Optional tabName_ As String = "", Optional customControl_ As String = "", Optional hidden_ As Boolean = False) As PageFieldInfo
        Return AddPageField(page_, name_, caption_, "Text", editable_, width_, tabName_, customControl_, hidden_)
    End Function

    ''' <summary>
    ''' Boolean page fields always get no custom control and are never hidden, since AddPageField's
    ''' defaults are used.
    ''' </summary>
    <Extension()>
    Public Function AddBooleanField(page_ As PageInfo, name_ As String, caption_ As String, editable_ As Boolean, width_ As Integer, Optional tabName_ As String = "") As PageFieldInfo
        Return AddPageField(page_, name_, caption_, "Boolean", editable_, width_, tabName_)
    End Function

    <Extension()>
    Public Function AddIntegerField(page_ As PageInfo, name_ As String, caption_ As String, editable_ As Boolean, width_ As Integer, Optional tabName_ As String = "", Optional hidden_ As Boolean = False) As PageFieldInfo
        Return AddPageField(page_, name_, caption_, "Integer", editable_, width_, tabName_, "", hidden_)
    End Function

    <Extension()>
    Public Function AddDecimalField(page_ As PageInfo, name_ As String, caption_ As String, editable_ As Boolean, width_ As Integer, Optional tabName_ As String = "") As PageFieldInfo
        Return AddPageField(page_, name_, caption_, "Decimal", editable_, width_, tabName_)
    End Function

    <Extension()>
    Public Function AddOptionField(page_ As PageInfo, name_ As String, caption_ As String, editable_ As Boolean, width_ As Integer, Optional tabName_ As String = "") As PageFieldInfo
        Return AddPageField(page_, name_, caption_, "Option", editable_, width_, tabName_)
    End Function

    <Extension()>
    Public Function AddDateField(page_ As PageInfo, name_ As String, caption_ As String, editable_ As Boolean, width_ As Integer, Optional tabName_ As String = "", Optional customControl_ As String = "", Optional hidden_ As Boolean = False) As PageFieldInfo
        Return AddPageField(page_, name_, caption_, "Date", editable_, width_, tabName_, customControl_, hidden_)
    End Function

    <Extension()>
    Public Function AddTimeField(page_ As PageInfo, name_ As String, caption_ As String, editable_ As Boolean, width_ As Integer, Optional tabName_ As String = "") As PageFieldInfo
        Return AddPageField(page_, name_, caption_, "Time", editable_, width_, tabName_)
    End Function

    <Extension()>
    Public Function AddDateTimeField(page_ As PageInfo, name_ As String, caption_ As String, editable_ As Boolean, width_ As Integer, Optional tabName_ As String = "") As PageFieldInfo
        Return AddPageField(page_, name_, caption_, "DateTime", editable_, width_, tabName_)
    End Function

    'page_ may be Nothing: the action is only returned (used for OpenAction/CloseAction).
    Private Function AddPageAction(page_ As PageInfo, name_ As String, type_ As String, image_ As String, recordRequired_ As Boolean, reload_ As Boolean) As PageActionInfo
        Dim action As New PageActionInfo
        action.Name = name_
        action.Type = type_
        action.Image = If(image_, "")
        action.RecordRequired = recordRequired_
        action.Reload = reload_
        If page_ IsNot Nothing Then page_.AddAction(action)
        Return action
    End Function

    <Extension()>
    Public Function AddCustomAction(page_ As PageInfo, name_ As String, image_ As String, recordRequired_ As Boolean, reload_ As Boolean, Optional actionCode_ As String = "") As PageActionInfo
        ' The action code is set after AddPageAction has already added the action to the page, so
        ' it lands on the same object the page holds.
        Dim action As PageActionInfo = AddPageAction(page_, name_, "Custom Action", image_, recordRequired_, reload_)
        action.ActionCode = If(actionCode_, "")
        Return action
    End Function

    <Extension()>
    Public Function AddOpenPageAction(page_ As PageInfo, name_ As String, image_ As String, referencePage_ As String, actionView_ As String, Optional recordRequired_ As Boolean = False, Optional reload_ As Boolean = False) As PageActionInfo
        ' ReferencePage is stored as given, even if it is Nothing, while ActionView is normalized
        ' to "".
        Dim action As PageActionInfo = AddPageAction(page_, name_, "Open Page", image_, recordRequired_, reload_)
        action.ReferencePage = referencePage_
        action.ActionView = If(actionView_, "")
        Return action
    End Function

    <Extension()>
    Public Function AddNewAction(page_ As PageInfo, name_ As String) As PageActionInfo
        Return AddPageAction(page_, name_, "New", "", False, False)
    End Function

    <Extension()>
    Public Function AddDeleteAction(page_ As PageInfo, name_ As String) As PageActionInfo
        Return AddPageAction(page_, name_, "Delete", "", False, False)
    End Function

#End Region

End Module
