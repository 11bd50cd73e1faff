' Builds a read-only virtual table that reports change-log history for another table, one row per
' grouped change with that table's column values alongside. HandleRequest dispatches to
' TableFetch, which defines the report's own schema, RecordInit, or RecordSet. RecordSet takes the
' target table name from the filter, fetches that table's definition and builds one pivot query
' over the change-log table. AddLogEntries then maps each result row onto report records by
' position. The column selection rule used in RecordSet must match the one in AddLogEntries, or
' values land under the wrong column.
Imports System.Collections.Generic
Imports Bravovo.Framework.DataLayer
Imports Bravovo.Framework.InfoLayer
Imports System.Data.SqlClient

Namespace Virtual.Tables

    Public Class ChangeLogReport
        Private m_auth As AuthInfo
        Private m_service As New WebService

        ''' <summary>
        ''' The same credentials go to the WebService, which later supplies the target table
        ''' definition and the transaction used to run the query.
        ''' </summary>
        Public Sub New(ByVal auth_ As AuthInfo)
            m_auth = auth_
            m_service.Auth = auth_
        End Sub

        ''' <summary>
        ''' Unknown method names return Nothing rather than raising an error.
        ''' </summary>
        Public Function HandleRequest(ByVal method_ As String, Optional ByRef arg1_ As Object = Nothing, Optional ByRef arg2_ As Object = Nothing, Optional ByRef arg3_ As Object = Nothing) As Object
            Select Case method_
                Case "TableFetch"
                    Return TableFetch()
                Case "RecordInit"
                    Return RecordInit()
                Case "RecordSet"
                    Return RecordSet(arg1_, arg2_)
                Case Else
                    Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' Defines the report's fixed fields, keyed on ChangeLogID. RecordSet also uses this
        ''' definition to resolve filters on these fields, and AddLogEntries adds the target's
        ''' columns to it.
        ''' </summary>
        Private Function TableFetch() As TableInfo
            Dim tbl As New TableInfo

            tbl.Name = "VT$ChangeLogReport"
            tbl.LicensePart = "00002"
            tbl.TableKeys.Add(New TableKeyInfo("ChangeLogID"))
            BuiltinHelper.AddIntegerField(tbl, "ChangeLogID", "Log ID")
            BuiltinHelper.AddTextField(tbl, "ChangeLogRecordID", "Record ID", Nothing)
            BuiltinHelper.AddDateField(tbl, "ChangeLogDate", "Date")
            BuiltinHelper.AddTimeField(tbl, "ChangeLogTime", "Time")
            BuiltinHelper.AddTextField(tbl, "ChangeLogAction", "Action", Nothing)
            BuiltinHelper.AddTextField(tbl, "ChangeLogUsername", "Username", Nothing)
            BuiltinHelper.AddTextField(tbl, "TableName", "Table Name", Nothing)

            Return tbl
        End Function

        Private Function RecordInit() As RecordSetInfo
            Return BuiltinHelper.RecordInit(TableFetch)
        End Function

        ''' <summary>
        ''' Returns an empty list when no TableName filter is set, because without it the target
        ''' table, and so the pivot columns, are unknown.
        ''' </summary>
        Private Function RecordSet(ByRef arg1_ As Object, ByRef arg2_ As Object) As Object
            Dim tableName_ As String = arg1_
            Dim lookupCols_ As ArrayList = arg2_
            Dim lookupFilter As String = InfoHelper.GetFilter("TableName", tableName_)
            Dim records As New List(Of RecordInfo)

            If lookupFilter = "" Then
                Return records
            End If

            ' Wildcards are removed so the filter value can be used as a plain table name.
            lookupFilter = lookupFilter.Replace("*", "")
            ' Result columns 0 to 5 are these six aggregates, in this order; AddLogEntries reads
            ' them by position.
            Dim sql As String = "SELECT MAX(ChangeLogRecordID), MAX(ChangeLogID), MAX(ChangeLogDate), MAX(ChangeLogTime), MAX(ChangeLogAction), MAX(ChangeLogUsername)"

            Dim table_ As TableInfo = m_service.TableFetch(lookupFilter, True)
            For Each col_ As ColumnInfo In table_.Columns
                ' An empty or missing lookup list means all columns; FlowFields, FlowFilters,
                ' Image and Blob columns never appear in the query.
                If lookupCols_ Is Nothing OrElse lookupCols_.Count <= 0 OrElse lookupCols_.Contains(col_.Name) Then
                    If col_.FlowField = "" And Not col_.FlowFilter And col_.Type <> "Image" And col_.Type <> "Blob" Then
                        ' Each column value falls back in order: the value pivoted from this
                        ' group, then an old value from a later change to the same record and
                        ' column, then the newest logged new value, then the current value in the
                        ' live table.
                        sql &= ",ISNULL(MAX(" & QuoteName(col_.FriendlyName) & "),"

                        sql &= "ISNULL((SELECT TOP(1) [Old Value] FROM [Xpress Change Log] WHERE([Log Date] > MAX(ChangeLogDate) AND [Column Name]=" & QuoteLiteral(col_.FriendlyName) & "  AND [Table Name]=" & QuoteLiteral(table_.FriendlyName) & " AND ChangeLogRecordID=[Record ID])),"

                        sql &= "ISNULL((SELECT TOP(1) [New Value] FROM [Xpress Change Log] WHERE([Column Name]=" & QuoteLiteral(col_.FriendlyName) & " AND [Table Name]=" & QuoteLiteral(table_.FriendlyName) & " AND ChangeLogRecordID=[Record ID]) ORDER BY [Log Date] DESC),"

                        ' The live row is matched by rebuilding the record ID text. For a table
                        ' "Item" with keys "No,Variant" this compares 'Item: '+CAST([No] AS
                        ' nvarchar)+CAST([Variant] AS nvarchar) with ChangeLogRecordID.
                        sql &= "(SELECT " & QuoteName(col_.FriendlyName) & " FROM " & QuoteName(table_.FriendlyName) & " WHERE(" & QuoteLiteral(table_.FriendlyName & ": ") & ConvertKeys(table_.TableKeys(0).Columns) & " = ChangeLogRecordID))))"

                        sql &= ")"
                    End If
                End If
            Next
            ' PIVOT turns each logged column name into its own column holding its new value. The
            ' date and time are also formatted as text (date style 10, time truncated to HH:MM) so
            ' the GROUP BY can combine entries.
            sql &= " FROM (SELECT ID AS ChangeLogID, [New Value],[Log Date] AS ChangeLogDate,[Log Time] AS ChangeLogTime,CONVERT(VARCHAR(10),[Log Date],10) AS ChangeLogDate2,CONVERT(VARCHAR(5),[Log Time], 108) AS ChangeLogTime2,[Table Name],[Column Name],Username AS ChangeLogUsername,Action AS ChangeLogAction,[Record ID] AS ChangeLogRecordID FROM [Xpress Change Log]) AS SourceTable PIVOT(MAX([New Value]) FOR [Column Name] IN ("
            Dim first_ As Boolean = True
            For Each col_ As ColumnInfo In table_.Columns
                If lookupCols_ Is Nothing OrElse lookupCols_.Count <= 0 OrElse lookupCols_.Contains(col_.Name) Then
                    If col_.FlowField = "" And Not col_.FlowFilter And col_.Type <> "Image" And col_.Type <> "Blob" Then
                        If first_ Then
                            sql &= QuoteName(col_.FriendlyName)
                        Else
                            sql &= "," & QuoteName(col_.FriendlyName)
                        End If
                        first_ = False
                    End If
                End If
            Next

            ' Filters on ChangeLog fields or TableName apply to the report's own fields. All other
            ' filters are treated as filters on the target table's columns.
            Dim fields As List(Of RecordFieldInfo) = InfoHelper.GetFilters(tableName_)
            Dim tableKeyFilters As New List(Of RecordFieldInfo)
            Dim tableFilterFilters As New List(Of RecordFieldInfo)
            For Each filter_ As RecordFieldInfo In fields
                If filter_.Name.StartsWith("ChangeLog") Or filter_.Name = "TableName" Then
                    tableFilterFilters.Add(filter_)
                Else
                    tableKeyFilters.Add(filter_)
                End If
            Next
            sql &= ")) AS PivotTable"

            Dim tableKeyFilterString As String = InfoHelper.GetSQLFilterString(tableKeyFilters, table_, False)
            Dim tableFilterFilterString As String = InfoHelper.GetSQLFilterString(tableFilterFilters, TableFetch, False)

            If tableKeyFilterString = "" Then
                tableKeyFilterString = tableFilterFilterString
            Else
                tableKeyFilterString = tableKeyFilterString & " AND " & tableFilterFilterString
            End If
            ' The SQL column is named [Table Name]. This is a text replace, so any other
            ' occurrence of TableName in the filter string changes as well.
            tableKeyFilterString = tableKeyFilterString.Replace("TableName", "Table Name")

            For Each col_ As ColumnInfo In table_.Columns
                If Not col_.FlowField <> "" And Not col_.FlowFilter Then
                    ' A bracketed target column in the filter is widened to fall back to the live
                    ' table value, so records with no logged change to that column can still
                    ' match.
                    tableKeyFilterString = tableKeyFilterString.Replace("[" & col_.FriendlyName & "]", "ISNULL(" & QuoteName(col_.FriendlyName) & ",(SELECT " & QuoteName(col_.FriendlyName) & " FROM " & QuoteName(table_.FriendlyName) & " WHERE(" & QuoteLiteral(table_.FriendlyName & ": ") & ConvertKeys(table_.TableKeys(0).Columns) & " = ChangeLogRecordID)))")
                End If
            Next
            If tableKeyFilterString <> "" Then
                sql &= " WHERE " & tableKeyFilterString
            End If

            ' Rows are grouped per record, user, action and minute. Several changes made in the
            ' same minute therefore form one report row, and the MAX aggregates pick one value
            ' from each group.
            sql &= " GROUP BY ChangeLogDate2,ChangeLogTime2,[Table Name],ChangeLogUsername,ChangeLogAction,ChangeLogRecordID"

            AddLogEntries(sql, m_service.GetTransaction, records, table_, lookupCols_)

            Return records
        End Function

        ''' <summary>
        ''' Reads the rows in the column order set by RecordSet. Fixed fields come from positions 0
        ''' to 5, and the target columns follow from position 6.
        ''' </summary>
        Private Sub AddLogEntries(ByVal sql As String, ByRef trans As Object, ByRef records As List(Of RecordInfo), ByVal table_ As TableInfo, ByVal lookupCols_ As ArrayList)
            Dim table As TableInfo = TableFetch()
            Dim dts As List(Of Object) = DataHelper.ExecuteSQL(trans, sql)

            For Each dr As Object In dts
                ' The record key is the group's highest log ID in dr(1), unique per row.
                Dim record As New RecordInfo("VT$ChangeLogReport: " & dr(1).ToString)
                record.NewRecord = False

                BuiltinHelper.AddValue(record, table, "ChangeLogRecordID", GetValue(dr(0)))
                BuiltinHelper.AddValue(record, table, "ChangeLogID", GetValue(dr(1)))
                BuiltinHelper.AddValue(record, table, "ChangeLogDate", GetValue(dr(2)))
                BuiltinHelper.AddValue(record, table, "ChangeLogTime", GetValue(dr(3)))
                BuiltinHelper.AddValue(record, table, "ChangeLogAction", GetValue(dr(4)))
                BuiltinHelper.AddValue(record, table, "ChangeLogUsername", GetValue(dr(5)))
                ' TableName is taken from the target definition, not from the query result.
                BuiltinHelper.AddValue(record, table, "TableName", table_.Name)

                Dim Counter As Integer = 6
                For Each col_ As ColumnInfo In table_.Columns
                    If lookupCols_ Is Nothing OrElse lookupCols_.Count <= 0 OrElse lookupCols_.Contains(col_.Name) Then
                        If col_.FlowField = "" And Not col_.FlowFilter And col_.Type <> "Image" And col_.Type <> "Blob" Then
                            ' A copy of the target column is added to the report definition so
                            ' AddValue can resolve that column name for this record.
                            Dim copy_ As New ColumnInfo
                            copy_.Copy(col_)

                            table.AddColumn(copy_)

                            ' Counter only advances for columns that passed the same tests as the
                            ' SELECT loop, which keeps dr(Counter) aligned with the query's
                            ' output.
                            BuiltinHelper.AddValue(record, table, col_.Name, GetValue(dr(Counter)))

                            Counter = Counter + 1
                        End If
                    End If
                Next
                records.Add(record)
            Next
        End Sub

        ''' <summary>
        ''' Turns database nulls into Nothing. Any other value is returned as it is.
        ''' </summary>
        Private Function GetValue(ByVal val_ As Object) As Object
            If IsDBNull(val_) Then
                GetValue = Nothing
            Else
                Return val_
            End If
        End Function

        ''' <summary>
        ''' Turns a comma-separated key list into a chain of nvarchar casts, each starting with "+",
        ''' so it can be appended straight after a quoted prefix. For example, "A,B" gives +CAST([A]
        ''' AS nvarchar)+CAST([B] AS nvarchar).
        ''' </summary>
        Private Function ConvertKeys(ByVal keys_ As String) As String
            Dim keys() As String = keys_.Split(","c)
            Dim newKeys As String = ""

            For Each key_ As String In keys
                newKeys &= "+CAST(" & QuoteName(key_) & " AS nvarchar)"
            Next

            Return newKeys
        End Function

        ''' <summary>
        ''' Wraps the name in brackets and doubles any closing bracket, so "a]b" becomes [a]]b].
        ''' </summary>
        Private Function QuoteName(ByVal name_ As String) As String
            Return "[" & name_.Replace("]", "]]") & "]"
        End Function

        ''' <summary>
        ''' Wraps the value in single quotes and doubles any embedded single quote, so O'Neil
        ''' becomes 'O''Neil'.
        ''' </summary>
        Private Function QuoteLiteral(ByVal value_ As String) As String
            Return "'" & value_.Replace("'", "''") & "'"
        End Function

    End Class

End Namespace
