' Writes one change-log record for each tracked field when a record is inserted, deleted or
' modified. LogEvent is the entry point. It returns early unless the global mode flag is on and
' both the setup list and the field list are cached in the web session. It then asks EventExists
' whether the table tracks this action and whether all fields are tracked. FieldExists filters
' fields against the field list unless all fields are tracked, and InsertEvent writes each row,
' using ConvertValue to turn values into strings.
Option Strict Off
Option Explicit On

Imports Bravovo.Framework.InfoLayer
Imports Bravovo.Framework.DataLayer
Imports Bravovo.Framework.LoggingLayer

Public Class ChangeLogHelper
    Private Sub New()
        ' prevent instantiation of this class
    End Sub

    ''' <summary>
    ''' The action code is "INS", "DEL" or "MOD", and any other value logs nothing. Exceptions from
    ''' lookups or inserts are passed to the logger instead of reaching the caller.
    ''' </summary>
    Public Shared Sub LogEvent(ByRef service_ As WebService, ByVal type_ As String, ByRef rec_ As RecordSetInfo)
        Try
            If GlobalConstants.CHANGE_LOG_MODE = False Then Exit Sub

            If service_.WebSession(S_OBJECTS.CHANGELOGSETUP) Is Nothing Then Exit Sub
            If service_.WebSession(S_OBJECTS.CHANGELOGFIELDS) Is Nothing Then Exit Sub

            ' EventExists sets this through ByRef from the matching setup line's Track All Fields.
            ' When it is True, the field list is not consulted.
            Dim fAllFields As Boolean = False

            If EventExists(service_, rec_.Table, type_, fAllFields) = False Then Exit Sub

            If type_ = "INS" Then
                For Each f As RecordFieldInfo In rec_.Record.Fields
                    If fAllFields = False And FieldExists(service_, rec_.Table, f.Name) = False Then
                        Continue For
                    End If

                    InsertEvent(service_, rec_.Table, type_, f.Name, rec_.Record.RecID, f.Type, Nothing, f.Value)
                Next
            ElseIf type_ = "DEL" Then
                Dim transaction As System.Data.SqlClient.SqlTransaction
                Dim recData As RecordData
                Dim recFilter As String
                Dim table As TableInfo
                Dim storedRec As RecordSetInfo
                Dim storedRecords As List(Of RecordInfo)
                Dim storedRecord As RecordInfo

                ' For deletes, field values come from the stored row, not the incoming record. The
                ' row is found by a filter built from the incoming record, read through the
                ' service's current transaction.
                transaction = service_.GetTransaction
                recData = New RecordData(transaction, service_.GetLicense)

                table = service_.TableFetch(rec_.Table, True)

                recFilter = recData.GetRecFilter(rec_.Record, table)

                storedRec = New RecordSetInfo(rec_.Table)
                recData.Init(storedRec)

                storedRec.View = recFilter
                storedRecords = recData.FindSet(storedRec, table, Nothing, False)
                ' Only the first matching row is used. An empty result makes Item(0) throw, the
                ' outer handler logs it, and no entries are written.
                storedRecord = storedRecords.Item(0)

                For Each f As RecordFieldInfo In storedRecord.Fields
                    If fAllFields = False And FieldExists(service_, rec_.Table, f.Name) = False Then
                        Continue For
                    End If

                    ' The stored value is passed as both the old and the new value.
                    InsertEvent(service_, rec_.Table, type_, f.Name, rec_.Record.RecID, f.Type, f.Value, f.Value)
                Next
            ElseIf type_ = "MOD" Then
                For Each f As RecordFieldInfo In rec_.Record.Fields
                    If fAllFields = False And FieldExists(service_, rec_.Table, f.Name) = False Then
                        Continue For
                    End If

                    Try
                        ' The value from GetXValue is logged as the old value and compared against
                        ' the field's current value.
                        Dim oldValue_ As Object = rec_.GetXValue(f.Name)
                        Dim fQueueEvent As Boolean = False

                        ' A change is queued when exactly one side compares equal to Nothing, or
                        ' when neither does and Equals reports a difference. For example, 5
                        ' against 7 queues an entry and 5 against 5 does not. An exception here
                        ' skips only this field.
                        If f.Value = Nothing And oldValue_ <> Nothing Then
                            fQueueEvent = True
                        ElseIf f.Value <> Nothing And oldValue_ = Nothing Then
                            fQueueEvent = True
                        ElseIf f.Value.Equals(oldValue_) = False Then
                            fQueueEvent = True
                        End If

                        If fQueueEvent Then
                            InsertEvent(service_, rec_.Table, type_, f.Name, rec_.Record.RecID, f.Type, oldValue_, f.Value)
                        End If
                    Catch ex As Exception

                    End Try
                Next
            End If
        Catch ex As Exception
            LoggingHelper.LogException(ex, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Scans the cached setup lines for one whose table name matches, and returns whether it tracks
    ''' the given action. allFields_ is assigned on every matching line before its action check, so
    ''' with several lines for one table it holds the value from the last line examined.
    ''' </summary>
    Private Shared Function EventExists(ByRef service_ As WebService, ByVal table_ As String, ByVal type_ As String, ByRef allFields_ As Boolean) As Boolean
        Dim setupLines As List(Of RecordInfo)
        Dim setupLine As RecordInfo

        setupLines = service_.WebSession(S_OBJECTS.CHANGELOGSETUP)

        For Each setupLine In setupLines
            If setupLine.GetValue("Table Name") <> table_ Then Continue For

            allFields_ = CType(setupLine.GetValue("Track All Fields"), Boolean)
            If type_ = "INS" And setupLine.GetValue("Track Insert") = True Then Return True
            If type_ = "MOD" And setupLine.GetValue("Track Modify") = True Then Return True
            If type_ = "DEL" And setupLine.GetValue("Track Delete") = True Then Return True
        Next

        Return False
    End Function

    ''' <summary>
    ''' Returns True when any cached field line names both this table and this column.
    ''' </summary>
    Private Shared Function FieldExists(ByRef service_ As WebService, ByVal table_ As String, ByVal field_ As String) As Boolean
        Dim fieldLines As List(Of RecordInfo)
        Dim fieldLine As RecordInfo

        fieldLines = service_.WebSession(S_OBJECTS.CHANGELOGFIELDS)
        For Each fieldLine In fieldLines
            If fieldLine.GetValue("Table Name") <> table_ Or fieldLine.GetValue("Column Name") <> field_ Then Continue For
            Return True
        Next

        Return False
    End Function

    Private Shared Sub InsertEvent(ByRef service_ As WebService, ByVal table_ As String, ByVal type_ As String, ByVal field_ As String, ByVal recid_ As String, ByVal fieldType_ As String, ByVal old_ As Object, ByVal new_ As Object)
        Dim logRec As RecordSetInfo

        ' field_ may be Nothing, so the prefix check is guarded.
        If field_ IsNot Nothing Then
            If field_.StartsWith("FF$") Then    ' NOT LOGGING FAST FIELDS
                Exit Sub
            End If
        End If

        ' An insert never has an old value, so this skips inserts whose new value is Nothing.
        ' Deletes and modifies have no such check.
        If type_ = "INS" Then
            If old_ Is Nothing And new_ Is Nothing Then Exit Sub
        End If

        logRec = service_.RecordInit("Xpress Change Log", "")

        logRec.SetValue("Table Name", table_)
        logRec.SetValue("Column Name", field_)
        ' Log Date and Log Time each receive the current timestamp.
        logRec.SetValue("Log Date", Now)
        logRec.SetValue("Log Time", Now)
        logRec.SetValue("Action", type_)
        logRec.SetValue("Username", service_.Auth.Username)
        logRec.SetValue("Old Value", ConvertValue(fieldType_, old_))
        logRec.SetValue("New Value", ConvertValue(fieldType_, new_))
        logRec.SetValue("Record ID", recid_)

        service_.RecordInsert(logRec, False)
    End Sub

    ''' <summary>
    ''' An empty type returns the value as given, converted late-bound to String. Date, Time and
    ''' DateTime use fixed day-first, 12-hour formats, so 14:05:09 under Time becomes 02:05:09 PM.
    ''' Integer, Decimal, Boolean and unknown types use ToString.
    ''' </summary>
    Private Shared Function ConvertValue(ByVal fieldType_ As String, ByVal value_ As Object) As String
        If fieldType_ = "" Then
            Return value_
        End If

        If value_ Is Nothing Then Return Nothing

        If fieldType_ = "Integer" Then
            Return value_.ToString
        ElseIf fieldType_ = "Decimal" Then
            Return value_.ToString
        ElseIf fieldType_ = "Date" Then
            Return CDate(value_).ToString("dd/MM/yyyy")
        ElseIf fieldType_ = "Time" Then
            Return CDate(value_).ToString("hh:mm:ss tt")
        ElseIf fieldType_ = "DateTime" Then
            Return CDate(value_).ToString("dd/MM/yyyy hh:mm:ss tt")
        ElseIf fieldType_ = "Boolean" Then
            Return value_.ToString
        End If

        Return value_.ToString
    End Function
End Class
