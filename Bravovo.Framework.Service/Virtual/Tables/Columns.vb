' Presents one table's column definitions as the virtual table VT$Columns, keyed by TableName and
' Name. Each request loads the owning table through Table.GetRecord, using the TableName filter in
' the view string. RecordSet turns each ColumnInfo into a record, while RecordInsert, RecordModify
' and RecordDelete change the Columns array of that loaded TableInfo. UpdateColumn is the shared
' step that copies record values into a ColumnInfo and then sanitizes it. Modify and delete count
' rec.Position over the same filtered sequence that RecordSet lists, so the Name and Caption
' filtering in those places has to stay matched.
Option Strict Off
Imports Bravovo.Framework.DataLayer
Imports Bravovo.Framework.InfoLayer
Imports Microsoft.VisualBasic

Namespace Virtual.Tables
Public Class Columns
    Private m_auth As AuthInfo
    Private m_service As New WebService
    Public Sub New(ByVal auth_ As AuthInfo)
        m_auth = auth_
        m_service.Auth = auth_
    End Sub
    ''' <summary>
    ''' Any method name that no Case matches returns Nothing, and only arg1_ is ever passed on.
    ''' </summary>
    Public Function HandleRequest(ByVal method_ As String, Optional ByRef arg1_ As Object = Nothing, Optional ByRef arg2_ As Object = Nothing, Optional ByRef arg3_ As Object = Nothing) As Object
        Select Case method_
            Case "TableFetch"
                Return TableFetch()
            Case "RecordInit"
                Return RecordInit()
            Case "RecordSet"
                Return RecordSet(arg1_)
            Case "RecordInsert"
                Return RecordInsert(arg1_)
            Case "RecordModify"
                Return RecordModify(arg1_)
            Case "RecordDelete"
                Return RecordDelete(arg1_)
        End Select
    End Function
    Private Function TableFetch() As TableInfo
        TableFetch = New TableInfo
        With TableFetch
            .Name = "VT$Columns"
            .LicensePart = "00002"
            ' The composite key matches the record keys RecordSet builds, such as "VT$Columns:
            ' Customer,Name" for column Name of table Customer.
            .TableKeys.Add(New TableKeyInfo("TableName,Name"))
            ' The ValidateCode script copies Name into Caption whenever Name is validated.
            BuiltinHelper.AddTextField(TableFetch, "Name", "Name").ValidateCode = "rec.Caption = rec.Name;"
            ' Changing Type resets dependent fields: Size becomes '30' for Code, Text, Blob and
            ' Char and '' otherwise, Decimal sets DecimalPlaces to '10,2', and both option strings
            ' and Small are cleared. For example, switching Text to Integer leaves Size empty.
            BuiltinHelper.AddOptionField(TableFetch, "Type", "Type", "BigBlob,BigText,Blob,Boolean,Char,Code,Date,Decimal,Integer,Option,Text,Time,Image,DateTime,GUID").ValidateCode = "if(rec.Type.within(['Code','Text','Blob','Char'])){rec.Size='30'}else{rec.Size=''}; if(rec.Type == 'Decimal'){rec.DecimalPlaces='10,2'};rec.OptionString='';rec.OptionCaption='';rec.Small=false;"
            ' Size must stay the third field added here, at index 2, because UpdateColumn
            ' processes incoming sizes with that definition. A null Size skips the checks.
            ' Otherwise Type must be one of the four text-like types and Size must pass
            ' TestNumber.
            BuiltinHelper.AddTextField(TableFetch, "Size", "Size").ValidateCode = "if(rec.Size==null)return;rec.TestField('Type',['Code','Text','Blob','Char']);Application.TestNumber(rec.Size);"
            BuiltinHelper.AddTextField(TableFetch, "DecimalPlaces", "Decimal Places").ValidateCode = "if(rec.DecimalPlaces!='')rec.TestField('Type','Decimal');"
            BuiltinHelper.AddBooleanField(TableFetch, "PrimaryKey", "Primary Key")
            BuiltinHelper.AddBooleanField(TableFetch, "Modified", "Modified")
            BuiltinHelper.AddTextField(TableFetch, "XName", "XName")
            BuiltinHelper.AddTextField(TableFetch, "Caption", "Caption")
            BuiltinHelper.AddTextField(TableFetch, "OptionString", "Option String").ValidateCode = "if(rec.OptionString!='')rec.TestField('Type',['Integer','Text','Code','Char','Option']);"
            Dim cl As ColumnInfo = BuiltinHelper.AddTextField(TableFetch, "OptionCaption", "Option Caption")
            cl.Options = "skipsanitize"
            cl.ValidateCode = "if(rec.OptionCaption!='')rec.TestField('Type',['Integer','Text','Code','Char','Option']);"
            ' LookupTable and LookupAdvanced look up Xpress Object rows of type TABL and PAGE. The
            ' three Lookup*Field entries list rows of this same VT$Columns table, filtered to the
            ' table named in LookupTable.
            BuiltinHelper.AddTextField(TableFetch, "LookupTable", "Lookup Table", New String() {"", "ID,Name", "ID,Name", "Name", "SORTING(ID) WHERE(Type=CONST(TABL))", "Xpress Object"})
            BuiltinHelper.AddTextField(TableFetch, "LookupField", "Lookup Field", New String() {"", "Type,Name", "Type,Name", "Name", "WHERE(TableName=FIELD(LookupTable))", "VT$Columns"})
            BuiltinHelper.AddTextField(TableFetch, "LookupCategoryField", "Lookup Category", New String() {"", "Type,Name", "Type,Name", "Name", "WHERE(TableName=FIELD(LookupTable))", "VT$Columns"})
            BuiltinHelper.AddTextField(TableFetch, "LookupDisplayField", "Lookup Display", New String() {"", "Type,Name", "Type,Name", "Name", "WHERE(TableName=FIELD(LookupTable))", "VT$Columns"})
            BuiltinHelper.AddTextField(TableFetch, "LookupFilters", "Lookup View").Options = "SkipSanitze"
            BuiltinHelper.AddTextField(TableFetch, "LookupColumns", "Lookup Columns")
            BuiltinHelper.AddTextField(TableFetch, "LookupColumnCaptions", "Lookup Captions")
            BuiltinHelper.AddTextField(TableFetch, "LookupAdvanced", "Lookup Advanced", New String() {"", "ID,Name", "ID,Name", "Name", "SORTING(ID) WHERE(Type=CONST(PAGE))", "Xpress Object"})
            BuiltinHelper.AddBooleanField(TableFetch, "Encrypt", "Encrypt")
            BuiltinHelper.AddTextField(TableFetch, "ValidateCode", "Validate Code").Options = "SkipSanitze"
            BuiltinHelper.AddTextField(TableFetch, "FlowField", "Flow Field").Options = "SkipSanitze"
            BuiltinHelper.AddBooleanField(TableFetch, "Identity", "Identity") 'UTILIZZATO PER L'AUTOINCREMENTAL DEI CAMPI
            BuiltinHelper.AddTextField(TableFetch, "Formula", "Formula").Options = "SkipSanitze"
            BuiltinHelper.AddBooleanField(TableFetch, "Small", "Small").ValidateCode = "rec.TestField('Type',['Integer','Date','Time','DateTime']);"
            BuiltinHelper.AddBooleanField(TableFetch, "Calculated", "Calculated")
            BuiltinHelper.AddBooleanField(TableFetch, "FlowFilter", "Flow Filter")
            BuiltinHelper.AddTextField(TableFetch, "Options", "Options").Options = "SkipSanitze"
            BuiltinHelper.AddTextField(TableFetch, "InitValue", "InitValue")
            BuiltinHelper.AddTextField(TableFetch, "TableName", "TableName")
            BuiltinHelper.AddTextField(TableFetch, "Key", "Key")
            BuiltinHelper.AddBooleanField(TableFetch, "Lookup", "Lookup")
        End With
    End Function
    Private Function RecordInit() As RecordSetInfo
        RecordInit = BuiltinHelper.RecordInit(Me.TableFetch())
    End Function
    Private Function RecordSet(ByRef arg1_ As Object) As List(Of RecordInfo)
        'Filtri
        Dim sfilter As String = arg1_

        'Fetch Obj (Rec)
        Dim tbl As TableInfo = Me.TableFetch

        'Creo la collection x il set record
        Dim records As New List(Of RecordInfo)

        Dim nameFilter As String = InfoHelper.GetFilter("Name", sfilter)
        Dim captionFilter As String = InfoHelper.GetFilter("Caption", sfilter)

        Dim t As New Table(m_auth)
        ' Every column comes from this one source table, chosen by the TableName filter. Its Name
        ' is also written into each record's TableName value.
        Dim sourceTable As TableInfo = t.GetRecord(InfoHelper.GetFilter("TableName", sfilter))
        Dim col As ColumnInfo
        For Each col In sourceTable.Columns
            'Primo filtro x Name
            If nameFilter <> "" And col.Name <> nameFilter Then Continue For
            ' Only the exact caption filter "<>DO NOT USE" hides anything, and it hides just the
            ' columns captioned exactly "DO NOT USE". Any other Caption filter is ignored here.
            If captionFilter = "<>DO NOT USE" And col.Caption = "DO NOT USE" Then Continue For
            'Creo il record
            Dim record As New RecordInfo("VT$Columns: " & sourceTable.Name & "," & col.Name)
            record.NewRecord = False
            BuiltinHelper.AddValue(record, tbl, "Name", col.Name)
            'Tipo
            BuiltinHelper.AddValue(record, tbl, "Type", col.Type)
            'Size (mette il size solo sul tipo x cui ha senso)
            Dim size As String = ""
            ' Size is reported only for Blob, Char, Code and Text. Integer.Parse turns a stored
            ' "030" into "30" and throws if the stored size is not an integer string.
            If InfoHelper.TextIn("Blob,Char,Code,Text", col.Type, ",", False) Then
                size = Integer.Parse(col.Size)
            End If
            BuiltinHelper.AddValue(record, tbl, "Size", size)


            BuiltinHelper.AddValue(record, tbl, "DecimalPlaces", col.DecimalPlaces)
            BuiltinHelper.AddValue(record, tbl, "PrimaryKey", col.PrimaryKey)
            BuiltinHelper.AddValue(record, tbl, "Modified", col.Modified)
            BuiltinHelper.AddValue(record, tbl, "XName", col.XName)

            BuiltinHelper.AddValue(record, tbl, "Caption", col.Caption)
            BuiltinHelper.AddValue(record, tbl, "OptionString", col.OptionString)
            BuiltinHelper.AddValue(record, tbl, "OptionCaption", col.OptionCaption)
            BuiltinHelper.AddValue(record, tbl, "LookupTable", col.LookupTable)
            BuiltinHelper.AddValue(record, tbl, "LookupField", col.LookupField)
            BuiltinHelper.AddValue(record, tbl, "LookupCategoryField", col.LookupCategoryField)
            BuiltinHelper.AddValue(record, tbl, "LookupDisplayField", col.LookupDisplayField)
            BuiltinHelper.AddValue(record, tbl, "LookupFilters", col.LookupFilters)
            BuiltinHelper.AddValue(record, tbl, "LookupColumns", col.LookupColumns)
            BuiltinHelper.AddValue(record, tbl, "LookupColumnCaptions", col.LookupColumnCaptions)
            BuiltinHelper.AddValue(record, tbl, "LookupAdvanced", col.LookupAdvanced)

            BuiltinHelper.AddValue(record, tbl, "Encrypt", col.Encrypt)


            BuiltinHelper.AddValue(record, tbl, "ValidateCode", col.ValidateCode)
            BuiltinHelper.AddValue(record, tbl, "FlowField", col.FlowField)

            BuiltinHelper.AddValue(record, tbl, "Identity", col.Identity)

            BuiltinHelper.AddValue(record, tbl, "Formula", col.Formula)
            BuiltinHelper.AddValue(record, tbl, "Small", col.Small)
            BuiltinHelper.AddValue(record, tbl, "Calculated", col.Calculated)
            BuiltinHelper.AddValue(record, tbl, "FlowFilter", col.FlowFilter)
            BuiltinHelper.AddValue(record, tbl, "Options", col.Options)
            BuiltinHelper.AddValue(record, tbl, "InitValue", col.InitValue)
            'Composizione del campo Key
            Dim keyIcon As String = ""
            ' Wrapping both the key list and the name in commas makes the test match whole names
            ' only. For example, key "No,CodeX" gives ",No,CodeX,", which does not contain
            ' ",Code,". Key columns get the key icon, other columns with a LookupTable get the
            ' key-change icon, and the rest get none.
            If sourceTable IsNot Nothing AndAlso sourceTable.TableKeys.Count > 0 Then
                If ("," & sourceTable.TableKeys(0).Columns & ",").Contains("," & col.Name & ",") Then
                    'è un campo della chiave primaria
                    keyIcon = "<i class='mdi mdi-key' style='font-size: 15px'></i>"
                ElseIf col.LookupTable <> "" Then
                    'Lookup Field
                    keyIcon = "<i class='mdi mdi-key-change' style='font-size: 15px'></i>"
                End If

            End If
            BuiltinHelper.AddValue(record, tbl, "TableName", sourceTable.Name)
            BuiltinHelper.AddValue(record, tbl, "Key", keyIcon)
            ' Lookup is derived from LookupTable being non-empty rather than stored on the column.
            BuiltinHelper.AddValue(record, tbl, "Lookup", col.LookupTable <> "")
            'Add to List
            records.Add(record)
        Next
        Return records
    End Function
    ''' <summary>
    ''' CheckProtected on the incoming Name runs before any field is written, so if it throws, col
    ''' is left unchanged.
    ''' </summary>
    Private Sub UpdateColumn(ByRef col As ColumnInfo, ByRef rec As RecordSetInfo)
        Dim TableColumns As TableInfo = Me.TableFetch()   'Per esaminare i validate
        InfoHelper.CheckProtected(rec.GetValue("Name"))
        col.Name = rec.GetValue("Name")
        col.Type = rec.GetValue("Type")
        Dim size As String = rec.GetValue("Size")
        ' An empty Size is processed as "0", so types without a size still store a value from the
        ' Size definition.
        If size = "" Then size = "0"
        ' Columns(2) picks a field definition by position, so reordering the fields in TableFetch
        ' changes which definition is used here.
        col.Size = BuiltinHelper.ProcessValue(TableColumns.Columns(2), size)
        col.DecimalPlaces = rec.GetValue("DecimalPlaces")
        col.PrimaryKey = rec.GetValue("PrimaryKey")
        col.Modified = rec.GetValue("Modified")

        col.XName = rec.GetValue("XName")
        col.Caption = rec.GetValue("Caption")
        col.OptionString = rec.GetValue("OptionString")
        col.OptionCaption = rec.GetValue("OptionCaption")
        col.LookupTable = rec.GetValue("LookupTable")
        col.LookupField = rec.GetValue("LookupField")
        col.LookupCategoryField = rec.GetValue("LookupCategoryField")
        col.LookupDisplayField = rec.GetValue("LookupDisplayField")
        col.LookupFilters = rec.GetValue("LookupFilters")
        col.LookupColumns = rec.GetValue("LookupColumns")
        col.LookupColumnCaptions = rec.GetValue("LookupColumnCaptions")
        ' Empty lookup captions default to the lookup column list. For example, LookupColumns
        ' "No,Name" with no captions stores "No,Name" as captions too.
        If col.LookupColumnCaptions = "" Then col.LookupColumnCaptions = col.LookupColumns
        col.LookupAdvanced = rec.GetValue("LookupAdvanced")
        col.Encrypt = rec.GetValue("Encrypt")

        col.ValidateCode = rec.GetValue("ValidateCode")
        col.FlowField = rec.GetValue("FlowField")

        col.Identity = rec.GetValue("Identity")

        col.Formula = rec.GetValue("Formula")
        col.Small = rec.GetValue("Small")
        col.Calculated = rec.GetValue("Calculated")
        col.FlowFilter = rec.GetValue("FlowFilter")
        col.Options = rec.GetValue("Options")
        col.InitValue = rec.GetValue("InitValue")
        ' Sanitize is called only after every field has been assigned, so it sees the complete
        ' column.
        col.Sanitize()

    End Sub
    Private Function RecordInsert(ByRef arg1_ As Object)
        Dim rec As RecordSetInfo = arg1_
        Dim t As New Table(m_auth)
        Dim tbl As TableInfo = t.GetRecord(InfoHelper.GetFilter("TableName", rec.View))
        Dim col As New ColumnInfo
        UpdateColumn(col, rec)
        'Aggiunta Colonna
        Array.Resize(tbl.Columns, tbl.Columns.Length + 1)
        tbl.Columns(tbl.Columns.Length - 1) = col
        Return True
    End Function
    ''' <summary>
    ''' The column is found by the Name filter when one is present, otherwise by rec.Position as an
    ''' index into the columns RecordSet lists for the view.
    ''' </summary>
    Private Function RecordModify(ByRef arg1_ As Object)
        Dim rec As RecordSetInfo = arg1_
        Dim t As New Table(m_auth)
        Dim tbl As TableInfo = t.GetRecord(InfoHelper.GetFilter("TableName", rec.View))
        Dim col As ColumnInfo
        Dim nameFilter As String = InfoHelper.GetFilter("Name", rec.View)
        If nameFilter = "" Then
            ' The Caption filter leaves the unused columns out of the list that Position counts in.
            Dim captionFilter As String = InfoHelper.GetFilter("Caption", rec.View)
            ' For example, columns A, B captioned "DO NOT USE" and C, filtered with "<>DO NOT
            ' USE", give the sequence A, C, so Position 1 selects C. A Position past the end makes
            ' ElementAt throw.
            col = tbl.Columns.Where(Function(c) Not (captionFilter = "<>DO NOT USE" And c.Caption = "DO NOT USE")).ElementAt(rec.Position)
        Else
            ' With a Name filter present, rec.Position is not used.
            col = tbl.Column(nameFilter)
        End If
        UpdateColumn(col, rec)
        Return True
    End Function
    ''' <summary>
    ''' The column deleted is the one at rec.Position among those RecordSet lists for the view, after
    ''' its Name and Caption filters.
    ''' </summary>
    Private Function RecordDelete(ByRef arg1_ As Object) As Boolean
        Dim rec As RecordSetInfo = arg1_
        Dim t As New Table(m_auth)
        Dim tbl As TableInfo = t.GetRecord(InfoHelper.GetFilter("TableName", rec.View))

        Dim nameFilter As String = InfoHelper.GetFilter("Name", rec.View)
        Dim captionFilter As String = InfoHelper.GetFilter("Caption", rec.View)
        ' The Name and Caption tests mirror RecordSet's filters, so Position counts the same rows
        ' the user saw. A Position past the end makes ElementAt throw before anything is deleted.
        Dim col As ColumnInfo = tbl.Columns.Where(Function(c) Not (nameFilter <> "" And c.Name <> nameFilter) And Not (captionFilter = "<>DO NOT USE" And c.Caption = "DO NOT USE")).ElementAt(rec.Position)
        ' IndexOf maps the chosen column back to its index in the unfiltered array. In the A, B, C
        ' example, filtered Position 1 (C) becomes array index 2.
        InfoHelper.DeleteElementAt(Of ColumnInfo)(tbl.Columns, Array.IndexOf(tbl.Columns, col))
        Return True
    End Function
End Class
End Namespace
