' Serves a test table whose schema and rows are built in code rather than read from storage.
' Callers go through HandleRequest, which maps a method name to a private handler. TableFetch
' builds a new schema on each call, and RecordInit and RecordSet call it again to shape an empty
' record or two fixed sample rows. The insert, modify and delete handlers convert their argument
' and then report True.
Imports Bravovo.Framework.InfoLayer
Imports System.Data.SqlClient
Imports Bravovo.Framework.DataLayer

Namespace Virtual.Tables

  Public Class TestTable
    Private m_auth As AuthInfo
    ''' <summary>
    ''' Created with the instance; the constructor then gives it the same AuthInfo that m_auth
    ''' keeps.
    ''' </summary>
    Private m_service As WebService = New WebService

    Public Sub New(auth_ As AuthInfo)
      m_auth = auth_
      m_service.Auth = auth_
    End Sub

    ''' <summary>
    ''' A method name that matches no Case falls through and returns Nothing. The record handlers
    ''' receive arg1_ by reference.
    ''' </summary>
    Public Function HandleRequest(method_ As String, Optional ByRef arg1_ As Object = Nothing, Optional ByRef arg2_ As Object = Nothing, Optional ByRef arg3_ As Object = Nothing) As Object
      Select Case method_
        Case "TableFetch"
          Return TableFetch()
        Case "RecordInit"
          Return RecordInit()
        Case "RecordSet"
          Return RecordSet()
        Case "RecordInsert"
          Return RecordInsert(arg1_)
        Case "RecordModify"
          Return RecordModify(arg1_)
        Case "RecordDelete"
          Return RecordDelete(arg1_)
      End Select
      Return Nothing
    End Function

    ''' <summary>
    ''' Returns a new TableInfo on every call, so no caller shares or changes another caller's
    ''' schema. ID is the single key column.
    ''' </summary>
    Private Function TableFetch() As TableInfo
      Dim xTable As New TableInfo
      xTable.Name = "VT$TestTable"
      xTable.LicensePart = "00002"
      xTable.TableKeys.Add(New TableKeyInfo("ID"))
      BuiltinHelper.AddIntegerField(xTable, "ID", "ID")
      BuiltinHelper.AddCodeField(xTable, "Code", "Code")
      BuiltinHelper.AddTextField(xTable, "Description", "Description", Nothing)
      BuiltinHelper.AddDateField(xTable, "Date", "Date")
      BuiltinHelper.AddOptionField(xTable, "Option", "Option", "Option 1,Option 2")
      BuiltinHelper.AddBooleanField(xTable, "Boolean", "Boolean")
      BuiltinHelper.AddDecimalField(xTable, "Decimal", "Decimal", "5:5")
      BuiltinHelper.AddTimeField(xTable, "Time", "Time")
      BuiltinHelper.AddDateTimeField(xTable, "DateTime", "DateTime")
      ' AddTextField returns the ColumnInfo it added, which lets the lookup settings be set on
      ' that column.
      Dim oColumn As ColumnInfo = BuiltinHelper.AddTextField(xTable, "Lookup", "Lookup", Nothing)
      oColumn.LookupTable = "Xpress Object"
      oColumn.LookupField = "Name"
      oColumn.LookupFilters = "WHERE(Type=CONST(TABL))"
      oColumn.LookupColumns = "ID,Name"
      oColumn.LookupColumnCaptions = "ID,Name"
      oColumn.LookupAdvanced = "VP$ObjectDesigner"
      ' Unlike Lookup, this column stores the ID field of the lookup table and sets Name as the
      ' display field.
      Dim oColumn2 As ColumnInfo = BuiltinHelper.AddTextField(xTable, "Lookup2", "Lookup2", Nothing)
      oColumn2.LookupTable = "VT$LicensePartInfo"
      oColumn2.LookupField = "ID"
      oColumn2.LookupDisplayField = "Name"
      oColumn2.LookupColumns = "ID,Name"
      oColumn2.LookupColumnCaptions = "ID,Name"
      ' The sample rows put display text here ("Test Display") while Lookup2 itself is left empty.
      BuiltinHelper.AddTextField(xTable, "FF$Lookup2", "FF$Lookup2", Nothing)
      Return xTable
    End Function

    Private Function RecordInit() As RecordSetInfo
      ' Builds the initial record set from a fresh schema, so it always matches what TableFetch
      ' returns.
      Return BuiltinHelper.RecordInit(TableFetch())
    End Function

    ''' <summary>
    ''' Returns two fixed rows with IDs 1 and 2. Date, Time and DateTime are filled from the clock,
    ''' so those values change from one call to the next.
    ''' </summary>
    Private Function RecordSet() As List(Of RecordInfo)
      Dim xResult As New List(Of RecordInfo)
      Dim xTable As TableInfo = TableFetch()
      ' The record key is the table name plus the ID, for example "VT$TestTable: 1". NewRecord =
      ' False marks the row as existing.
      Dim xRecord As New RecordInfo("VT$TestTable: " & 1.ToString)
      xRecord.NewRecord = False
      BuiltinHelper.AddValue(xRecord, xTable, "ID", 1)
      BuiltinHelper.AddValue(xRecord, xTable, "Code", "Test")
      BuiltinHelper.AddValue(xRecord, xTable, "Description", "Test 2")
      BuiltinHelper.AddValue(xRecord, xTable, "Date", Today())
      BuiltinHelper.AddValue(xRecord, xTable, "Option", Nothing)
      BuiltinHelper.AddValue(xRecord, xTable, "Boolean", False)
      BuiltinHelper.AddValue(xRecord, xTable, "Decimal", 0)
      BuiltinHelper.AddValue(xRecord, xTable, "Time", Now())
      BuiltinHelper.AddValue(xRecord, xTable, "DateTime", Now())
      BuiltinHelper.AddValue(xRecord, xTable, "Lookup", "")
      BuiltinHelper.AddValue(xRecord, xTable, "Lookup2", "")
      BuiltinHelper.AddValue(xRecord, xTable, "FF$Lookup2", "Test Display")
      xResult.Add(xRecord)
      Dim xRecord2 As New RecordInfo("VT$TestTable: " & 2.ToString)
      xRecord2.NewRecord = False
      BuiltinHelper.AddValue(xRecord2, xTable, "ID", 2)
      BuiltinHelper.AddValue(xRecord2, xTable, "Code", "Test 2")
      BuiltinHelper.AddValue(xRecord2, xTable, "Description", "Test 3")
      BuiltinHelper.AddValue(xRecord2, xTable, "Date", Today())
      BuiltinHelper.AddValue(xRecord2, xTable, "Option", Nothing)
      BuiltinHelper.AddValue(xRecord2, xTable, "Boolean", False)
      BuiltinHelper.AddValue(xRecord2, xTable, "Decimal", 10)
      BuiltinHelper.AddValue(xRecord2, xTable, "Time", Now())
      BuiltinHelper.AddValue(xRecord2, xTable, "DateTime", Now())
      BuiltinHelper.AddValue(xRecord2, xTable, "Lookup", "")
      BuiltinHelper.AddValue(xRecord2, xTable, "Lookup2", "")
      BuiltinHelper.AddValue(xRecord2, xTable, "FF$Lookup2", "Test Display 2")
      xResult.Add(xRecord2)
      Return xResult
    End Function

    ''' <summary>
    ''' Converts arg1_ to RecordSetInfo and then returns True whatever the record holds.
    ''' RecordModify and RecordDelete do the same.
    ''' </summary>
    Private Function RecordInsert(ByRef arg1_ As Object) As Object
      Dim xRecord As RecordSetInfo = arg1_
      Return True
    End Function

    Private Function RecordModify(ByRef arg1_ As Object) As Object
      Dim xRecord As RecordSetInfo = arg1_
      Return True
    End Function

    Private Function RecordDelete(ByRef arg1_ As Object) As Object
      Dim xRecord As RecordSetInfo = arg1_
      Return True
    End Function

  End Class

End Namespace
