''' <summary>
''' Builds T-SQL text for record sets described by RecordSetInfo and TableInfo, and runs it on one
''' SqlTransaction. Init lays out blank fields from column metadata. Insert, Modify, ModifyAll,
''' Delete and DeleteAll write the current record or a filtered set, and FindSet turns the record
''' set's View filter string into a SELECT whose rows come back as RecordInfo objects. The overloads
''' without a table argument fetch TableInfo through DataHelper.GetTable and pass it on. Modify and
''' Delete find the row by key values held in xRecord, the snapshot taken by Init or FindSet, so
''' xRecord must stay field-for-field aligned with Record. Between StartBatch and FinishBatch the
''' write methods queue their statements in a shared buffer instead of running them.
''' </summary>
Public Class RecordData
    ''' <summary>
    ''' Every command and reader in this class runs on this transaction; the constructor refuses
    ''' Nothing.
    ''' </summary>
    Private m_transaction As SqlClient.SqlTransaction
    ''' <summary>
    ''' Only ever handed on to DataHelper.GetTable when a one-argument overload resolves table
    ''' metadata.
    ''' </summary>
    Private m_license As Bravovo.Framework.InfoLayer.LicenseInfo
    ''' <summary>
    ''' When set through TraceMode, FindSet opens a trace before it starts and closes it in its
    ''' Finally block.
    ''' </summary>
    Private m_traceMode As Boolean = False
    ''' <summary>
    ''' While true, the write methods append their statement to m_batchSQL and return before
    ''' executing, refreshing or updating Count.
    ''' </summary>
    Private m_batchMode As Boolean = False
    ''' <summary>
    ''' Holds one queued statement per line; StartBatch creates it and FinishBatch sends its whole
    ''' text as a single command.
    ''' </summary>
    Private m_batchSQL As System.Text.StringBuilder

    ''' <summary>
    ''' The transaction is stored, not used here; without one the class cannot run anything, so
    ''' construction fails with the localized no-connection message.
    ''' </summary>
    Sub New(ByRef trans_ As SqlClient.SqlTransaction, license_ As Bravovo.Framework.InfoLayer.LicenseInfo)
        If trans_ Is Nothing Then
            Throw New Exception(Bravovo.Framework.InfoLayer.Globals.GlobalLanguage("ERR_DBNOCONNECTION"))
        End If

        m_transaction = trans_
        m_license = license_
    End Sub

    ''' <summary>
    ''' Each call makes a fresh builder, so statements queued after an earlier StartBatch and not
    ''' yet sent by FinishBatch are dropped.
    ''' </summary>
    Public Sub StartBatch()
        m_batchMode = True
        m_batchSQL = New Text.StringBuilder()

    End Sub

    ''' <summary>
    ''' The queued statements reach the server only here, as one ExecuteNonQuery on the stored
    ''' transaction; an empty buffer sends nothing.
    ''' </summary>
    Public Sub FinishBatch()
        m_batchMode = False

        If m_batchSQL.Length > 0 Then SqlHelper.ExecuteNonQuery(m_transaction, CommandType.Text, m_batchSQL.ToString())

    End Sub

    ''' <summary>
    ''' Unlike the other wrappers this one does not throw when no metadata is found; the
    ''' table-taking Init still resets rec_ and then returns False.
    ''' </summary>
    Public Function Init(ByRef rec_ As Bravovo.Framework.InfoLayer.RecordSetInfo) As Boolean
        Dim table As Bravovo.Framework.InfoLayer.TableInfo = Bravovo.Framework.DataLayer.DataHelper.GetTable(rec_.Table, m_license, m_transaction, False)

        Return Me.Init(rec_, table)
    End Function

    ''' <summary>
    ''' Forwards ignoreExisting_ only, so errors are logged and the record is refreshed after the
    ''' insert, which are the defaults of the full overload.
    ''' </summary>
    Public Sub Insert(ByRef rec_ As Bravovo.Framework.InfoLayer.RecordSetInfo, Optional ByRef cache_ As Collection = Nothing, Optional ignoreExisting_ As Boolean = False)
        Dim table As Bravovo.Framework.InfoLayer.TableInfo = Bravovo.Framework.DataLayer.DataHelper.GetTable(rec_.Table, m_license, m_transaction, False)

        ' Every wrapper below raises this localized error with the table name when GetTable finds
        ' no metadata, before any SQL is built.
        If table Is Nothing Then Throw New Exception(String.Format(Bravovo.Framework.InfoLayer.Globals.GlobalLanguage("ERR_NOTABLE"), rec_.Table))

        Me.Insert(rec_, table, ignoreExisting_)
    End Sub

    ''' <summary>
    ''' check_ is passed through; when True, unchanged fields are left out of the UPDATE.
    ''' </summary>
    Public Function Modify(ByRef rec_ As Bravovo.Framework.InfoLayer.RecordSetInfo, Optional check_ As Boolean = True) As Boolean
        Dim table As Bravovo.Framework.InfoLayer.TableInfo = Bravovo.Framework.DataLayer.DataHelper.GetTable(rec_.Table, m_license, m_transaction, False)

        If table Is Nothing Then Throw New Exception(String.Format(Bravovo.Framework.InfoLayer.Globals.GlobalLanguage("ERR_NOTABLE"), rec_.Table))

        Return Me.Modify(rec_, table, check_)
    End Function

    ''' <summary>
    ''' Sets one column to value_ on every row matched by rec_.View; see the table-taking overload.
    ''' </summary>
    Public Function ModifyAll(ByRef rec_ As Bravovo.Framework.InfoLayer.RecordSetInfo, column_ As String, value_ As Object, Optional ByRef cache_ As Collection = Nothing) As Boolean
        Dim table As Bravovo.Framework.InfoLayer.TableInfo = Bravovo.Framework.DataLayer.DataHelper.GetTable(rec_.Table, m_license, m_transaction, False)

        If table Is Nothing Then Throw New Exception(String.Format(Bravovo.Framework.InfoLayer.Globals.GlobalLanguage("ERR_NOTABLE"), rec_.Table))

        Return Me.ModifyAll(rec_, column_, value_, table)
    End Function

    ''' <summary>
    ''' Deletes the single row identified by the record's original key values.
    ''' </summary>
    Public Function Delete(ByRef rec_ As Bravovo.Framework.InfoLayer.RecordSetInfo, Optional ByRef cache_ As Collection = Nothing) As Boolean
        Dim table As Bravovo.Framework.InfoLayer.TableInfo = Bravovo.Framework.DataLayer.DataHelper.GetTable(rec_.Table, m_license, m_transaction, False)

        If table Is Nothing Then Throw New Exception(String.Format(Bravovo.Framework.InfoLayer.Globals.GlobalLanguage("ERR_NOTABLE"), rec_.Table))

        Return Me.Delete(rec_, table)
    End Function

    ''' <summary>
    ''' Deletes every row matched by the record set's filters, or the whole table when there are
    ''' none.
    ''' </summary>
    Public Function DeleteAll(ByRef rec_ As Bravovo.Framework.InfoLayer.RecordSetInfo, Optional ByRef cache_ As Collection = Nothing) As Boolean
        Dim table As Bravovo.Framework.InfoLayer.TableInfo = Bravovo.Framework.DataLayer.DataHelper.GetTable(rec_.Table, m_license, m_transaction, False)

        If table Is Nothing Then Throw New Exception(String.Format(Bravovo.Framework.InfoLayer.Globals.GlobalLanguage("ERR_NOTABLE"), rec_.Table))

        Return Me.DeleteAll(rec_, table)
    End Function

    ''' <summary>
    ''' Loads all selectable columns, not a count, and leaves the record set positioned on the first
    ''' row returned.
    ''' </summary>
    Public Function FindSet(ByRef rec_ As Bravovo.Framework.InfoLayer.RecordSetInfo) As List(Of Bravovo.Framework.InfoLayer.RecordInfo)
        Dim table As Bravovo.Framework.InfoLayer.TableInfo = Bravovo.Framework.DataLayer.DataHelper.GetTable(rec_.Table, m_license, m_transaction, False)

        If table Is Nothing Then Throw New Exception(String.Format(Bravovo.Framework.InfoLayer.Globals.GlobalLanguage("ERR_NOTABLE"), rec_.Table))

        Return Me.FindSet(rec_, table, Nothing, False)
    End Function

    ''' <summary>
    ''' Resets rec_ to an empty new record and builds its field lists from the column metadata.
    ''' Returns False when table_ is Nothing, in which case Record and xRecord keep empty field
    ''' lists. Record and xRecord get matching fields in the same order, which the index-based
    ''' lookups in Modify and Delete depend on.
    ''' </summary>
    Public Function Init(ByRef rec_ As Bravovo.Framework.InfoLayer.RecordSetInfo, table_ As Bravovo.Framework.InfoLayer.TableInfo) As Boolean

        ' Both records start as new records bound to the same table name; xRecord is the baseline
        ' that Modify compares against and that Delete reads keys from.
        rec_.Record = New Bravovo.Framework.InfoLayer.RecordInfo()
        rec_.Record.NewRecord = True
        rec_.Record.Table = rec_.Table
        rec_.xRecord = New Bravovo.Framework.InfoLayer.RecordInfo()
        rec_.xRecord.NewRecord = True
        rec_.xRecord.Table = rec_.Table
        ' Position, Count, View and Keys are cleared so no earlier query or key list carries over
        ' into the new record.
        rec_.Position = 0
        rec_.Blank = True
        rec_.Count = 0
        rec_.View = ""
        rec_.Keys = New List(Of String)

        If table_ IsNot Nothing Then

            ' Table-level hook code is stored as {event name, code} pairs in rec_.Functions,
            ' together with the per-column validation entries added below.
            If table_.InsertCode <> "" Then rec_.Functions.Add(New Object() {"Insert", table_.InsertCode})
            If table_.ModifyCode <> "" Then rec_.Functions.Add(New Object() {"Modify", table_.ModifyCode})
            If table_.DeleteCode <> "" Then rec_.Functions.Add(New Object() {"Delete", table_.DeleteCode})
            rec_.DelayInsert = table_.DelayInsert

            ' Fields are added in column order, one per column plus an optional display field, so
            ' a given index points at the same column in Record and in xRecord.
            For Each column As Bravovo.Framework.InfoLayer.ColumnInfo In table_.Columns
                Dim fieldInfo As New Bravovo.Framework.InfoLayer.RecordFieldInfo
                fieldInfo.Name = column.Name
                fieldInfo.Value = Nothing
                fieldInfo.Caption = column.Caption
                fieldInfo.Type = column.Type
                rec_.Record.Fields.Add(fieldInfo)
                ' xRecord receives its own RecordFieldInfo built from fieldInfo, so that later
                ' changes to a Record field can be detected by comparing against it.
                rec_.xRecord.Fields.Add(New Bravovo.Framework.InfoLayer.RecordFieldInfo(fieldInfo))

                ' Lookup columns get a second field named "FF$" plus the column name to hold the
                ' display value; FindSet selects that alias and ReaderToRecordInfo maps it back to
                ' this name.
                If column.LookupDisplayField <> "" Then
                    Dim fieldInfo2 As New Bravovo.Framework.InfoLayer.RecordFieldInfo
                    fieldInfo2.Name = "FF$" & column.Name
                    fieldInfo2.Value = Nothing
                    fieldInfo2.Caption = column.Caption
                    fieldInfo2.Type = column.Type
                    rec_.Record.Fields.Add(fieldInfo2)
                    rec_.xRecord.Fields.Add(New Bravovo.Framework.InfoLayer.RecordFieldInfo(fieldInfo2))
                End If

                ' Column validation code is keyed by the column name rather than by an event name.
                If column.ValidateCode <> "" Then rec_.Functions.Add(New Object() {column.Name, column.ValidateCode})

                ' Keys lists only the primary key columns the caller must fill in; identity keys
                ' are left out because the server generates them.
                If column.PrimaryKey And Not column.Identity Then rec_.Keys.Add(column.Name)
            Next

            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Builds an INSERT from the fields of rec_.Record that have a value. It leaves out columns
    ''' without metadata, calculated or flow columns, and identity keys. For an identity key it
    ''' appends SELECT scope_identity() and writes the generated value back. On success the record
    ''' is marked as existing and, by default, re-read. Duplicate key or index errors are either
    ''' ignored or turned into localized messages.
    ''' </summary>
    Public Sub Insert(Of T As Bravovo.Framework.InfoLayer.TableInfo)(ByRef rec_ As Bravovo.Framework.InfoLayer.RecordSetInfo, table_ As T, Optional ignoreExisting_ As Boolean = False, Optional ignoreError_ As Boolean = False, Optional refresh_ As Boolean = True)
        Dim sql As String = "INSERT INTO [" & rec_.FriendlyTableName & "] ("
        ' suffix is never filled in this method, so nothing is placed between the column list and
        ' VALUES.
        Dim suffix As String = ""
        Dim identity As Boolean = False

        Dim reader As SqlClient.SqlDataReader
        Try
            ' An empty field list means Init has not run or found no columns, and no useful INSERT
            ' can be built from it.
            If rec_.Record.Fields.Count <= 0 Then
                Throw New Exception(Bravovo.Framework.InfoLayer.Globals.GlobalLanguage("ERR_RECORDNOCOLS"))
            End If

            ' Only records created by Init are accepted; a loaded or already inserted record has
            ' NewRecord False and must go through Modify.
            If rec_.Record.NewRecord = False Then
                Throw New Exception(String.Format(Bravovo.Framework.InfoLayer.Globals.GlobalLanguage("ERR_RECORDNOTNEW"), Bravovo.Framework.InfoLayer.Globals.GlobalLanguage("S_INSERT")))
            End If

            Dim columns As String = ""
            Dim values As String = ""
            For Each field As Bravovo.Framework.InfoLayer.RecordFieldInfo In rec_.Record.Fields
                Dim skip As Boolean = False
                ' Fields with no metadata column, such as the "FF$" display fields, are marked to
                ' skip and never written.
                Dim column As Bravovo.Framework.InfoLayer.ColumnInfo = table_.Column(field.Name)
                If column Is Nothing Then
                    skip = True
                Else
                    ' Flow fields, formula columns and flow filter columns are not written on
                    ' insert.
                    If column.FlowField <> "" Or column.Formula <> "" Or column.FlowFilter = True Then
                        skip = True
                    End If

                    ' A non-identity key still equal to the value ConvertColumnInfoTypeToObject
                    ' gives for its column counts as unset, so the insert is refused rather than
                    ' writing that value as a key.
                    If column.PrimaryKey = True And field.Value = Bravovo.Framework.InfoLayer.InfoHelper.ConvertColumnInfoTypeToObject(column) And column.Identity = False Then
                        Throw New Exception(String.Format(Bravovo.Framework.InfoLayer.Globals.GlobalLanguage("ERR_RECORDINSERTPK"), rec_.Table))
                    End If

                    ' Leaving the identity key out lets the server assign it; the flag switches
                    ' execution to the reader path so the new value can be read back.
                    If column.Identity = True And column.PrimaryKey = True Then
                        skip = True
                        identity = True
                    End If

                    ' Options is set to an empty string so the Contains checks below work on
                    ' columns that have no options; the change stays on the shared ColumnInfo.
                    If column.Options Is Nothing Then column.Options = ""

                    ' The value is replaced in the record itself, so after the insert the field
                    ' holds the hashed or encrypted value. "nohash" selects EncryptString instead
                    ' of HashString.
                    If column.Encrypt Then
                        If column.Options.Contains("nohash") = False Then
                            field.Value = Bravovo.Framework.InfoLayer.SecurityHelper.HashString(field.Value)
                        Else
                            field.Value = Bravovo.Framework.InfoLayer.InfoHelper.EncryptString(field.Value, Nothing, Nothing)
                        End If
                    End If

                    ' A "timestamp" option always overwrites whatever the caller set with the
                    ' current local time.
                    If column.Options.Contains("timestamp") Then
                        field.Value = Now()
                    End If
                End If

                ' Nothing values and skipped fields are left out of both lists, so those columns
                ' get their database default. Because both lists are appended in this one branch
                ' they stay parallel.
                If Not (field.Value Is Nothing Or skip = True) Then
                    If columns = "" Then
                        columns = columns & "[" & field.FriendlyName & "]"
                    Else
                        columns = columns & ",[" & field.FriendlyName & "]"
                    End If

                    Dim skipsanitize As Boolean = False
                    ' column cannot be Nothing here, because a missing column sets skip and keeps
                    ' this branch from running.
                    If column.Options IsNot Nothing Then
                        skipsanitize = column.Options.Contains("skipsanitize")
                    End If

                    ' ConvertObjectToString renders each value as literal SQL text for the field's
                    ' type; the "skipsanitize" option is passed on to it.
                    If values = "" Then
                        values = values & Bravovo.Framework.InfoLayer.InfoHelper.ConvertObjectToString(field.Value, field.Type, skipsanitize)
                    Else
                        values = values & "," & Bravovo.Framework.InfoLayer.InfoHelper.ConvertObjectToString(field.Value, field.Type, skipsanitize)
                    End If
                End If
            Next
            ' For fields Code, Name and Id, with Name Nothing and Id an identity key, this
            ' produces "INSERT INTO [t] ([Code]) VALUES (<Code literal>);".
            sql = sql & columns & ")" & suffix & " VALUES (" & values & ");"

            ' Batched inserts return before execution, so NewRecord stays True, no identity value
            ' is read and no refresh happens.
            If m_batchMode = True Then
                m_batchSQL.AppendLine(sql)

                Return
            End If

            If identity = True Then
                If suffix = "" Then
                    ' scope_identity() returns the identity created in the same scope, which here
                    ' is the row just inserted.
                    sql = sql & " SELECT scope_identity();"
                End If

                reader = SqlHelper.ExecuteReader(m_transaction, CommandType.Text, sql)

                ' The reader is closed before SetValue and before the refresh below runs another
                ' command on the same transaction.
                If reader.HasRows = True Then
                    If reader.Read Then
                        Dim identityValue As Object = reader(0)

                        reader.Close()

                        ' The value goes to the first column that is both identity and primary
                        ' key, which is the column the skip logic above left out.
                        For Each column As Bravovo.Framework.InfoLayer.ColumnInfo In table_.Columns
                            If column.Identity = True And column.PrimaryKey = True Then
                                rec_.SetValue(column.Name, identityValue)
                                Exit For
                            End If
                        Next
                    End If
                End If
            Else
                SqlHelper.ExecuteNonQuery(m_transaction, CommandType.Text, sql)
            End If

            ' From here on Modify accepts the record and another Insert of it is refused.
            rec_.Record.NewRecord = False

            ' The refresh re-reads the row so server defaults, the identity value and computed
            ' fields show up in Record, and xRecord becomes the new baseline.
            If refresh_ = True Then Me.RefreshRecord(rec_, table_)

        Catch ex As Exception
            ' ignoreError_ only stops logging; the error is still handled and, unless ignored as a
            ' duplicate, thrown again below.
            If ignoreError_ = False Then
                LoggingLayer.LoggingHelper.LogException(ex, 5100)
            End If

            ' reader is assigned only on the identity path, so it is Nothing after a plain
            ' ExecuteNonQuery failure.
            If reader IsNot Nothing Then
                reader.Close()
            End If

            ' Duplicates are detected by searching the server message for the localized text under
            ' SYS_DUPLICATEKEY. With ignoreExisting_ the method returns quietly and the record
            ' stays marked as new.
            If ex.Message.Contains(Bravovo.Framework.InfoLayer.Globals.GlobalLanguage("SYS_DUPLICATEKEY")) Then
                If ignoreExisting_ = True Then
                    Return
                Else
                    Throw New Exception(String.Format(Bravovo.Framework.InfoLayer.Globals.GlobalLanguage("ERR_RECORDINSERT"), rec_.Table))
                End If
            End If

            ' Unique index violations are handled the same way, but report a uniqueness error
            ' rather than an insert error.
            If ex.Message.Contains(Bravovo.Framework.InfoLayer.Globals.GlobalLanguage("SYS_DUPLICATEINDEX")) Then
                If ignoreExisting_ = True Then
                    Return
                Else
                    Throw New Exception(String.Format(Bravovo.Framework.InfoLayer.Globals.GlobalLanguage("ERR_RECORDUNIQUE"), rec_.Table))
                End If
            End If

            ' Any other failure is thrown again as a new exception whose message is filtered
            ' through CheckError; the original exception is not attached.
            Throw New Exception(Bravovo.Framework.InfoLayer.InfoHelper.CheckError(ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Builds an UPDATE for rec_.Record. The WHERE clause matches every primary key against the
    ''' value stored in xRecord, so a changed key still finds the row it came from. The SET list
    ''' holds only fields that differ from xRecord, unless check_ is False. offset walks xRecord in
    ''' step with Record. Returns False when nothing needs writing and True once a statement has run
    ''' or been queued.
    ''' </summary>
    Public Function Modify(ByRef rec_ As Bravovo.Framework.InfoLayer.RecordSetInfo, table_ As Bravovo.Framework.InfoLayer.TableInfo, Optional check_ As Boolean = True, Optional refresh_ As Boolean = True) As Boolean
        Dim sql As String = "UPDATE [" & rec_.FriendlyTableName & "] SET "

        Try
            If rec_.Record.Fields.Count <= 0 Then
                Throw New Exception(Bravovo.Framework.InfoLayer.Globals.GlobalLanguage("ERR_RECORDNOCOLS"))
            End If

            ' Records that were never inserted cannot be updated; the localized message names the
            ' modify action.
            If rec_.Record.NewRecord Then
                Throw New Exception(String.Format(Bravovo.Framework.InfoLayer.Globals.GlobalLanguage("ERR_RECORDNOTNEW"), Bravovo.Framework.InfoLayer.Globals.GlobalLanguage("S_MODIFY")))
            End If

            Dim filters As String = ""
            Dim updates As String = ""
            ' offset must equal the position of the current field in Record, so every path through
            ' the loop adds one before moving on.
            Dim offset As Integer = 0

            For Each field As Bravovo.Framework.InfoLayer.RecordFieldInfo In rec_.Record.Fields
                Dim skip As Boolean = False
                Dim column As Bravovo.Framework.InfoLayer.ColumnInfo = table_.Column(field.Name)
                ' Fields without metadata, such as "FF$" display fields, take part in neither the
                ' filter nor the SET list.
                If column Is Nothing Then
                    offset = offset + 1

                    Continue For
                End If

                ' Key filters use the xRecord value when there is one. If the key column was
                ' edited to 20 from 10, the row is found by 10 and then set to 20 in the SET list
                ' below.
                If column.PrimaryKey = True Then
                    Dim xValue As Object = field.Value

                    If rec_.xRecord IsNot Nothing Then
                        xValue = rec_.xRecord.Fields(offset).Value
                    End If

                    Dim skipsanitize As Boolean = False
                    If column.Options IsNot Nothing Then
                        skipsanitize = column.Options.Contains("skipsanitize")
                    End If
                    If filters = "" Then
                        filters = filters & "([" & field.FriendlyName & "] = " & Bravovo.Framework.InfoLayer.InfoHelper.ConvertObjectToString(xValue, field.Type, skipsanitize) & ")"

                    Else
                        filters = filters & " AND ([" & field.FriendlyName & "] = " & Bravovo.Framework.InfoLayer.InfoHelper.ConvertObjectToString(xValue, field.Type, skipsanitize) & ")"
                    End If
                End If

                ' Flow fields, identity columns, formulas and flow filter columns are never
                ' written; non-identity keys go on and can be changed.
                If column.FlowField <> "" Or column.Identity = True Or column.Formula <> "" Or column.FlowFilter = True Then
                    offset = offset + 1

                    Continue For
                End If

                ' Equals compares against the baseline, so Qty 5 in both records counts as
                ' unchanged. A value present in only one of the two records counts as changed.
                If field.Value IsNot Nothing And rec_.xRecord IsNot Nothing Then
                    If field.Value.Equals(rec_.xRecord.Fields(offset).Value) Then
                        skip = True
                    End If
                End If

                ' Both values Nothing also counts as unchanged; AndAlso guards the xRecord index
                ' when there is no baseline.
                If rec_.xRecord IsNot Nothing AndAlso (field.Value Is Nothing And rec_.xRecord.Fields(offset).Value Is Nothing) Then skip = True
                ' Unchanged fields are dropped only when check_ is True, and Boolean fields are
                ' always written. With check_ False every writable field goes into SET.
                If skip = True And check_ = True And field.Type <> "Boolean" Then
                    offset = offset + 1

                    Continue For
                End If

                ' Only changed values are hashed or encrypted. An unchanged field, which already
                ' holds the stored form, is written back as it is when check_ is False.
                If column.Encrypt And skip = False Then
                    If column.Options Is Nothing Then column.Options = ""
                    If column.Options.Contains("nohash") = False Then
                        field.Value = Bravovo.Framework.InfoLayer.SecurityHelper.HashString(field.Value)
                    Else
                        field.Value = Bravovo.Framework.InfoLayer.InfoHelper.EncryptString(field.Value, Nothing, Nothing)
                    End If
                End If

                Dim skipsanitize2 As Boolean = False
                If column.Options IsNot Nothing Then
                    skipsanitize2 = column.Options.Contains("skipsanitize")
                End If
                If updates = "" Then
                    updates = updates & "[" & field.FriendlyName & "] = " & Bravovo.Framework.InfoLayer.InfoHelper.ConvertObjectToString(field.Value, field.Type, skipsanitize2)
                Else
                    updates = updates & ",[" & field.FriendlyName & "] = " & Bravovo.Framework.InfoLayer.InfoHelper.ConvertObjectToString(field.Value, field.Type, skipsanitize2)
                End If

                offset = offset + 1
            Next

            ' Without at least one primary key column the UPDATE could hit every row, so the
            ' localized no-keys error is raised instead.
            If filters = "" Then
                Throw New Exception(String.Format(Bravovo.Framework.InfoLayer.Globals.GlobalLanguage("ERR_DBNOKEYS"), rec_.Table))
            Else

                ' Nothing changed, so no statement is run; the record is still re-read so it
                ' matches the database, and False tells the caller nothing was written.
                If updates = "" Then
                    If refresh_ = True Then Me.RefreshRecord(rec_, table_)

                    Return False
                End If

                sql = sql & updates & " WHERE " & filters & ";"

                ' Batched updates return True before execution and without refreshing, so xRecord
                ' keeps the old baseline until the record is reloaded.
                If m_batchMode = True Then
                    m_batchSQL.AppendLine(sql)

                    Return True
                End If

                SqlHelper.ExecuteNonQuery(m_transaction, CommandType.Text, sql)

                ' The refresh replaces Record and xRecord with the row as stored, which makes the
                ' written values the baseline for the next Modify.
                If refresh_ = True Then Me.RefreshRecord(rec_, table_)

                Return True
            End If

        Catch ex As Exception
            ' Error handling matches Insert, except there is no option to ignore duplicates and
            ' the duplicate-key case reports a modify error.
            LoggingLayer.LoggingHelper.LogException(ex, 5101)
            If ex.Message.Contains(Bravovo.Framework.InfoLayer.Globals.GlobalLanguage("SYS_DUPLICATEKEY")) Then
                Throw New Exception(String.Format(Bravovo.Framework.InfoLayer.Globals.GlobalLanguage("ERR_RECORDMODIFY"), rec_.Table))
            End If

            If ex.Message.Contains(Bravovo.Framework.InfoLayer.Globals.GlobalLanguage("SYS_DUPLICATEINDEX")) Then
                Throw New Exception(String.Format(Bravovo.Framework.InfoLayer.Globals.GlobalLanguage("ERR_RECORDUNIQUE"), rec_.Table))
            End If

            Throw New Exception(Bravovo.Framework.InfoLayer.InfoHelper.CheckError(ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Writes one column on every row that the record set's View and group filters select.
    ''' GenerateWhereSQL builds the WHERE clause against the base table, because useView_ is False.
    ''' With no filters the whole table is updated. Returns True when the column is not writable,
    ''' without issuing any statement.
    ''' </summary>
    Public Function ModifyAll(ByRef rec_ As Bravovo.Framework.InfoLayer.RecordSetInfo, column_ As String, value_ As Object, table_ As Bravovo.Framework.InfoLayer.TableInfo) As Boolean
        Dim sql As String = "UPDATE [" & rec_.FriendlyTableName & "] SET "

        Try
            If rec_.Record.Fields.Count <= 0 Then
                Throw New Exception(Bravovo.Framework.InfoLayer.Globals.GlobalLanguage("ERR_RECORDNOCOLS"))
            End If

            Dim flowFilters As New Collection
            ' Flow filter subqueries collected in flowFilters are already substituted into the
            ' returned text by GenerateWhereSQL; this method does not read the collection.
            Dim filters As String = GenerateWhereSQL(rec_, table_, flowFilters, False)

            ' column_ must be a metadata column name; the flag checks below assume the lookup
            ' finds one.
            Dim column As Bravovo.Framework.InfoLayer.ColumnInfo = table_.Column(column_)
            If column.FlowField <> "" Or column.Identity = True Or column.Formula <> "" Or column.FlowFilter = True Then
                Return True
            End If

            ' The value is hashed or encrypted once, so every matched row gets the same stored
            ' form.
            If column.Encrypt Then
                If column.Options Is Nothing Then column.Options = ""
                If column.Options.Contains("nohash") = False Then
                    value_ = Bravovo.Framework.InfoLayer.SecurityHelper.HashString(value_)
                Else
                    value_ = Bravovo.Framework.InfoLayer.InfoHelper.EncryptString(value_, Nothing, Nothing)
                End If
            End If

            Dim skipsanitize As Boolean = False
            If column.Options IsNot Nothing Then
                skipsanitize = column.Options.Contains("skipsanitize")
            End If
            sql = sql & "[" & column.FriendlyName & "] = " & Bravovo.Framework.InfoLayer.InfoHelper.ConvertObjectToString(value_, column.Type, skipsanitize)
            ' An empty filter string leaves off the WHERE clause, so every row in the table is
            ' updated.
            If filters <> "" Then
                sql = sql & " WHERE " & filters
            End If
            sql = sql & ";"

            ' Batched statements return before execution, like the other write methods.
            If m_batchMode = True Then
                m_batchSQL.AppendLine(sql)

                Return True
            End If

            SqlHelper.ExecuteNonQuery(m_transaction, CommandType.Text, sql)

            Return True

        Catch ex As Exception
            LoggingLayer.LoggingHelper.LogException(ex, 5101)
            If ex.Message.Contains(Bravovo.Framework.InfoLayer.Globals.GlobalLanguage("SYS_DUPLICATEKEY")) Then
                Throw New Exception(String.Format(Bravovo.Framework.InfoLayer.Globals.GlobalLanguage("ERR_RECORDMODIFY"), rec_.Table))
            End If

            If ex.Message.Contains(Bravovo.Framework.InfoLayer.Globals.GlobalLanguage("SYS_DUPLICATEINDEX")) Then
                Throw New Exception(String.Format(Bravovo.Framework.InfoLayer.Globals.GlobalLanguage("ERR_RECORDUNIQUE"), rec_.Table))
            End If

            Throw New Exception(Bravovo.Framework.InfoLayer.InfoHelper.CheckError(ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Deletes the one row whose primary key values equal those held at the same field positions in
    ''' xRecord. Record itself is left in place and only Count is reduced.
    ''' </summary>
    Public Function Delete(Of T As Bravovo.Framework.InfoLayer.TableInfo)(ByRef rec_ As Bravovo.Framework.InfoLayer.RecordSetInfo, table_ As T) As Boolean
        Dim sql As String = "DELETE FROM [" & rec_.FriendlyTableName & "] WHERE "

        Try
            If rec_.Record.Fields.Count <= 0 Then
                Throw New Exception(Bravovo.Framework.InfoLayer.Globals.GlobalLanguage("ERR_RECORDNOCOLS"))
            End If

            Dim filters As String = ""
            Dim offset As Integer = 0

            ' For each field the inner loop looks for a primary key column with the same name;
            ' offset counts fields so that it indexes the matching xRecord entry.
            For Each field As Bravovo.Framework.InfoLayer.RecordFieldInfo In rec_.Record.Fields
                For Each column As Bravovo.Framework.InfoLayer.ColumnInfo In table_.Columns
                    If column.Name = field.Name And column.PrimaryKey = True Then

                        Dim skipsanitize As Boolean = False
                        If column.Options IsNot Nothing Then
                            skipsanitize = column.Options.Contains("skipsanitize")
                        End If
                        If filters = "" Then
                            ' The key comes from xRecord, so edits to the key in Record since
                            ' loading do not change which row is deleted.
                            filters = filters & "([" & field.FriendlyName & "] = " & Bravovo.Framework.InfoLayer.InfoHelper.ConvertObjectToString(rec_.xRecord.Fields(offset).Value, field.Type, skipsanitize) & ")"
                        Else
                            filters = filters & " AND ([" & field.FriendlyName & "] = " & Bravovo.Framework.InfoLayer.InfoHelper.ConvertObjectToString(rec_.xRecord.Fields(offset).Value, field.Type, skipsanitize) & ")"
                        End If

                        Exit For
                    End If
                Next

                offset = offset + 1
            Next

            ' With no key columns the DELETE would empty the table, so the localized no-keys error
            ' is raised instead.
            If filters = "" Then
                Throw New Exception(String.Format(Bravovo.Framework.InfoLayer.Globals.GlobalLanguage("ERR_DBNOKEYS"), rec_.Table))
            Else
                sql = sql & filters & ";"

                If m_batchMode = True Then
                    m_batchSQL.AppendLine(sql)

                    Return True
                End If

                SqlHelper.ExecuteNonQuery(m_transaction, CommandType.Text, sql)

                ' Only the count kept on the record set changes; Record and Position keep pointing
                ' at the deleted data.
                rec_.Count -= 1

                Return True
            End If

        Catch ex As Exception
            LoggingLayer.LoggingHelper.LogException(ex, 5102)
            Throw New Exception(Bravovo.Framework.InfoLayer.InfoHelper.CheckError(ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Deletes every row selected by the View and group filters, built against the base table.
    ''' Without filters the statement has no WHERE clause and empties the table. Count is set to
    ''' zero after it runs.
    ''' </summary>
    Public Function DeleteAll(Of T As Bravovo.Framework.InfoLayer.TableInfo)(ByRef rec_ As Bravovo.Framework.InfoLayer.RecordSetInfo, table_ As T) As Boolean
        Dim sql As String = "DELETE FROM [" & rec_.FriendlyTableName & "]"

        Try
            Dim flowFilters As New Collection
            Dim filters As String = GenerateWhereSQL(rec_, table_, flowFilters, False)
            If filters <> "" Then
                sql = sql & " WHERE " & filters
            End If
            sql = sql & ";"

            If m_batchMode = True Then
                m_batchSQL.AppendLine(sql)

                Return True
            End If

            SqlHelper.ExecuteNonQuery(m_transaction, CommandType.Text, sql)

            rec_.Count = 0

            Return True

        Catch ex As Exception
            LoggingLayer.LoggingHelper.LogException(ex, 5103)
            Throw New Exception(Bravovo.Framework.InfoLayer.InfoHelper.CheckError(ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Builds a SELECT from the table metadata and rec_.View. It selects plain columns, lookup
    ''' display values and flow field expressions, and reads from the database view "View$" plus the
    ''' table name when flow data is needed. A SORTING/ORDER clause becomes ORDER BY, and offset and
    ''' fetch follow it. Each row becomes a RecordInfo, and the record set ends up on the first row
    ''' with xRecord as its baseline. With count_ True it selects COUNT(*), stores the number in
    ''' rec_.Count and returns an empty list.
    ''' </summary>
    Public Function FindSet(ByRef rec_ As Bravovo.Framework.InfoLayer.RecordSetInfo, table_ As Bravovo.Framework.InfoLayer.TableInfo, Optional lookupCols_ As ArrayList = Nothing, Optional count_ As Boolean = False) As List(Of Bravovo.Framework.InfoLayer.RecordInfo)
        Dim reader As SqlClient.SqlDataReader
        Dim lowLevelOrder() As String

        If m_traceMode = True Then Bravovo.Framework.InfoLayer.TraceHelper.StartTrace(String.Format("FindSet - {0} - {1}", rec_.Table, rec_.View), "DataLayer")

        Try
            Dim flowView As Boolean = True
            ' "NOVIEW" anywhere in the view string turns off both the flow columns and the "View$"
            ' source.
            If rec_.View.Contains("NOVIEW") = True Then flowView = False

            Dim flowFilters As New Collection
            ' The call may change rec_.View by merging group filters into it, and fills
            ' flowFilters with subqueries keyed by "FF$" plus the friendly column name.
            Dim filters As String = GenerateWhereSQL(rec_, table_, flowFilters)

            Dim columns As String = ""
            Dim sql As String

            Dim prefix As String
            Dim suffix As String

            If count_ = False Then
                For Each column As Bravovo.Framework.InfoLayer.ColumnInfo In table_.Columns
                    ' A non-empty lookupCols_ limits the SELECT to the named columns.
                    If lookupCols_ IsNot Nothing AndAlso lookupCols_.Count > 0 AndAlso lookupCols_.Contains(column.Name) = False Then Continue For
                    ' Calculated columns are loaded only when their name is listed in
                    ' rec_.CalculatedFields.
                    If column.Calculated = True And rec_.CalculatedFields.Contains(column.Name) = False Then Continue For
                    ' Flow filter columns exist only to parameterize flow fields, so they are
                    ' never selected; ReaderToRecordInfo adds them as empty fields.
                    If column.FlowFilter = True Then Continue For
                    If column.FlowField <> "" And flowView = False Then Continue For
                    ' That table's "Linked" column is skipped here because GetExtraSQL appends it
                    ' as a computed count below.
                    If table_.Name = Bravovo.Framework.InfoLayer.InfoHelper.FriendifyName("Xpress Object") And column.Name = "Linked" Then Continue For

                    ' A flow field whose filter subquery was built by GenerateWhereSQL is selected
                    ' as that expression under the alias [FF$name].
                    If column.FlowField <> "" And flowFilters.Contains("FF$" & column.FriendlyName) = True Then
                        If columns = "" Then
                            columns = columns & flowFilters.Item("FF$" & column.FriendlyName) & " AS [FF$" & column.FriendlyName & "]"
                        Else
                            columns = columns & "," & flowFilters.Item("FF$" & column.FriendlyName) & " AS [FF$" & column.FriendlyName & "]"
                        End If
                    Else
                        Dim prefix2 As String = ""
                        ' Other flow fields are read from the view's "FF$" column. Definitions
                        ' starting with "function" have no such column and are added empty by
                        ' ReaderToRecordInfo.
                        If column.FlowField <> "" Then
                            If column.FlowField.StartsWith("function") Then
                                'DO NOT USE FF$ IF PERFORMING DATABASE FUNCTION
                                Continue For
                            End If

                            prefix2 = "FF$"
                        End If

                        If columns = "" Then
                            columns = "[" & prefix2 & column.FriendlyName & "]"
                        Else
                            columns = columns & ",[" & prefix2 & column.FriendlyName & "]"
                        End If

                        ' A lookup column also brings in the view's [FF$name] display column, but
                        ' only when view mode is on.
                        If column.LookupDisplayField <> "" And flowView = True Then
                            columns = columns & ",[FF$" & column.FriendlyName & "]"
                        End If
                    End If
                Next
                columns = columns & GetExtraSQL(rec_.FriendlyTableName, columns)
                ' DISTINCT and TOP taken from the View string go in front of the column list.
                columns = Bravovo.Framework.InfoLayer.InfoHelper.GetDistinct(rec_.View) & Bravovo.Framework.InfoLayer.InfoHelper.GetTop(rec_.View) & columns
            Else
                columns = "COUNT(*)"
            End If

            ' When no column, filter or view text mentions "FF$" or "View$", the base table is
            ' queried instead of the view.
            If columns.Contains("FF$") = False And filters.Contains("FF$") = False And rec_.View.Contains("FF$") = False And filters.Contains("View$") = False Then flowView = False

            prefix = ""
            ' The "View$" prefix is used only when the table reports a view and flow data is
            ' needed.
            If table_.HasView() = True And flowView = True Then prefix = "View$"

            suffix = ""
            ' Options is set to an empty string so the Contains check is safe; the new value stays
            ' on table_.
            table_.Options = Bravovo.Framework.InfoLayer.InfoHelper.DefaultValue(table_.Options, "")
            ' The table's "nolock" option takes precedence over any lock hint in the View string.
            If table_.Options.Contains("nolock") Then
                suffix = " WITH (NOLOCK)"
            Else
                If Bravovo.Framework.InfoLayer.InfoHelper.GetRecordLock(rec_.View) <> "" Then
                    suffix = Bravovo.Framework.InfoLayer.InfoHelper.GetRecordLock(rec_.View)
                End If
            End If

            sql = "SELECT " & columns & " FROM [" & prefix & rec_.FriendlyTableName & "]" & suffix
            If filters <> "" Then
                If flowView = False Then
                    ' The filters may refer to columns through the view name; reading from the
                    ' base table needs those references pointed at the table itself.
                    filters = filters.Replace("[View$" & rec_.FriendlyTableName & "]", "[" & rec_.FriendlyTableName & "]")
                End If

                sql = sql & " WHERE " & filters
            End If
            ' suffix now holds the sorting text from the View string, for example
            ' "SORTING(Code,Date)".
            suffix = Bravovo.Framework.InfoLayer.InfoHelper.GetSorting(rec_.View)
            Dim offset As Object = Bravovo.Framework.InfoLayer.InfoHelper.GetOffset(rec_.View)

            ' SQL Server only accepts OFFSET after an ORDER BY, so when paging is asked for
            ' without sorting, the columns of the first table key are used.
            If suffix = "" And count_ = False And (table_?.TableKeys?.Count > 0) And offset <> "" Then
                suffix = "SORTING(" & table_.TableKeys(0).Columns & ")"
            End If

            If suffix <> "" And count_ = False Then
                Try
                    Dim order As String = ""
                    Dim direction As String = " ASC"

                    ' A lone "Descending" in the ORDER clause applies DESC to every column. A
                    ' comma list sets each column separately: "Ascending,Descending" becomes "
                    ' ASC, DESC" and is split into {" ASC", " DESC"}.
                    If suffix.Contains("ORDER") Then
                        Dim orderMatches As Text.RegularExpressions.MatchCollection = New Text.RegularExpressions.Regex("ORDER\s*\((.*?)\)", Text.RegularExpressions.RegexOptions.IgnoreCase).Matches(suffix)

                        If orderMatches.Count > 0 Then
                            Dim direct As String = orderMatches.Item(0).Groups(1).Value
                            If direct = "Descending" Then
                                direction = " DESC"
                            ElseIf direct.Contains(",") = True Then
                                Dim replaceString As String = direct.Replace("Ascending", " ASC")
                                replaceString = replaceString.Replace("Descending", " DESC")
                                Dim values() As String = replaceString.Split(",")
                                lowLevelOrder = values
                            End If
                        End If
                    End If

                    ' Only the text between the first "(" and the first ")" is kept, so
                    ' "SORTING(Code,Date)" becomes "Code,Date".
                    suffix = suffix.Substring(suffix.IndexOf("(") + 1)
                    suffix = suffix.Substring(0, suffix.IndexOf(")"))

                    ' Directions are matched to columns by position, so the two lists must be the
                    ' same length.
                    If lowLevelOrder IsNot Nothing AndAlso lowLevelOrder.Length <> suffix.Split(",").Length Then
                        Throw New Exception("ORDER count must match SORTING column count")
                    End If

                    Dim counter As Integer = 0
                    ' For "Code,Date" with directions {" ASC", " DESC"} this builds "[Code]
                    ' ASC,[Date] DESC", with each column name passed through FriendifyName first.
                    For Each col As String In suffix.Split(",")
                        col = Bravovo.Framework.InfoLayer.InfoHelper.FriendifyName(col)

                        If lowLevelOrder IsNot Nothing Then
                            If order = "" Then
                                order = "[" & col & "]" & lowLevelOrder(counter)
                            Else
                                order = order & ",[" & col & "]" & lowLevelOrder(counter)
                            End If

                            counter = counter + 1
                        Else
                            If order = "" Then
                                order = "[" & col & "]" & direction
                            Else
                                order = order & ",[" & col & "]" & direction
                            End If
                        End If
                    Next

                    sql = sql & " ORDER BY " & order
                Catch ex1 As Exception
                    Throw ex1

                End Try
            End If

            ' The offset and fetch text from the View string go after ORDER BY, which is where
            ' T-SQL requires them.
            sql = sql & offset & Bravovo.Framework.InfoLayer.InfoHelper.GetFetch(rec_.View)

            Try
                LoggingLayer.LoggingHelper.LogDebug("Executing SQL: " & sql, 0)

                reader = SqlHelper.ExecuteReader(m_transaction, CommandType.Text, sql)

                Dim returnSet As New List(Of Bravovo.Framework.InfoLayer.RecordInfo)

                ' Count is set back to zero and then counts the rows actually read, or takes the
                ' COUNT(*) value.
                rec_.Count = 0
                If reader.HasRows = True Then
                    If count_ = False Then
                        While reader.Read()
                            rec_.Count += 1

                            returnSet.Add(Me.ReaderToRecordInfo(reader, table_, lookupCols_))
                        End While
                    Else
                        Try
                            If reader.Read Then
                                ' A count that cannot be read is logged and treated as zero
                                ' instead of failing the query.
                                rec_.Count = reader.Item(0)
                            End If
                        Catch countEx As Exception
                            LoggingLayer.LoggingHelper.LogException(countEx, 0)
                            rec_.Count = 0
                        End Try
                    End If
                End If

                ' The record set is always repositioned. With no rows, or in count mode, Record
                ' and xRecord are Nothing and Blank is True; otherwise Record is the first row and
                ' xRecord a new RecordInfo built from it as the baseline.
                rec_.Blank = True
                rec_.Position = 0
                rec_.Record = Nothing
                rec_.xRecord = Nothing

                If returnSet.Count > 0 And count_ = False Then
                    rec_.Blank = False
                    rec_.Record = returnSet(0)
                    rec_.xRecord = New Bravovo.Framework.InfoLayer.RecordInfo(rec_.Record)
                End If

                ' The reader must be closed before the transaction is checked and before the
                ' caller runs further commands on it.
                reader.Close()

                Try
                    ' Reading IsolationLevel fails when the transaction is no longer usable. In
                    ' that case the error is reported as a bad filter, since the query just run
                    ' was built from the filters.
                    Dim iso As System.Data.IsolationLevel = m_transaction.IsolationLevel
                Catch ex As Exception
                    If ex.Message.Contains("no longer usable") = True Then
                        Throw New Exception("You have used an invalid filter. Please check your filters and try again")
                    End If
                End Try

                Return returnSet
            Catch ex As Exception
                LoggingLayer.LoggingHelper.LogException(ex, 5104)
                If reader IsNot Nothing Then
                    reader.Close()
                End If
                ' Errors inside the query are logged with code 5104, the reader is closed, and the
                ' error is thrown again through CheckError; the outer handler logs it once more.
                Throw New Exception(Bravovo.Framework.InfoLayer.InfoHelper.CheckError(ex.Message))
            End Try

        Catch ex As Exception
            LoggingLayer.LoggingHelper.LogException(ex, 0)
            Throw ex
        Finally
            ' The trace is stopped on every exit path, successful or not.
            If m_traceMode = True Then Bravovo.Framework.InfoLayer.TraceHelper.StopTrace()

        End Try
    End Function

    ''' <summary>
    ''' Turns the current reader row into a RecordInfo. An "FF$" prefix is removed to find the
    ''' metadata column by friendly name, and the field is then renamed to the column name, keeping
    ''' "FF$" only for lookup display values. RecID is built from the values of the first table
    ''' key's columns, such as "Item: 1001" or "Item: A, 2" for a two-column key. Values are
    ''' normalized by column type, and flow columns that were not selected are added as empty
    ''' fields.
    ''' </summary>
    Private Function ReaderToRecordInfo(reader_ As SqlClient.SqlDataReader, table_ As Bravovo.Framework.InfoLayer.TableInfo, Optional lookupCols_ As ArrayList = Nothing) As Bravovo.Framework.InfoLayer.RecordInfo
        Dim returnInfo As New Bravovo.Framework.InfoLayer.RecordInfo
        returnInfo.Table = table_.Name

        For counter As Integer = 0 To reader_.FieldCount - 1
            Dim field As New Bravovo.Framework.InfoLayer.RecordFieldInfo
            field.Name = reader_.GetName(counter)
            field.Value = reader_.GetValue(counter)
            ' Database NULL becomes Nothing, so the Nothing checks in Modify and Insert see
            ' missing values.
            If IsDBNull(field.Value) Then field.Value = Nothing

            Dim flowField As Boolean = field.Name.StartsWith("FF$")
            field.Name = field.Name.Replace("FF$", "")

            For Each column As Bravovo.Framework.InfoLayer.ColumnInfo In table_.Columns
                If column.FriendlyName = field.Name Then
                    ' Only real columns listed in the first table key add to RecID; display values
                    ' with the same name are excluded by the flowField check.
                    If Bravovo.Framework.InfoLayer.InfoHelper.TextIn(table_.TableKeys.Item(0).Columns, field.Name, ",", False) = True And flowField = False Then
                        Dim recID As String = "NULL"
                        If field.Value IsNot Nothing Then
                            recID = field.Value.ToString()

                            ' Date and time keys use Ticks, so RecID does not depend on how the
                            ' culture formats dates.
                            If column.Type = "Date" Or column.Type = "Time" Or column.Type = "DateTime" Then
                                recID = CType(field.Value, Date).Ticks.ToString()
                            End If
                        End If

                        If returnInfo.RecID = "" Then
                            returnInfo.RecID = table_.Name & ": " & recID
                        Else
                            returnInfo.RecID = returnInfo.RecID & ", " & recID
                        End If
                    End If

                    ' A plain flow field keeps the bare column name, so it looks like an ordinary
                    ' field; only lookup display values keep the "FF$" name that Init created.
                    If flowField = True And column.LookupDisplayField <> "" Then
                        field.Name = "FF$" & column.Name
                    Else
                        field.Name = column.Name
                    End If

                    field.Caption = column.Caption
                    field.Type = column.Type

                    ' Code values are upper-cased, but their lookup display text is left as
                    ' stored.
                    If column.Type = "Code" And field.Value IsNot Nothing And Not field.Name.StartsWith("FF$") Then
                        field.Value = field.Value.ToString.ToUpper
                    ElseIf column.Type = "Blob" Or column.Type = "BigBlob" Or column.Type = "Image" Then
                        If field.Value IsNot Nothing Then
                            field.Value = Convert.ToBase64String(field.Value)
                        End If
                    End If

                    ' Time values keep only hours, minutes and seconds, on the date 1 January
                    ' 1900; fractions of a second are dropped.
                    If field.Type = "Time" And field.Value IsNot Nothing Then
                        Dim tempTime As Date = CType(field.Value, Date)
                        field.Value = New Date(1900, 1, 1, tempTime.Hour, tempTime.Minute, tempTime.Second)
                    End If

                    ' A NULL Boolean reads as False, so Boolean fields never hold Nothing.
                    If field.Type = "Boolean" And field.Value Is Nothing Then
                        field.Value = False
                    End If

                    Exit For
                End If
            Next
            ' A reader column with no matching metadata, such as the computed Linked count, is
            ' still added under its reader name without caption or type.
            returnInfo.Fields.Add(field)
        Next

        ' Function flow fields and flow filter columns are never selected, so empty fields are
        ' added to give the record its full set of columns; the lookupCols_ limit applies here
        ' too.
        For Each column As Bravovo.Framework.InfoLayer.ColumnInfo In table_.Columns
            If lookupCols_ IsNot Nothing AndAlso lookupCols_.Count > 0 AndAlso lookupCols_.Contains(column.Name) = False Then Continue For
            If column.FlowField <> "" And column.FlowField.StartsWith("function") = True Then
                Dim newField As New Bravovo.Framework.InfoLayer.RecordFieldInfo(column.Name, column.Type, Nothing, column.Caption, False)
                returnInfo.Fields.Add(newField)
            End If
            If column.FlowFilter = True Then
                Dim newField As New Bravovo.Framework.InfoLayer.RecordFieldInfo(column.Name, column.Type, Nothing, column.Caption, False)
                returnInfo.Fields.Add(newField)
            End If
        Next

        ' Rows read from the database are existing records, so Modify and Delete accept them and
        ' Insert refuses them.
        returnInfo.NewRecord = False

        Return returnInfo
    End Function

    ''' <summary>
    ''' Produces a filter in the View syntax from the primary key values of rec_, for example
    ''' "WHERE(No.=CONST(10), Line=CONST(2))". Parentheses in values become "LB;" and "RB;" so that
    ''' a value such as "A(1)", written as "ALB;1RB;", does not end CONST early. Returns an empty
    ''' string when the table has no primary key.
    ''' </summary>
    Public Function GetRecFilter(rec_ As Bravovo.Framework.InfoLayer.RecordInfo, table_ As Bravovo.Framework.InfoLayer.TableInfo) As String
        Dim filters As String = ""

        For Each column As Bravovo.Framework.InfoLayer.ColumnInfo In table_.Columns
            If column.PrimaryKey = True Then
                If filters = "" Then
                    filters = column.Name & "=CONST(" & rec_.GetValue(column.Name).ToString.Replace("(", "LB;").Replace(")", "RB;") & ")"
                Else
                    filters = filters & ", " & column.Name & "=CONST(" & rec_.GetValue(column.Name).ToString.Replace("(", "LB;").Replace(")", "RB;") & ")"
                End If
            End If
        Next

        If filters <> "" Then
            filters = "WHERE(" & filters & ")"
        End If

        Return filters
    End Function

    ''' <summary>
    ''' Re-reads the current record by its key. It first adds the key filters to the existing View,
    ''' so options such as lookups still apply. If that finds nothing it retries with the key filter
    ''' alone, and failing that it restores the earlier field values. The caller's View is put back
    ''' afterwards.
    ''' </summary>
    Private Sub RefreshRecord(ByRef rec_ As Bravovo.Framework.InfoLayer.RecordSetInfo, table_ As Bravovo.Framework.InfoLayer.TableInfo)
        Dim backup As New Bravovo.Framework.InfoLayer.RecordInfo()
        ' The backup is filled before any query, because FindSet replaces rec_.Record even when it
        ' finds no rows.
        backup.Copy(rec_.Record)

        Dim filters As String = GetRecFilter(rec_.Record, table_)
        Dim view As String = rec_.View

        ' Parsing the key filter back into fields lets AddFilter merge each key into the caller's
        ' View one at a time.
        Dim flds As List(Of Bravovo.Framework.InfoLayer.RecordFieldInfo) = Bravovo.Framework.InfoLayer.InfoHelper.GetFilters(filters)

        For Each field As Bravovo.Framework.InfoLayer.RecordFieldInfo In flds
            rec_.View = Bravovo.Framework.InfoLayer.InfoHelper.AddFilter(rec_.View, field.Name, field.Value)
        Next

        ' FindSet also resets Position and Count and gives xRecord a fresh baseline from the row
        ' found, so the next Modify compares against the stored data.
        Dim recLines As List(Of Bravovo.Framework.InfoLayer.RecordInfo) = Me.FindSet(rec_, table_, rec_.LookupFields, False)

        If recLines.Count > 0 Then
            rec_.Record = recLines(0)
        Else
            ' The caller's other filters may exclude the row, for instance a filter on a field
            ' that was just changed, so this retry keeps only the key filter.
            rec_.View = filters

            recLines = Me.FindSet(rec_, table_, rec_.LookupFields, False)

            If recLines.Count > 0 Then
                rec_.Record = recLines(0)
            Else
                ' When both queries find nothing, Record gets the backup, while xRecord stays as
                ' the last FindSet left it, which is Nothing.
                rec_.Record = backup
            End If
        End If

        ' The View is restored because both FindSet attempts ran with changed filter text.
        rec_.View = view
    End Sub

    ''' <summary>
    ''' Builds the SQL WHERE text for rec_.View after merging in the group filters. Ordinary filters
    ''' go through GetSQLFilterString. A filter on a flow filter column produces, for each flow
    ''' field that refers to it, a SUM or EXISTS subquery over a "$FlowFilter" view, stored in
    ''' flowFilters_ under "FF$" plus the friendly name. FindSet selects those subqueries, and
    ''' filters on those flow fields are replaced by them here. Names prefixed "OR " become
    ''' OR-joined conditions at the end.
    ''' </summary>
    Private Function GenerateWhereSQL(rec_ As Bravovo.Framework.InfoLayer.RecordSetInfo, table_ As Bravovo.Framework.InfoLayer.TableInfo, ByRef flowFilters_ As Collection, Optional useView_ As Boolean = True) As String
        ' Group filters are written into rec_.View on the shared record set object, so the caller
        ' sees the merged View afterwards.
        For Each groupFilter As Bravovo.Framework.InfoLayer.RecordFieldInfo In rec_.GroupFilters
            rec_.View = Bravovo.Framework.InfoLayer.InfoHelper.AddFilter(rec_.View, groupFilter.Name, groupFilter.Value)
        Next

        Dim filters As List(Of Bravovo.Framework.InfoLayer.RecordFieldInfo) = Bravovo.Framework.InfoLayer.InfoHelper.GetFilters(rec_.View)
        Dim sqlFilters As New List(Of Bravovo.Framework.InfoLayer.RecordFieldInfo)

        For Each filterField As Bravovo.Framework.InfoLayer.RecordFieldInfo In filters
            ' Filter names may carry an "FF$" or "OR " prefix, which is removed to find the
            ' column; filters on unknown columns are ignored.
            Dim column As Bravovo.Framework.InfoLayer.ColumnInfo = table_.Column(filterField.Name.Replace("FF$", "").Replace("OR ", ""))
            If column Is Nothing Then Continue For

            If column.FlowFilter = True Then
                For Each cCompare As Bravovo.Framework.InfoLayer.ColumnInfo In table_.Columns
                    ' Each flow field whose definition contains FIELD(<this flow filter column>)
                    ' gets at most one subquery; the Contains check on the collection stops
                    ' duplicates when several filters refer to it.
                    If cCompare.FlowField.Contains("FIELD(" & column.Name & ")") = True And flowFilters_.Contains("FF$" & cCompare.FriendlyName) = False Then
                        'FIND FILTER VALUES TO INTO SET FLOW FIELDS
                        Dim settings() As String = Bravovo.Framework.InfoLayer.InfoHelper.SplitFlowFieldDefinition(cCompare.FlowField)

                        Dim filtersString As List(Of String)
                        Dim filtersSQL As String = ""
                        ' The flow field definition is split into parts. Part 0 is the aggregate
                        ' prefix or "EXISTS", part 1 the source name, part 2 the summed field and
                        ' part 3 the list of filter conditions.
                        filtersString = Bravovo.Framework.InfoLayer.InfoHelper.GetFilterStrings(settings(3))
                        For Each filterString As String In filtersString
                            ' Each condition of the form "name=FIELD(source)" gives the inner
                            ' column name and, once the wrappers and ")" are removed, the outer
                            ' column it is compared with.
                            Dim valueName As Object = filterString.Substring(0, filterString.IndexOf("="))
                            Dim valueSource As Object = filterString.Substring(filterString.IndexOf("=") + 1).Replace("FILTER(", "").Replace("FIELD(", "").Replace("CONST(", "").Replace(")", "")

                            If filterString.Contains("FIELD(") = True Then
                                'Sort out case behaviour for embedded case filters
                                Dim checkColumn As Bravovo.Framework.InfoLayer.ColumnInfo = table_.Column(valueSource)

                                Dim viewPrefix As String = ""
                                If table_.HasView() = True And useView_ = True Then
                                    viewPrefix = "View$"
                                End If
                                Dim checkNullCase As String = ""
                                If checkColumn.Options Is Nothing Then checkColumn.Options = ""
                                ' For Integer, Text and Code columns, the "checknull" option also
                                ' lets a NULL inner value match. "matchnull" narrows that to rows
                                ' where both sides are NULL.
                                If checkColumn.Options.Contains("checknull") AndAlso (checkColumn.Type = "Integer" Or checkColumn.Type = "Text" Or checkColumn.Type = "Code") Then
                                    checkNullCase = "[" & valueName & "] IS NULL OR "

                                    If checkColumn.Options.Contains("matchnull") Then
                                        checkNullCase = "([" & valueName & "] IS NULL AND [" & viewPrefix & table_.FriendlyName & "].[" & valueSource & "] IS NULL) OR "
                                    End If
                                End If

                                'IF FLOW FIELD THEN REF FLOW FILTER FIELD NOT ACTUAL FIELD
                                If checkColumn.FlowFilter = True Then
                                    'FIND CORRECT FILTER COLUMN
                                    Dim ffillCol As Bravovo.Framework.InfoLayer.RecordFieldInfo = Nothing
                                    ' When the source is itself a flow filter column, its filter
                                    ' entry from the View supplies the condition, with the column
                                    ' reference replaced by the inner column name.
                                    For Each colField As Bravovo.Framework.InfoLayer.RecordFieldInfo In filters
                                        If colField.Name = checkColumn.Name Then
                                            ffillCol = colField
                                            Exit For
                                        End If
                                    Next

                                    If ffillCol IsNot Nothing Then
                                        Dim tempFilter As String = Bravovo.Framework.InfoLayer.InfoHelper.GetSQLFilterString(New List(Of Bravovo.Framework.InfoLayer.RecordFieldInfo) From {ffillCol}, table_, False)

                                        If filtersSQL = "" Then
                                            filtersSQL = filtersSQL & tempFilter.Replace("[" & ffillCol.Name & "]", checkNullCase & "[" & valueName & "]")
                                        Else
                                            filtersSQL = filtersSQL & " AND " & tempFilter.Replace("[" & ffillCol.Name & "]", checkNullCase & "[" & valueName & "]")
                                        End If
                                    End If
                                Else
                                    If checkColumn.FlowFilter = False Then
                                        If filtersSQL = "" Then
                                            ' Otherwise the inner column is tied to the outer
                                            ' row's column, qualified by the view name when the
                                            ' query reads from the view.
                                            filtersSQL = filtersSQL & "(" & checkNullCase & "[" & valueName & "]=[" & viewPrefix & table_.FriendlyName & "].[" & valueSource & "])"
                                        Else
                                            filtersSQL = filtersSQL & " AND (" & checkNullCase & "[" & valueName & "]=[" & viewPrefix & table_.FriendlyName & "].[" & valueSource & "])"
                                        End If
                                    End If
                                End If
                            End If
                        Next

                        ' By default the subquery sums the field. "EXISTS" changes it to TOP 1,
                        ' cast to bit, so the flow field reads as true or false.
                        Dim aggType As String = "SUM"
                        Dim conv As String = ""
                        Dim convEnd As String = ""
                        If settings(0) = "EXISTS" Then
                            aggType = "TOP 1 "
                            conv = "CAST("
                            convEnd = " AS bit)"
                        End If

                        ' With parts {"SUM","Ledger","Amount",…} this yields "ISNULL((SELECT
                        ' SUM([SUM$Amount]) FROM [View$<Ledger>$<table>$<column>$FlowFilter] WHERE
                        ' <conditions>),0)", so no matching rows gives 0.
                        flowFilters_.Add(conv & "ISNULL((SELECT " & aggType & "([" & settings(0) & "$" & settings(2).Replace("""", "") & "]) FROM [View$" & Bravovo.Framework.InfoLayer.InfoHelper.FriendifyName(settings(1).Replace("""", "")) & "$" & table_.FriendlyName & "$" & cCompare.Name & "$FlowFilter] WHERE " & filtersSQL & "),0)" & convEnd, "FF$" & cCompare.FriendlyName)
                    End If
                Next
            Else
                sqlFilters.Add(filterField)
            End If
        Next

        ' Ordinary filters, including those on flow fields and "OR "-prefixed ones, are converted
        ' together; flow filter entries were taken out above.
        Dim filterSQL As String = Bravovo.Framework.InfoLayer.InfoHelper.GetSQLFilterString(sqlFilters, table_, False)
        For Each flowFilter As Bravovo.Framework.InfoLayer.RecordFieldInfo In sqlFilters
            ' Where a filter names a flow field that has a subquery, its bracketed name is
            ' replaced by the subquery, so the condition is evaluated on the computed value. An
            ' "OR" prefix is carried over.
            If flowFilters_.Contains(flowFilter.FriendlyName.Replace("OR ", "")) = True Then
                Dim orStart As String = ""
                If flowFilter.FriendlyName.StartsWith("OR") = True Then orStart = "OR"

                filterSQL = filterSQL.Replace("[" & flowFilter.FriendlyName & "]", orStart & flowFilters_(flowFilter.FriendlyName.Replace("OR ", "")))
            End If
        Next

        ' Runs the table-specific replacement, which changes filterSQL in place through its ByRef
        ' parameter.
        GetExtraFilters(table_.Name, filterSQL)

        ' These replacements turn "AND" joins in front of "OR "-prefixed names into OR and strip
        ' the prefix from the bracketed names. For example, ") AND (([OR B]" becomes " OR ([B]".
        Return filterSQL.Replace("AND ((CAST([OR ", "OR ((CAST([").Replace(") AND (([OR ", " OR ([").Replace("(([OR ", "(([").Replace("([OR ", "([").Replace(")) AND ((OR", ") OR (").Replace(") AND ((DATEADD(dd, 0, DATEDIFF(dd, 0, [OR ", " OR (DATEADD(dd, 0, DATEDIFF(dd, 0, [")
    End Function

    ''' <summary>
    ''' Turns tracing on or off for later FindSet calls; no other method reads the flag.
    ''' </summary>
    Public Property TraceMode() As Boolean
        Get
            Return m_traceMode
        End Get
        Set(v As Boolean)
            m_traceMode = v
        End Set
    End Property

    ''' <summary>
    ''' For the table whose friendly name matches, FindSet gets an extra Linked column counting the
    ''' rows in the views table that share the same Name. Every other table gets an empty string.
    ''' </summary>
    Private Function GetExtraSQL(name_ As String, columns_ As String) As String
        If name_ = Bravovo.Framework.InfoLayer.InfoHelper.FriendifyName("Xpress Object") Then
            Return ",(SELECT COUNT(Name) FROM [Xpress Views] WHERE [Xpress Views].Name = [Xpress Object].Name) AS Linked"
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Filters on Linked for that table must use the same count subquery, because FindSet leaves
    ''' the Linked metadata column out and selects the computed count under that name.
    ''' </summary>
    Private Sub GetExtraFilters(name_ As String, ByRef view_ As String)
        If name_ = Bravovo.Framework.InfoLayer.InfoHelper.FriendifyName("Xpress Object") Then
            view_ = view_.Replace("[Linked]", "(SELECT COUNT(Name) FROM [Xpress Views] WHERE [Xpress Views].Name = [Xpress Object].Name)")
        End If
    End Sub
End Class
