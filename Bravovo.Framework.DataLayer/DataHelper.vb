Imports Bravovo.Framework.InfoLayer
Imports Bravovo.Framework.LoggingLayer

Public Class DataHelper

    ''' <summary>
    ''' The constructor is private and empty, and every other member is Shared, so the class serves
    ''' only as a holder for static data-access routines and cannot be created from outside.
    ''' </summary>
    Private Sub New()

    End Sub
#Region "Checks and Utilities"

    'Do the file values folow filtering rules?
    Public Shared Sub CheckFilterValues(ByVal name_ As String, ByVal fields_ As List(Of RecordFieldInfo), ByVal table_ As TableInfo)
        Try
            ' Each column of the table is compared by name against each supplied field, so only
            ' fields whose name matches a column are checked. A field with no matching column is
            ' passed over without error. A column with no matching field is also not checked.
            For Each Col As ColumnInfo In table_.Columns
                For Each recFl As RecordFieldInfo In fields_
                    If Col.Name = recFl.Name Then
                        Try
                            ' InfoHelper.CheckSQLFilterValue reports a value that breaks the
                            ' column's filter rules by throwing, not by returning a flag, so a bad
                            ' value is only seen through the catch below.
                            InfoHelper.CheckSQLFilterValue(Col, recFl.Value)
                        Catch ex As Exception
                            ' The detailed exception is logged first. It is then replaced by a
                            ' localized message that names only the column, so the underlying
                            ' reason reaches the log and not the caller.
                            LoggingHelper.LogException(ex, 5007)
                            Throw New Exception(String.Format(Globals.GlobalLanguage("ERR_RECORDBADFILTER"), Col.Name))
                        End Try
                    End If
                Next
            Next
        Catch ex As Exception
            ' A filter failure passes through both catch blocks. It is logged once with the
            ' detailed cause and once more with the localized message before it leaves the method.
            LoggingHelper.LogException(ex, 5007)
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Returns True only when the hosts table holds a row whose Host equals the given value. Any
    ''' failure is logged and turned into False, so a caller cannot tell a failed lookup from an
    ''' unknown host.
    ''' </summary>
    Public Shared Function CheckHost(ByVal connection_ As String, ByVal host_ As String) As Boolean
        Dim reader As SqlClient.SqlDataReader
        Try
            ' This overload takes Nothing together with a connection string, so the query runs on
            ' its own connection and not inside any caller's transaction.
            reader = SqlHelper.ExecuteReader(Nothing, connection_, CommandType.Text, String.Format("SELECT [Host] FROM [Xpress Hosts] WHERE [Host] = '{0}'", SecurityHelper.SanitizeSQL(host_)))
            ' Only whether a row exists matters here. No row is read, and the reader is closed on
            ' every exit path.
            If reader.HasRows Then
                CloseReader(reader)
                Return True
            End If
            CloseReader(reader)
            Return False
        Catch ex As Exception
            CloseReader(reader)
            LoggingHelper.LogException(ex)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Reads the single configuration row with primary key 1. It returns "" when that row is absent
    ''' or when any error occurs, and errors are logged, not thrown.
    ''' </summary>
    Public Shared Function GetAPIKey(ByRef trans_ As SqlClient.SqlTransaction) As String
        Dim reader As SqlClient.SqlDataReader
        Try
            reader = SqlHelper.ExecuteReader(trans_, CommandType.Text, "SELECT [API Key] FROM [Xpress Database Information] WHERE [Primary Key] = 1")
            If reader.HasRows Then
                ' When Read fails after HasRows, Exit Try skips the rest of the block and falls
                ' through to the final Return "".
                If Not reader.Read() Then Exit Try
                ' The first column is converted implicitly to String. A NULL key raises a cast
                ' error, which the catch turns into "".
                Dim apiKey As String = reader(0)
                CloseReader(reader)
                Return apiKey
            End If
            CloseReader(reader)
            Return ""

        Catch ex As Exception
            CloseReader(reader)
            LoggingHelper.LogException(ex)
        End Try
        Return ""

    End Function

    ''' <summary>
    ''' Runs caller-supplied SQL inside the given transaction and returns every row as an Object
    ''' array of its column values, in column order. Unlike the lookups above, failures are logged
    ''' and rethrown.
    ''' </summary>
    Public Shared Function ExecuteSQL(ByRef trans_ As SqlClient.SqlTransaction, sql_ As String) As List(Of Object)
        Dim reader As SqlClient.SqlDataReader
        Dim result As New List(Of Object)
        Try
            reader = SqlHelper.ExecuteReader(trans_, CommandType.Text, sql_)

            If reader.HasRows Then
                While reader.Read()
                    ' The array's upper bound is FieldCount - 1. For example, a three-column
                    ' result gives indices 0 to 2, which GetValues fills in one call.
                    Dim values(reader.FieldCount - 1) As Object
                    reader.GetValues(values)
                    result.Add(values)
                End While
            End If
            ' An empty result gives an empty list, never Nothing. The Finally block closes the
            ' reader after the list is fully built, including on this Return.
            Return result

        Catch ex As Exception
            LoggingHelper.LogException(ex)
            Throw ex
        Finally
            CloseReader(reader)
        End Try
    End Function
#End Region

#Region "Transaction Management"

    ''' <summary>
    ''' Closes a reader only when one exists. Catch blocks can therefore call it even when
    ''' ExecuteReader failed before the variable was assigned.
    ''' </summary>
    Private Shared Sub CloseReader(ByRef reader_ As SqlClient.SqlDataReader)
        If Not reader_ Is Nothing Then
            reader_.Close()
        End If
    End Sub

    ''' <summary>
    ''' Opens or reuses a connection and a transaction and stores both back through the ByRef Object
    ''' arguments. The caller then holds the pair and passes it to later calls, and it stays owned
    ''' by the caller until ClearTransaction or CommitTransaction releases it.
    ''' </summary>
    Public Shared Function GetTransaction(ByVal userid_ As String, ByRef connection_ As Object, ByRef transaction_ As Object, ByVal constring_ As String, Optional ByVal owner_ As Boolean = False) As SqlClient.SqlTransaction
        Try
            ' The connection string is processed on every call, but the result is used only when a
            ' new connection has to be created.
            constring_ = InfoHelper.ProcessConnectionString(constring_)
            ' With no connection supplied, a new one is created and opened, and the caller's
            ' variable now refers to it.
            If connection_ Is Nothing Then
                connection_ = New SqlClient.SqlConnection(constring_)
                connection_.Open()
            End If
            Dim conn As SqlClient.SqlConnection = CType(connection_, SqlClient.SqlConnection)
            ' A connection that was closed can no longer carry its old transaction. Clearing
            ' transaction_ before reopening forces the BeginTransaction below to start a new one.
            If conn.State = ConnectionState.Closed Then
                transaction_ = Nothing
                conn.Open()
                connection_ = conn
            End If
            ' An existing transaction is reused as it is. A new one uses ReadUncommitted, so its
            ' reads can see rows that other sessions have not yet committed. It is named "T1".
            If transaction_ Is Nothing Then transaction_ = conn.BeginTransaction(IsolationLevel.ReadUncommitted, "T1")
            GetTransaction = CType(transaction_, SqlClient.SqlTransaction)
        Catch ex As Exception
            ' Any failure surfaces as a new exception whose message has been passed through
            ' InfoHelper.CheckError. Nothing is logged here.
            Throw New Exception(InfoHelper.CheckError(ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Releases the shared pair and sets both caller variables to Nothing, so the next
    ''' GetTransaction call starts fresh. Closing a connection that still has a pending transaction
    ''' rolls that transaction back on the server, so work must be committed before this is called.
    ''' </summary>
    Public Shared Sub ClearTransaction(ByRef connection_ As SqlClient.SqlConnection, _
                                       ByRef transaction_ As SqlClient.SqlTransaction)
        If Not connection_ Is Nothing Then
            connection_.Close()
            connection_.Dispose()
            connection_ = Nothing
        End If
        If Not transaction_ Is Nothing Then
            transaction_.Dispose()
            transaction_ = Nothing
        End If
    End Sub

    'Delimits the current set of transactions into a transaction nesting level 2.
    'A rollback to "T2" will roll back all transactions since transaction nesting level 2
    'This allows for us to retry a transaction by rolling back to "T2" without undoing all work done days before in the same transaction
    Public Shared Sub NewTransaction(ByRef trans_ As SqlClient.SqlTransaction)
        ' If the name "T2" is saved more than once in the same transaction, a rollback to "T2"
        ' goes back to the most recent save point with that name.
        trans_.Save("T2")
    End Sub

    ''' <summary>
    ''' Ends the caller's unit of work and always releases the connection and transaction when no
    ''' error occurs.
    ''' </summary>
    Public Shared Sub CommitTransaction(ByRef trans_ As SqlClient.SqlTransaction, _
                                        ByRef conn_ As SqlClient.SqlConnection, _
                                        ByVal rollback_ As Boolean)
        Try
            ' With rollback_ False, everything since BeginTransaction is committed. With True,
            ' only the work after the "T2" save point is undone.
            If Not rollback_ Then
                trans_.Commit()
            Else
                Try
                    trans_.Rollback("T2")
                Catch ex As Exception
                    ' Rolling back to "T2" throws when NewTransaction was never called, because no
                    ' save point exists. The fallback then rolls back the whole transaction.
                    trans_.Rollback()
                End Try
            End If
            ' This runs after either commit or rollback, so the caller's connection and
            ' transaction variables are Nothing on a normal return.
            ClearTransaction(conn_, trans_)
        Catch ex As Exception
            LoggingHelper.LogException(ex, 5009)
            ' When commit or rollback throws, ClearTransaction is skipped. The caller still holds
            ' the open connection and transaction and has to release them.
            Throw ex
        End Try
    End Sub
#End Region

#Region "License"

    ''' <summary>
    ''' Inserts the license row or, if a row with the same code exists, updates it. Any failure is
    ''' logged and reported as False instead of thrown, and the reader is closed in the catch.
    ''' </summary>
    Public Shared Function SaveLicense(ByRef transaction_ As SqlClient.SqlTransaction, ByVal license_ As String, ByVal lic_ As LicenseInfo) As Boolean
        Dim reader As SqlClient.SqlDataReader
        Dim Exists As Boolean = False
        Try
            'Try and get the record
            reader = SqlHelper.ExecuteReader(transaction_, CommandType.Text, String.Format("SELECT [Name] FROM [Xpress License] WHERE [Name] = '{0}'", SecurityHelper.SanitizeSQL(lic_.Code)))

            'Check
            If reader.Read() Then
                ' Only the first matching row is looked at. Its existence decides between the
                ' INSERT and the UPDATE below.
                Exists = True
            End If
            CloseReader(reader)

            'If Password isn't blank then there is one built into the Database *bad*
            Dim InsertPass As Integer = 0
            If Not lic_.Password = "" Then
                ' Only a 0 or 1 flag that records whether a password is set is stored. The
                ' password text itself is not written by this method.
                InsertPass = 1
            End If
            'Does it exist? otherwise update
            If Exists = False Then
                ' Values that go through SanitizeSQL are wrapped in quotes by the format string.
                ' The date from ConvertObjectToString is inserted without quotes, so that helper
                ' has to return a complete SQL literal.
                SqlHelper.ExecuteNonQuery(transaction_, CommandType.Text, String.Format("INSERT INTO [Xpress License] ([License],[Name],[Date],[Licensed To],[Password]) VALUES ('{0}','{1}',{2},'{3}',{4});",
                                                                                        SecurityHelper.SanitizeSQL(license_),
                                                                                        SecurityHelper.SanitizeSQL(lic_.Code),
                                                                                        InfoHelper.ConvertObjectToString(Today(), "Date", False),
                                                                                        SecurityHelper.SanitizeSQL(lic_.ClientName),
                                                                                        SecurityHelper.SanitizeSQL(InsertPass)))
            Else
                ' This uses the same argument list as the INSERT, but the placeholders appear in a
                ' different order. {1}, the code, ends up in the WHERE clause.
                SqlHelper.ExecuteNonQuery(transaction_, CommandType.Text, String.Format("UPDATE [Xpress License] SET [License]='{0}', [Date]={2}, [Licensed To]='{3}', [Password]={4} WHERE [Name]='{1}';",
                                                                                SecurityHelper.SanitizeSQL(license_),
                                                                                SecurityHelper.SanitizeSQL(lic_.Code),
                                                                                InfoHelper.ConvertObjectToString(Today(), "Date", False),
                                                                                SecurityHelper.SanitizeSQL(lic_.ClientName),
                                                                                SecurityHelper.SanitizeSQL(InsertPass)))
            End If
        Catch ex As Exception
            LoggingHelper.LogException(ex, 5000)
            CloseReader(reader)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Stores the password for one user's license row. Failures are logged and returned as False.
    ''' </summary>
    Public Shared Function SaveLicensePassword(ByRef transaction_ As SqlClient.SqlTransaction, ByVal pass_ As String, ByVal user_ As String) As Boolean
        Try
            'Save the password to the user license record
            pass_ = pass_ + user_
            pass_ = InfoHelper.EncryptString(pass_)

            'Update
            SqlHelper.ExecuteNonQuery(transaction_, CommandType.Text, String.Format("UPDATE [Xpress User License] SET [Password]='{0}' WHERE [User]='{1}';",
                                                                            SecurityHelper.SanitizeSQL(pass_),
                                                                            SecurityHelper.SanitizeSQL(user_)))

        Catch ex As Exception
            LoggingHelper.LogException(ex, 5001)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Returns the license text for a user and, through pass_, that user's stored password. It
    ''' falls back to the license named BASE when the user has none or when base_ is True.
    ''' </summary>
    Public Shared Function GetLicense(ByVal transaction_ As SqlClient.SqlTransaction, ByVal user_ As String, ByRef pass_ As String, ByVal base_ As Boolean) As String
        Dim reader As SqlClient.SqlDataReader
        Try
            'Get license, if blank get base
            reader = SqlHelper.ExecuteReader(transaction_, CommandType.Text, String.Format("SELECT [Xpress License].License,UserLicense.Password FROM [Xpress License] INNER JOIN [Xpress User License] AS UserLicense ON [Xpress License].Name = UserLicense.License WHERE (UserLicense.[User] = '{0}')",
                                                                             SecurityHelper.SanitizeSQL(user_)))
            ' With base_ True, any user-specific row is ignored. pass_ is then left unchanged,
            ' because only this branch assigns it.
            If reader.HasRows And base_ = False Then
                'There is a user-specific license, return it
                If Not reader.Read Then Return ""
                ' If a user matches several license rows, only the first row returned is used.
                Dim lic As String = reader(0)
                ' A NULL password becomes "" instead of raising a cast error.
                pass_ = CStr(IIf(IsDBNull(reader(1)), "", reader(1)))
                CloseReader(reader)
                Return lic
            Else
                reader.Close()
                ' The fallback reader is opened in the same transaction only after the first
                ' reader is closed.
                reader = SqlHelper.ExecuteReader(transaction_, CommandType.Text, "SELECT License FROM [Xpress License] WHERE Name = 'BASE'")
                If reader.Read Then
                    Dim lic As String = reader(0)
                    CloseReader(reader)
                    Return lic
                End If
                reader.Close()
            End If
            ' Reached only when no BASE row exists, so the caller receives "" with no error.
            Return ""
        Catch ex As Exception
            CloseReader(reader)
            LoggingHelper.LogException(ex, 5003)
            ' Unlike SaveLicense, failures here are logged and rethrown, with the message passed
            ' through CheckError.
            Throw New Exception(InfoHelper.CheckError(ex.Message))
        End Try
    End Function

#End Region

#Region "Security"

    ''' <summary>
    ''' Asks SQL Server through IS_SRVROLEMEMBER whether the given login is in the sysadmin server
    ''' role. Errors are logged and reported as False.
    ''' </summary>
    Public Shared Function ISSuper(connection_ As String, user_ As String) As Boolean
        Dim reader As SqlClient.SqlDataReader
        Dim result As Boolean = False
        Try
            reader = SqlHelper.ExecuteReader(Nothing, connection_, CommandType.Text, String.Format("SELECT IS_SRVROLEMEMBER('sysadmin', '{0}')", SecurityHelper.SanitizeSQL(user_)))

            If reader.HasRows Then
                If reader.Read() Then
                    ' IS_SRVROLEMEMBER returns 1 for a member, so any other value leaves result
                    ' False.
                    result = (reader(0) = 1)
                End If
                CloseReader(reader)
                Return result
            End If
            CloseReader(reader)
            Return False
        Catch ex As Exception
            CloseReader(reader)
            LoggingHelper.LogException(ex, 5005)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns True when the security-role table has a row giving the user the SUPER role. An empty
    ''' result or a failure gives False.
    ''' </summary>
    Public Shared Function IsDatabaseOwner(connection_ As String, user_ As String) As Boolean
        Dim reader As SqlClient.SqlDataReader
        Try
            ' The N prefix makes both literals Unicode strings. This check reads a different role
            ' table from IsDesigner and IsCustomizer.
            reader = SqlHelper.ExecuteReader(Nothing, connection_, CommandType.Text, String.Format("SELECT * FROM [Xpress User Security Role] WHERE Username = N'{0}' AND Role = N'SUPER'", SecurityHelper.SanitizeSQL(user_)))

            If reader.HasRows Then
                CloseReader(reader)
                Return True
            End If
            CloseReader(reader)
            Return False
        Catch ex As Exception
            CloseReader(reader)
            LoggingHelper.LogException(ex, 5005)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns True when the user-role table has a row giving the user the DESIGNER role. Errors
    ''' are logged and give False.
    ''' </summary>
    Public Shared Function IsDesigner(connection_ As String, user_ As String) As Boolean
        Dim reader As SqlClient.SqlDataReader
        Try
            reader = SqlHelper.ExecuteReader(Nothing, connection_, CommandType.Text, String.Format("SELECT * FROM [Xpress User Role] WHERE Username = N'{0}' AND Role = N'DESIGNER'", SecurityHelper.SanitizeSQL(user_)))

            If reader.HasRows Then
                CloseReader(reader)
                Return True
            End If
            CloseReader(reader)
            Return False
        Catch ex As Exception
            CloseReader(reader)
            LoggingHelper.LogException(ex, 5005)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Same pattern as IsDesigner, except that the row must give the user the CUSTOMIZER role.
    ''' </summary>
    Public Shared Function IsCustomizer(connection_ As String, user_ As String) As Boolean
        Dim reader As SqlClient.SqlDataReader
        Try
            reader = SqlHelper.ExecuteReader(Nothing, connection_, CommandType.Text, String.Format("SELECT * FROM [Xpress User Role] WHERE Username = N'{0}' AND Role = N'CUSTOMIZER'", SecurityHelper.SanitizeSQL(user_)))

            If reader.HasRows Then
                CloseReader(reader)
                Return True
            End If
            CloseReader(reader)
            Return False
        Catch ex As Exception
            CloseReader(reader)
            LoggingHelper.LogException(ex, 5005)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Switches the caller's connection to the user's application role by calling sp_setapprole. It
    ''' returns True when the role is already active or when the call yields a row, and False on any
    ''' failure.
    ''' </summary>
    Private Shared Function SetAppRole(ByVal user_ As String, connection_ As SqlClient.SqlConnection, transaction_ As SqlClient.SqlTransaction) As Boolean
        Dim reader As SqlClient.SqlDataReader
        Dim role As String = ""
        Dim password As String = ""
        ' This lookup runs before the Try, so an exception from InfoHelper.GetUserRoleDetails
        ' reaches the caller instead of being logged.
        InfoHelper.GetUserRoleDetails(user_, role, password)
        Try
            ' When the current database user already equals the role name, the application role is
            ' active and sp_setapprole is not run a second time.
            If GetSQLUser(connection_, transaction_) = role Then Return True
            ' An application role, once set, changes the security context of the connection for
            ' the rest of its session. Asking for a cookie is what allows sp_unsetapprole to
            ' switch it back.
            reader = SqlHelper.ExecuteReader(connection_, CommandType.Text, String.Format("DECLARE @cookie varbinary(8000); EXEC sp_setapprole '{0}', '{1}', @fCreateCookie = true, @cookie = @cookie OUTPUT; SELECT @cookie;", SecurityHelper.SanitizeSQL(role), SecurityHelper.SanitizeSQL(password)))
            If reader.Read() Then
                Dim cookie = reader(0)
                CloseReader(reader)
                Return True
            End If
            CloseReader(reader)
            Return False
        Catch ex As Exception
            CloseReader(reader)
            LoggingHelper.LogException(ex, 5004)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns the current database user name from USER_NAME(). The transaction is preferred over
    ''' the connection, and "" is returned when neither is given or the query fails.
    ''' </summary>
    Private Shared Function GetSQLUser(connection_ As SqlClient.SqlConnection, transaction_ As SqlClient.SqlTransaction) As String
        Dim reader As SqlClient.SqlDataReader
        Dim target As Object
        If Not transaction_ Is Nothing Then
            target = transaction_
        ElseIf Not connection_ Is Nothing Then
            target = connection_
        Else
            Return ""
        End If
        Try
            reader = SqlHelper.ExecuteReader(target, CommandType.Text, "SELECT USER_NAME();")
            If reader.Read() Then
                Dim sqlUser As String = reader(0)
                CloseReader(reader)
                Return sqlUser
            End If
            CloseReader(reader)
            Return ""
        Catch ex As Exception
            ' Errors here are swallowed without logging. A caller cannot tell a failed query from
            ' an empty user name.
            CloseReader(reader)
        End Try
        Return ""
    End Function

#End Region

#Region "Session Event"

    'SESSION EVENT
    'Add Event
    Public Shared Function InsertSessionEvent(ByRef trans_ As SqlClient.SqlTransaction, ByVal username_ As String, _
                                        ByVal event_ As String, _
                                        ByVal instance_ As String, _
                                        ByVal seats_ As Integer, _
                                        ByVal reason_ As String, _
                                        ByVal screen_ As String) As Boolean
        ' Writes one session event row and returns True. Failures are logged and rethrown, so
        ' False is never returned.
        Try

            ' Each value is converted to a SQL literal by ConvertObjectToString, which is why none
            ' of the placeholders is quoted. The current time is split into separate date and time
            ' columns using the "Date" and "Time" formats.
            SqlHelper.ExecuteNonQuery(trans_, CommandType.Text, String.Format("INSERT INTO [Xpress Session Event] ([Username],[Event],[Event Date],[Event Time],[Instance],[Seats Used],[Reason],[Screen Type]) VALUES ({0},{1},{2},{3},{4},{5},{6},{7});",
                                                InfoHelper.ConvertObjectToString(username_),
                                                InfoHelper.ConvertObjectToString(event_),
                                                InfoHelper.ConvertObjectToString(Now(), "Date"),
                                                InfoHelper.ConvertObjectToString(Now(), "Time"),
                                                InfoHelper.ConvertObjectToString(instance_),
                                                InfoHelper.ConvertObjectToString(seats_),
                                                InfoHelper.ConvertObjectToString(reason_),
                                                InfoHelper.ConvertObjectToString(screen_)))
            Return True
        Catch ex As Exception
            LoggingHelper.LogException(ex, 5014)
            Throw New Exception(InfoHelper.CheckError(ex.Message))
        End Try
    End Function

#End Region

#Region "Objects"

    ''' <summary>
    ''' Loads a table definition by fetching its stored metadata of type TABL and decoding it with
    ''' the license. The call is wrapped in a trace labelled with the id.
    ''' </summary>
    Public Shared Function GetTable(ByVal id_ As String, ByVal license_ As LicenseInfo, ByRef transaction_ As SqlClient.SqlTransaction, Optional skipErrors As Boolean = False) As TableInfo
        TraceHelper.StartTrace(String.Format("GetTable - {0}", id_), "DataLayer")
        Dim info As String = SelectObjectBLOB(transaction_, "TABL", id_, skipErrors)
        ' skipErrors only suppresses the missing-metadata error in SelectObjectBLOB. A database
        ' error still throws, and empty metadata here returns Nothing.
        If skipErrors And info = "" Then
            TraceHelper.StopTrace()
            Return Nothing
        End If
        Dim ti As TableInfo = CompilationHelper.UnCompileTableInfo(info, license_)
        TraceHelper.StopTrace()
        Return ti
    End Function

    ''' <summary>
    ''' Same as GetTable for PAGE metadata, but with no skip option, so missing metadata always
    ''' throws.
    ''' </summary>
    Public Shared Function GetPage(ByVal id_ As String, ByVal license_ As LicenseInfo, ByRef transaction_ As SqlClient.SqlTransaction) As PageInfo
        TraceHelper.StartTrace(String.Format("GetPage - {0}", id_), "DataLayer")
        Dim pi As PageInfo = CompilationHelper.UnCompilePageInfo(SelectObjectBLOB(transaction_, "PAGE", id_), license_)
        TraceHelper.StopTrace()
        Return pi
    End Function

    ''' <summary>
    ''' Same as GetPage for CODE metadata. A missing object throws instead of returning Nothing.
    ''' </summary>
    Public Shared Function GetCodeModule(ByVal id_ As String, ByVal license_ As LicenseInfo, ByRef transaction_ As SqlClient.SqlTransaction) As CodeModuleInfo
        TraceHelper.StartTrace(String.Format("GetCodeModule - {0}", id_), "DataLayer")
        Dim cmi As CodeModuleInfo = CompilationHelper.UnCompileCodeModuleInfo(SelectObjectBLOB(transaction_, "CODE", id_), license_)
        TraceHelper.StopTrace()
        Return cmi
    End Function

#End Region

#Region "BLOB"

    'BLOB
    Public Shared Function SelectObjectBLOB(ByRef trans_ As SqlClient.SqlTransaction, ByVal type_ As String, ByVal id_ As String, Optional ByVal skipError_ As Boolean = False) As String
        ' Returns the metadata text for one object, identified by type and name.
        Dim reader As SqlClient.SqlDataReader
        Dim result As String = ""
        Try
            reader = SqlHelper.ExecuteReader(trans_, CommandType.Text, String.Format("SELECT [MetaData] FROM [Xpress Object] WHERE [Type]='{0}' AND [Name]='{1}';",
                 SecurityHelper.SanitizeSQL(type_),
                 SecurityHelper.SanitizeSQL(id_)))
            ' No row, or a NULL metadata column, leaves result as "".
            If reader.HasRows Then
                If reader.Read Then
                    Dim buff As Object = reader(0)
                    If IsDBNull(buff) Then
                        result = ""
                    Else
                        result = CStr(buff)
                    End If
                    CloseReader(reader)
                End If
            End If
            ' Empty metadata throws unless skipError_ is set. The throw is inside the Try, so it
            ' is logged with this method's code and then rethrown wrapped through CheckError. For
            ' example, a missing page makes the caller see CheckError applied to the localized
            ' no-metadata message.
            If result = "" And Not skipError_ Then
                Throw New Exception(String.Format(GlobalLanguage("ERR_DBNOMETADATA"), type_, id_))
            End If
            CloseReader(reader)
            Return result
        Catch ex As Exception
            CloseReader(reader)
            LoggingHelper.LogException(ex, 5010)
            Throw New Exception(InfoHelper.CheckError(ex.Message))
        End Try
    End Function

    'Update BLOB
    Public Shared Function UpdateObjectBLOB(ByRef trans_ As SqlClient.SqlTransaction,
                                            ByVal blob_ As String,
                                            ByVal type_ As String,
                                            ByVal id_ As String,
                                            ByVal version_ As String,
                                            Optional ByVal startup_ As Boolean = False) As Boolean
        ' The backup is taken before the UPDATE. Otherwise it would copy the new metadata instead
        ' of the old. A failed backup returns False and is ignored, so the update still goes
        ' ahead.
        BackupObjectBLOB(trans_, type_, id_)
        Try
            ' Placeholders run blob, type, id, version, startup, date, with {0} to {3} quoted and
            ' {4} and {5} left as literals. Modified is set to the current time on each save.
            SqlHelper.ExecuteNonQuery(trans_, CommandType.Text, String.Format("UPDATE [Xpress Object] SET [MetaData]='{0}', Version='{3}', Startup={4}, [Modified]={5} WHERE [Type]='{1}' AND [Name]='{2}';",
                                                                                       SecurityHelper.SanitizeSQL(blob_),
                                                                                       SecurityHelper.SanitizeSQL(type_),
                                                                                       SecurityHelper.SanitizeSQL(id_),
                                                                                       SecurityHelper.SanitizeSQL(version_),
                                                                                       InfoHelper.ConvertObjectToString(startup_),
                                                                                       InfoHelper.ConvertObjectToString(Now(), "Date")))
            Return True
        Catch ex As Exception
            LoggingHelper.LogException(ex, 5011)
            Throw New Exception(InfoHelper.CheckError(ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Inserts one object row built from a SolutionObjectInfo. Failures are logged and rethrown
    ''' through CheckError.
    ''' </summary>
    Public Shared Function InsertObjectBLOB(ByRef trans_ As SqlClient.SqlTransaction, ByVal obj As SolutionObjectInfo, ByVal licenseID_ As String, ByVal solution_ As String) As Boolean
        Try
            ' The Version column is filled from licenseID_, not from the object. ConvertObject
            ' later looks that value up with lic.GetPart. MetaData uses the "BigText" conversion
            ' with its extra flag, and every value goes in as a literal from
            ' ConvertObjectToString.
            SqlHelper.ExecuteNonQuery(trans_, CommandType.Text, String.Format("INSERT INTO [Xpress Object] (Type,Name,Version,Modified,ID,VersionList,MetaData,Solution,Virtual,Protected,Startup) VALUES ({0},{1},{2},{3},{4},{5},{6},{7},{8},{9},{10});",
                                                                               InfoHelper.ConvertObjectToString(obj.Type),
                                                                               InfoHelper.ConvertObjectToString(obj.Name),
                                                                               InfoHelper.ConvertObjectToString(licenseID_),
                                                                               InfoHelper.ConvertObjectToString(obj.Modified),
                                                                               InfoHelper.ConvertObjectToString(obj.ID),
                                                                               InfoHelper.ConvertObjectToString(obj.VersionList),
                                                                               InfoHelper.ConvertObjectToString(obj.MetaData, "BigText", True),
                                                                               InfoHelper.ConvertObjectToString(solution_),
                                                                               InfoHelper.ConvertObjectToString(obj.Virtual),
                                                                               InfoHelper.ConvertObjectToString(obj.ProtectedObject),
                                                                               InfoHelper.ConvertObjectToString(obj.Startup)
                                                                               ))
            Return True
        Catch ex As Exception
            LoggingHelper.LogException(ex, 5011)
            Throw New Exception(InfoHelper.CheckError(ex.Message))
        End Try
    End Function

    Public Shared Function UpdateObjectBLOB(ByRef trans_ As SqlClient.SqlTransaction, ByVal obj As SolutionObjectInfo, ByVal licenseID_ As String, ByVal solution_ As String) As Boolean
        ' Backs up the current row, then overwrites every non-key column. Type and Name select the
        ' row and are not changed.
        BackupObjectBLOB(trans_, obj.Type, obj.Name)
        ' The SQL is built outside the Try, so a conversion error while formatting reaches the
        ' caller unlogged and without CheckError.
        Dim sql As String = String.Format("UPDATE [Xpress Object] SET [Version]={2},[Modified]={3},[ID]={4},[VersionList]={5},[MetaData]={6},[Solution]={7},[Virtual]={8},[Protected]={9},[Startup]={10} WHERE [Type]={0} AND [Name]={1};",
                                                                        InfoHelper.ConvertObjectToString(obj.Type),
                                                                        InfoHelper.ConvertObjectToString(obj.Name),
                                                                        InfoHelper.ConvertObjectToString(licenseID_),
                                                                        InfoHelper.ConvertObjectToString(obj.Modified),
                                                                        InfoHelper.ConvertObjectToString(obj.ID),
                                                                        InfoHelper.ConvertObjectToString(obj.VersionList),
                                                                        InfoHelper.ConvertObjectToString(obj.MetaData, "BigText", True),
                                                                        InfoHelper.ConvertObjectToString(solution_),
                                                                        InfoHelper.ConvertObjectToString(obj.Virtual),
                                                                        InfoHelper.ConvertObjectToString(obj.ProtectedObject),
                                                                        InfoHelper.ConvertObjectToString(obj.Startup))
        Try
            SqlHelper.ExecuteNonQuery(trans_, CommandType.Text, sql)
            Return True
        Catch ex As Exception
            LoggingHelper.LogException(ex, 5011)
            Throw New Exception(InfoHelper.CheckError(ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Same insert as the SolutionObjectInfo overload, taking an ObjectInfo. Overload resolution
    ''' picks this one by the argument type.
    ''' </summary>
    Public Shared Function InsertObjectBLOB(ByRef trans_ As SqlClient.SqlTransaction, ByVal obj As ObjectInfo, ByVal licenseID_ As String, ByVal solution_ As String) As Boolean
        Try
            SqlHelper.ExecuteNonQuery(trans_, CommandType.Text, String.Format("INSERT INTO [Xpress Object] (Type,Name,Version,Modified,ID,VersionList,MetaData,Solution,Virtual,Protected,Startup) VALUES ({0},{1},{2},{3},{4},{5},{6},{7},{8},{9},{10});",
                                                                               InfoHelper.ConvertObjectToString(obj.Type),
                                                                               InfoHelper.ConvertObjectToString(obj.Name),
                                                                               InfoHelper.ConvertObjectToString(licenseID_),
                                                                               InfoHelper.ConvertObjectToString(obj.Modified),
                                                                               InfoHelper.ConvertObjectToString(obj.ID),
                                                                               InfoHelper.ConvertObjectToString(obj.VersionList),
                                                                               InfoHelper.ConvertObjectToString(obj.MetaData, "BigText", True),
                                                                               InfoHelper.ConvertObjectToString(solution_),
                                                                               InfoHelper.ConvertObjectToString(obj.Virtual),
                                                                               InfoHelper.ConvertObjectToString(obj.ProtectedObject),
                                                                               InfoHelper.ConvertObjectToString(obj.Startup)
                                                                               ))
            Return True
        Catch ex As Exception
            LoggingHelper.LogException(ex, 5011)
            Throw New Exception(InfoHelper.CheckError(ex.Message))
        End Try
    End Function

    Public Shared Function UpdateObjectBLOB(ByRef trans_ As SqlClient.SqlTransaction, ByVal obj As ObjectInfo, ByVal licenseID_ As String, ByVal solution_ As String) As Boolean
        ' RollbackObject calls this overload. The backup taken here therefore saves the state
        ' being replaced, so a rollback can itself be undone from the backups.
        BackupObjectBLOB(trans_, obj.Type, obj.Name)
        Dim sql As String = String.Format("UPDATE [Xpress Object] SET [Version]={2},[Modified]={3},[ID]={4},[VersionList]={5},[MetaData]={6},[Solution]={7},[Virtual]={8},[Protected]={9},[Startup]={10} WHERE [Type]={0} AND [Name]={1};",
                                                                        InfoHelper.ConvertObjectToString(obj.Type),
                                                                        InfoHelper.ConvertObjectToString(obj.Name),
                                                                        InfoHelper.ConvertObjectToString(licenseID_),
                                                                        InfoHelper.ConvertObjectToString(obj.Modified),
                                                                        InfoHelper.ConvertObjectToString(obj.ID),
                                                                        InfoHelper.ConvertObjectToString(obj.VersionList),
                                                                        InfoHelper.ConvertObjectToString(obj.MetaData, "BigText", True),
                                                                        InfoHelper.ConvertObjectToString(solution_),
                                                                        InfoHelper.ConvertObjectToString(obj.Virtual),
                                                                        InfoHelper.ConvertObjectToString(obj.ProtectedObject),
                                                                        InfoHelper.ConvertObjectToString(obj.Startup))
        Try
            SqlHelper.ExecuteNonQuery(trans_, CommandType.Text, sql)
            Return True
        Catch ex As Exception
            LoggingHelper.LogException(ex, 5011)
            Throw New Exception(InfoHelper.CheckError(ex.Message))
        End Try
    End Function

#End Region

#Region "Object Backup"
    ''' <summary>
    ''' Copies an object's current row into the backup table, stamped with the current date and
    ''' time. It returns True after the copy and False when skipped or failed, and it never throws,
    ''' so callers keep going.
    ''' </summary>
    Public Shared Function BackupObjectBLOB(ByRef trans_ As SqlClient.SqlTransaction, ByVal type_ As String, ByVal id_ As String) As Boolean

        ' Objects whose name contains "VP$" or "VT$" are never backed up.
        If id_.Contains("VP$") Or id_.Contains("VT$") Then
            Return False
        End If

        Try
            ' Errors in this check are swallowed on purpose. The backup then continues as if
            ' backups were enabled.
            Try
                'Check if this solution had backups disabled in the solution setup
                Dim check As SqlClient.SqlDataReader = SqlHelper.ExecuteReader(trans_, CommandType.Text, String.Format("SELECT ISNULL([Disable Backups],0) FROM [Xpress Solution Setup] INNER JOIN [Xpress Object] ON [Xpress Solution Setup].[Name]=[Solution] WHERE Type='{0}' AND [Xpress Object].[Name]='{1}'",
                                                                               SecurityHelper.SanitizeSQL(type_),
                                                                               SecurityHelper.SanitizeSQL(id_)))
                'If yes we stop here, no backup is added
                If check.HasRows Then
                    If check.Read() Then
                        ' The flag is compared with both 1 and True, so it works whether the
                        ' driver returns an integer or a Boolean.
                        If check(0) = 1 Or check(0) = True Then
                            CloseReader(check)
                            Return False
                        End If
                        CloseReader(check)
                    End If
                End If
                CloseReader(check)
            Catch ignore As Exception
                'Do notihing
            End Try
            'Remove duplicate backup if present
            SqlHelper.ExecuteNonQuery(trans_, CommandType.Text, String.Format("DELETE FROM [dbo].[Xpress Object Backup] WHERE Type='{0}' AND [Name]='{1}' AND [Modified]={2} AND [Solution]=(SELECT Solution FROM [Xpress Object] WHERE Type='{0}' AND [Name]='{1}') AND [Solution Version]=(SELECT [Version] FROM [Xpress Solution] WHERE Name=(SELECT Solution FROM [Xpress Object] WHERE Type='{0}' AND [Name]='{1}'));",
                                                                               SecurityHelper.SanitizeSQL(type_),
                                                                               SecurityHelper.SanitizeSQL(id_),
                                                                               InfoHelper.ConvertObjectToString(Now())))


            'Backup the object
            SqlHelper.ExecuteNonQuery(trans_, CommandType.Text, String.Format("INSERT INTO [dbo].[Xpress Object Backup] ([Type],[Name],[Version],[Modified],[ID],[VersionList],[MetaData],[Solution],[Virtual],[Protected],[Startup],[Linked],[Customized],[Time],[Solution Version]) (SELECT [Type],[Name],[Version],{2},[ID],[VersionList],[MetaData],[Solution],[Virtual],[Protected],[Startup],[Linked],[Customized],'{3}',(SELECT [Version] FROM [Xpress Solution] WHERE Name=[Xpress Object].Solution) FROM [Xpress Object] WHERE Type='{0}' AND [Name]='{1}');",
                                                                               SecurityHelper.SanitizeSQL(type_),
                                                                               SecurityHelper.SanitizeSQL(id_),
                                                                               InfoHelper.ConvertObjectToString(Now()),
                                                                               Now.ToString("HH:mm:ss")
                                                                               ))
            Return True
        Catch ex As Exception
            LoggingHelper.LogException(ex, 5015)
            'Do not throw error, this allows the system to change the object even if it is unable to backup the object.
            Return False
        End Try
    End Function
#End Region

#Region "Layout"

    ''' <summary>
    ''' Returns the stored layout for a user and page, or "" when there is no row. Failures are
    ''' logged and rethrown.
    ''' </summary>
    Public Shared Function SelectUserLayout(ByRef trans_ As SqlClient.SqlTransaction, ByVal username_ As String, ByVal page_ As String) As String
        Dim reader As SqlClient.SqlDataReader
        Dim result As String = ""
        Try
            reader = SqlHelper.ExecuteReader(trans_, CommandType.Text, String.Format("SELECT [Layout] FROM [Xpress User Layout] WHERE [Username]='{0}' AND [Page Name]='{1}';",
                                                                                     SecurityHelper.SanitizeSQL(username_),
                                                                                     SecurityHelper.SanitizeSQL(page_)))
            If reader.HasRows Then
                If reader.Read Then
                    result = reader(0)
                End If
            End If
            CloseReader(reader)
            Return result
        Catch ex As Exception
            CloseReader(reader)
            LoggingHelper.LogException(ex, 5012)
            Throw New Exception(InfoHelper.CheckError(ex.Message))
        End Try
    End Function

    'Update User Layout
    Public Shared Function UpdateUserLayout(ByRef trans_ As SqlClient.SqlTransaction,
                                            ByVal layout_ As String,
                                            ByVal username_ As String,
                                            ByVal page_ As String) As Boolean
        Try
            ' This only updates a row that already exists. With no layout row, nothing changes and
            ' True is returned, so new layouts have to go through InsertUserLayout.
            SqlHelper.ExecuteNonQuery(trans_, CommandType.Text, String.Format("UPDATE [Xpress User Layout] SET [Layout]='{2}' WHERE [Username]='{0}' AND [Page Name]='{1}';",
                                                                                       SecurityHelper.SanitizeSQL(username_),
                                                                                       SecurityHelper.SanitizeSQL(page_),
                                                                                       SecurityHelper.SanitizeSQL(layout_)))
            Return True
        Catch ex As Exception
            LoggingHelper.LogException(ex, 5013)
            Throw New Exception(InfoHelper.CheckError(ex.Message))
        End Try
    End Function

    Public Shared Function InsertUserLayout(ByRef trans_ As SqlClient.SqlTransaction, ByVal layout_ As String, ByVal username_ As String, ByVal page_ As String) As Boolean
        Try
            ' The user name becomes a literal through ConvertObjectToString, while page and layout
            ' are sanitized and quoted by the format string. Two quoting paths are mixed in this
            ' one statement.
            SqlHelper.ExecuteNonQuery(trans_, CommandType.Text, String.Format("INSERT INTO [Xpress User Layout] ([Username],[Page Name],[Layout]) VALUES ({0},'{1}','{2}');",
                                                                               InfoHelper.ConvertObjectToString(username_),
                                                                               SecurityHelper.SanitizeSQL(page_),
                                                                               SecurityHelper.SanitizeSQL(layout_)))
            Return True
        Catch ex As Exception
            LoggingHelper.LogException(ex, 5013)
            Throw New Exception(InfoHelper.CheckError(ex.Message))
        End Try
    End Function

    Public Shared Function DeleteUserLayout(ByRef trans_ As SqlClient.SqlTransaction, ByVal username_ As String, ByVal page_ As String) As Boolean
        Try
            ' Both key values are converted to literals, so neither placeholder is quoted.
            ' Deleting a layout that does not exist still returns True.
            SqlHelper.ExecuteNonQuery(trans_, CommandType.Text, String.Format("DELETE FROM [Xpress User Layout] WHERE [Username]={0} AND [Page Name]={1};",
                                                                               InfoHelper.ConvertObjectToString(username_),
                                                                               InfoHelper.ConvertObjectToString(page_)))
            Return True
        Catch ex As Exception
            LoggingHelper.LogException(ex, 5013)
            Throw New Exception(InfoHelper.CheckError(ex.Message))
        End Try
    End Function

#End Region

#Region "Update object Status"

    Public Shared Function UpdateCustomized(ByRef trans_ As SqlClient.SqlTransaction,
                                        ByVal type_ As String,
                                        ByVal id_ As String) As Boolean
        Try
            ' Marks the object as customized without taking a backup first, unlike
            ' UpdateObjectBLOB. Failures are logged without a code and rethrown.
            SqlHelper.ExecuteNonQuery(trans_, CommandType.Text, String.Format("UPDATE [Xpress Object] SET [Customized]=1 WHERE [Type]='{0}' AND [Name]='{1}';",
                                                                                       SecurityHelper.SanitizeSQL(type_),
                                                                                       SecurityHelper.SanitizeSQL(id_)))
            Return True
        Catch ex As Exception
            LoggingHelper.LogException(ex)
            Throw New Exception(InfoHelper.CheckError(ex.Message))
        End Try
    End Function

#End Region

#Region "Solution Generation"
    ''' <summary>
    ''' Builds a publishable package from the solution's setup row, its objects and the
    ''' configuration records tied to it. Every step runs through FindSet in the caller's
    ''' transaction.
    ''' </summary>
    Public Shared Function GenerateSolutionForPublish(ByVal id_ As String, ByVal version_ As String, ByVal notes_ As String, ByRef trans_ As Object, ByRef lic_ As LicenseInfo) As SolutionInfo
        Dim result As New SolutionInfo
        Try
            ' The solution id is placed directly into the view text as CONST(...). If a setup
            ' matches more than once, only the first is used.
            Dim setups As List(Of RecordInfo) = FindSet("Xpress Solution Setup", "WHERE(Name=CONST(" & id_ & "))", trans_, lic_)
            If setups.Count = 0 Then Throw New Exception("Solution " & id_ & " was not found on the solution provider.")
            Dim recSetup As RecordInfo = setups(0)
            result.Name = CStr(recSetup.GetValue("Name"))
            result.Version = version_
            result.URL = CStr(recSetup.GetValue("URL"))
            result.Description = CStr(recSetup.GetValue("Description"))
            result.SupportEmail = CStr(recSetup.GetValue("Support Email"))
            result.Partner = lic_.ClientName
            result.LicensePart = CStr(recSetup.GetValue("License Part"))

            ' Name, Version, URL and License Part are required. Description and Support Email may
            ' be empty.
            If result.Name = "" Or _
               result.Version = "" Or _
               result.URL = "" Or _
               result.LicensePart = "" _
            Then Throw New Exception("Solution details missing.")

            result.UpdateText = "Sucessfully updated " & result.Name & " Solution"

            'Ensure license part set for solution is correct and the client is a developer of that part in their license
            For Each part As PartInfo In lic_.AvailableParts.AvailableParts
                If part.ID = result.LicensePart Then
                    If part.Developer.ToLower = "true" Then
                        Exit For
                    Else
                        Throw New Exception("Solution provider is not authorized to provide this solution.")
                    End If
                End If
            Next

            'Get objects for solution
            Dim headerLimits As New List(Of String)
            headerLimits.Add("MetaData")
            ' MetaData is listed in CalculatedFields, which is how FindSet is asked for a column
            ' that is read back below. Objects come sorted by Type and then ID.
            Dim recObjects As List(Of RecordInfo) = FindSet("Xpress Object", "SORTING(Type,ID) WHERE(Solution=CONST(" & id_ & "))", trans_, lic_, headerLimits)

            'Add objects
            For Each recObject As RecordInfo In recObjects
                Dim objInfo As New SolutionObjectInfo
                objInfo.Type = CStr(recObject.GetValue("Type"))
                objInfo.Name = CStr(recObject.GetValue("Name"))
                objInfo.Version = CStr(recObject.GetValue("Version"))
                ' CDate and CInt raise a cast error on NULL, so one object without Modified or ID
                ' aborts the whole package.
                objInfo.Modified = CDate(recObject.GetValue("Modified"))
                objInfo.ID = CInt(recObject.GetValue("ID"))
                objInfo.VersionList = CStr(recObject.GetValue("VersionList"))
                objInfo.MetaData = CStr(recObject.GetValue("MetaData"))
                ' Only the three flags are checked for NULL. A NULL flag keeps the default value
                ' of SolutionObjectInfo.
                If Not IsDBNull(recObject.GetValue("Virtual")) Then
                    objInfo.Virtual = CBool(recObject.GetValue("Virtual"))
                End If
                If Not IsDBNull(recObject.GetValue("Protected")) Then
                    objInfo.ProtectedObject = CBool(recObject.GetValue("Protected"))
                End If
                If Not IsDBNull(recObject.GetValue("Startup")) Then
                    objInfo.Startup = CBool(recObject.GetValue("Startup"))
                End If
                result.Objects.Add(objInfo)
            Next

            'Add records
            For Each recObject As RecordInfo In recObjects
                Dim recSet As Object

                'Primary Key
                recSet = FindSet("Xpress Foreign Key", "WHERE(Table=CONST(" + recObject.GetValue("Name") + "))", trans_, lic_)
                result.Records.AddRange(recSet)

                'Secondary Key
                recSet = FindSet("Xpress Foreign Key", "WHERE(Foreign Table=CONST(" + recObject.GetValue("Name") + "))", trans_, lic_)
                result.Records.AddRange(recSet)
            Next

            Dim recSetList As List(Of RecordInfo)

            'Roles
            recSetList = FindSet("Xpress Role", "WHERE(Solution=CONST(" & id_ & "))", trans_, lic_)
            result.Records.AddRange(recSetList)
            For Each recObject As RecordInfo In recSetList
                Dim recSet As Object
                recSet = FindSet("Xpress Role Home Part", "WHERE(Role=CONST(" + recObject.GetValue("Code") + "))", trans_, lic_)
                result.Records.AddRange(recSet)
                recSet = FindSet("Xpress Menu Group", "WHERE(Role=CONST(" + recObject.GetValue("Code") + "))", trans_, lic_)
                result.Records.AddRange(recSet)
                recSet = FindSet("Xpress Menu Item", "WHERE(Role=CONST(" + recObject.GetValue("Code") + "))", trans_, lic_)
                result.Records.AddRange(recSet)
            Next

            'Security Roles
            recSetList = FindSet("Xpress Security Role", "WHERE(Solution=CONST(" & id_ & "))", trans_, lic_)
            result.Records.AddRange(recSetList)
            For Each recObject As RecordInfo In recSetList
                Dim recSet As Object
                recSet = FindSet("Xpress Security Line", "WHERE(Role=CONST(" + recObject.GetValue("Code") + "))", trans_, lic_)
                result.Records.AddRange(recSet)
                recSet = FindSet("Xpress Record Security", "WHERE(Security Role=CONST(" + recObject.GetValue("Code") + "))", trans_, lic_)
                result.Records.AddRange(recSet)
            Next

            'Offline Objects
            recSetList = FindSet("Xpress Offline Object", "WHERE(Solution=CONST(" & id_ & "))", trans_, lic_)
            result.Records.AddRange(recSetList)

            'Global Search
            recSetList = FindSet("Xpress Global Search Setup", "WHERE(Solution=CONST(" & id_ & "))", trans_, lic_)
            result.Records.AddRange(recSetList)

            'Tours
            recSetList = FindSet("Xpress Tour Header", "WHERE(Solution=CONST(" & id_ & "))", trans_, lic_)
            result.Records.AddRange(recSetList)
            For Each recObject As RecordInfo In recSetList
                Dim recSet As Object
                recSet = FindSet("Xpress Tour Line", "WHERE(Page Name=CONST(" + recObject.GetValue("Page Name") + "))", trans_, lic_)
                result.Records.AddRange(recSet)
            Next
        Catch ex As Exception
            LoggingHelper.LogException(ex)
            Throw ex
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Opens its own transaction from connString_, loads the provider's BASE license into lic_, and
    ''' returns the newest published version's package, deserialized from JSON. The Finally block
    ''' always releases the connection and transaction, and nothing is committed.
    ''' </summary>
    Public Shared Function GenerateSolution(ByVal id_ As String, ByRef trans_ As Object, ByRef conn_ As Object, ByRef lic_ As LicenseInfo, connString_ As String) As SolutionInfo

        Dim result As New SolutionInfo
        Try
            Dim user As String = InfoHelper.GetUserFromConnection(connString_)
            Call GetTransaction(user, conn_, trans_, connString_)
            Dim info As String = ""
            ' base_ True forces the BASE license, so info is never filled here.
            Dim license As String = GetLicense(trans_, user, info, True)
            lic_ = CompilationHelper.UnCompileLicenseInfo(license)

            Dim setups As List(Of RecordInfo) = FindSet("Xpress Solution Setup", "WHERE(Name=CONST(" & id_ & "))", trans_, lic_)
            If setups.Count = 0 Then Throw New Exception("Solution " & id_ & " was not found on the solution provider.")


            'Get Latest version
            Dim calc As New List(Of String)
            calc.Add("Objects")
            ' Sorting by ID in descending order puts the latest published version first. For
            ' example, published IDs 3, 7 and 5 give Item(0) with ID 7.
            Dim latest As List(Of RecordInfo) = FindSet("Xpress Solution Version", "SORTING(ID) ORDER(Descending) WHERE(Solution=CONST(" & id_ & "), Published=CONST(1))", trans_, lic_, calc)

            If latest.Count = 0 Then Throw New Exception("Solution " & id_ & " was not found on the solution provider.")

            Dim obj As RecordInfo = latest.Item(0)
            Dim ser As New System.Web.Script.Serialization.JavaScriptSerializer
            ' The serializer's default length limit would reject large packages, so it is raised
            ' to the Integer maximum.
            ser.MaxJsonLength = Integer.MaxValue
            ' The object created at the start is replaced entirely by the deserialized package.
            result = ser.Deserialize(Of SolutionInfo)(obj.GetValue("Objects"))

            ' The license-part check uses the BASE license loaded above against the part stored in
            ' the package.
            For Each part As PartInfo In lic_.AvailableParts.AvailableParts
                If part.ID = result.LicensePart Then
                    If part.Developer.ToLower = "true" Then
                        Exit For
                    Else
                        Throw New Exception("Solution provider is not authorized to provide this solution.")
                    End If
                End If
            Next
        Catch ex As Exception
            LoggingHelper.LogException(ex)
            Throw ex
        Finally
            ClearTransaction(conn_, trans_)
        End Try

        Return result
    End Function

#End Region

    ''' <summary>
    ''' Exports the objects selected by view_. It returns raw metadata, or decoded definitions when
    ''' src_ is set.
    ''' </summary>
    Public Shared Function ExportObjects(ByVal view_ As String, ByVal src_ As Boolean, ByRef trans_ As Object, ByRef lic_ As LicenseInfo) As ObjectsInfo
        Dim result As New ObjectsInfo
        Try
            'Get objects for solution
            Dim headerLimits As New List(Of String)
            headerLimits.Add("MetaData")
            Dim recObjects As List(Of RecordInfo) = FindSet("Xpress Object", view_, trans_, lic_, headerLimits)

            If recObjects.Count = 0 Then Throw New Exception("There is nothing to export.")

            'Add objects
            For Each recObject As RecordInfo In recObjects
                ' With src_ False, export is True, so every object carries its raw MetaData and
                ' the block below is skipped.
                Dim objInfo As ObjectInfo = ConvertObject(recObject, lic_, Not src_)
                result.Objects.Add(objInfo)

                ' With src_ True, a licensed part and a non-virtual object, ObjectInfo.MetaData
                ' stays empty and the decoded definition is added instead. With src_ True but no
                ' matching part, the raw metadata is kept and nothing is decoded.
                If Not lic_.GetPart(objInfo.Version) Is Nothing And src_ And Not objInfo.Virtual Then
                    'Get the obviously non-dev object names
                    If objInfo.Type = "TABL" Then
                        Dim table As TableInfo = CompilationHelper.UnCompileTableInfo(recObject.GetValue("MetaData"), lic_)
                        result.Tables.Add(table)
                    End If
                    If objInfo.Type = "PAGE" Then
                        Dim page As PageInfo = CompilationHelper.UnCompilePageInfo(recObject.GetValue("MetaData"), lic_)
                        result.Pages.Add(page)
                    End If
                    If objInfo.Type = "CODE" Then
                        Dim codemodule As CodeModuleInfo = CompilationHelper.UnCompileCodeModuleInfo(recObject.GetValue("MetaData"), lic_)
                        result.CodeModules.Add(codemodule)
                    End If
                End If

            Next

        Catch ex As Exception
            Throw ex
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Same as ExportObjects, except that rows are read from the object backup table.
    ''' </summary>
    Public Shared Function ExportObjectBackup(ByVal view_ As String, ByVal src_ As Boolean, ByRef trans_ As Object, ByRef lic_ As LicenseInfo) As ObjectsInfo
        Dim result As New ObjectsInfo
        Try
            'Get objects for solution
            Dim headerLimits As New List(Of String)
            headerLimits.Add("MetaData")
            Dim recObjects As List(Of RecordInfo) = FindSet("Xpress Object Backup", view_, trans_, lic_, headerLimits)

            If recObjects.Count = 0 Then Throw New Exception("There is nothing to export.")

            'Add objects
            For Each recObject As RecordInfo In recObjects
                Dim objInfo As ObjectInfo = ConvertObject(recObject, lic_, Not src_)
                result.Objects.Add(objInfo)

                If Not lic_.GetPart(objInfo.Version) Is Nothing And src_ And Not objInfo.Virtual Then
                    'Get the obviously non-dev object names
                    If objInfo.Type = "TABL" Then
                        Dim table As TableInfo = CompilationHelper.UnCompileTableInfo(recObject.GetValue("MetaData"), lic_)
                        result.Tables.Add(table)
                    End If
                    If objInfo.Type = "PAGE" Then
                        Dim page As PageInfo = CompilationHelper.UnCompilePageInfo(recObject.GetValue("MetaData"), lic_)
                        result.Pages.Add(page)
                    End If
                    If objInfo.Type = "CODE" Then
                        Dim codemodule As CodeModuleInfo = CompilationHelper.UnCompileCodeModuleInfo(recObject.GetValue("MetaData"), lic_)
                        result.CodeModules.Add(codemodule)
                    End If
                End If

            Next

        Catch ex As Exception
            Throw ex
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Restores the first backup row matching view_ and refreshes caches. The function declares no
    ''' return type and returns Nothing.
    ''' </summary>
    Public Shared Function RollbackObject(ByVal view_ As String, ByRef trans_ As Object, ByRef lic_ As LicenseInfo, ByVal instance_ As String, ByRef tcache_ As Collection, ByRef pcache_ As Collection, ByRef ccache_ As Collection)

        Try
            'Get objects for solution
            Dim headerLimits As New List(Of String)
            headerLimits.Add("MetaData")
            Dim recObjects As List(Of RecordInfo) = FindSet("Xpress Object Backup", view_, trans_, lic_, headerLimits)

            If recObjects.Count = 0 Then Throw New Exception("Could not locate the backup.")

            Dim recObject As RecordInfo = recObjects.Item(0)
            ' export is True, so MetaData is always copied from the backup, whether or not the
            ' part is licensed.
            Dim rollbackObj As ObjectInfo = ConvertObject(recObject, lic_, True)

            If rollbackObj.Type = "TABL" Then
                Dim data As New TableData(trans_, lic_)
                Dim table As TableInfo = CompilationHelper.UnCompileTableInfo(recObject.GetValue("MetaData"), lic_)
                ' A table definition is applied through TableData.UpdateTable before its cached
                ' copy is dropped. Pages and code modules only have their cache entries removed.
                data.UpdateTable(table, False)
                CacheHelper.RemoveTableFromCache(instance_, table.Name, tcache_)
            End If
            If rollbackObj.Type = "PAGE" Then
                CacheHelper.RemovePageFromCache(instance_, CStr(recObject.GetValue("Name")), pcache_)
            End If
            If rollbackObj.Type = "CODE" Then
                CacheHelper.RemoveCodeModuleFromCache(instance_, CStr(recObject.GetValue("Name")), ccache_)
            End If
            ' The backup's Version and Solution are passed back unchanged, so the live row gets
            ' the backed-up values. The overload first backs up the current row.
            UpdateObjectBLOB(trans_, rollbackObj, rollbackObj.Version, rollbackObj.Solution)

        Catch ex As Exception
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' Maps an object record to ObjectInfo. export is the caller's choice to include metadata for
    ''' licensed parts.
    ''' </summary>
    Public Shared Function ConvertObject(ByVal obj As RecordInfo, ByVal lic As LicenseInfo, ByVal export As Boolean) As ObjectInfo
        Dim objInfo As New ObjectInfo
        objInfo.Type = CStr(obj.GetValue("Type"))
        objInfo.Name = CStr(obj.GetValue("Name"))
        objInfo.Version = CStr(obj.GetValue("Version"))
        objInfo.Modified = CDate(obj.GetValue("Modified"))
        objInfo.ID = CInt(obj.GetValue("ID"))
        objInfo.VersionList = CStr(obj.GetValue("VersionList"))
        objInfo.Solution = CStr(obj.GetValue("Solution"))

        ' MetaData is copied when Version does not name a part in the license, or when export is
        ' True. Otherwise it is left empty.
        If lic.GetPart(objInfo.Version) Is Nothing Or export Then
            objInfo.MetaData = CStr(obj.GetValue("MetaData"))
        End If

        ' A NULL flag keeps the default of ObjectInfo. A NULL Modified or ID instead throws in the
        ' cast above.
        If Not IsDBNull(obj.GetValue("Virtual")) Then
            objInfo.Virtual = CBool(obj.GetValue("Virtual"))
        End If

        If Not IsDBNull(obj.GetValue("Protected")) Then
            objInfo.ProtectedObject = CBool(obj.GetValue("Protected"))
        End If

        If Not IsDBNull(obj.GetValue("Startup")) Then
            objInfo.Startup = CBool(obj.GetValue("Startup"))
        End If

        Return objInfo
    End Function
    ''' <summary>
    ''' Opens its own transaction, checks the solution, and returns a two-element array holding the
    ''' latest published version and an HTML notes fragment. The Finally block always releases the
    ''' connection and transaction.
    ''' </summary>
    Public Shared Function SolutionVersion(ByVal id_ As String, ByRef trans_ As Object, ByRef conn_ As Object, ByRef lic_ As LicenseInfo, connString_ As String) As String()

        Try
            Dim user As String = InfoHelper.GetUserFromConnection(connString_)
            Call GetTransaction(user, conn_, trans_, connString_)
            Dim info As String = ""
            Dim license As String = GetLicense(trans_, user, info, True)
            lic_ = CompilationHelper.UnCompileLicenseInfo(license)

            Dim setups As List(Of RecordInfo) = FindSet("Xpress Solution Setup", "WHERE(Name=CONST(" & id_ & "))", trans_, lic_)
            If setups.Count = 0 Then Throw New Exception("Solution " & id_ & " was not found on the solution provider.")

            'Get Latest version
            Dim calc As New List(Of String)
            calc.Add("Objects")
            Dim latest As List(Of RecordInfo) = FindSet("Xpress Solution Version", "SORTING(ID) ORDER(Descending) WHERE(Solution=CONST(" & id_ & "), Published=CONST(1))", trans_, lic_, calc)

            If latest.Count = 0 Then Throw New Exception("Solution " & id_ & " was not found on the solution provider.")

            Dim recVersion As RecordInfo = latest.Item(0)
            Dim updateNotes As String = ""
            ' For example, notes of "Bug fixes" produce "<p>New in this version:<br/>Bug
            ' fixes</p>". Without notes, the second element is "".
            If Not recVersion.GetValue("Update Notes") Is Nothing Then updateNotes = "<p>New in this version:<br/>" + recVersion.GetValue("Update Notes") + "</p>"
            Return {recVersion.GetValue("Version"), updateNotes}

        Catch ex As Exception
            LoggingHelper.LogException(ex)
            Throw ex
        Finally
            ClearTransaction(conn_, trans_)
        End Try

    End Function
#Region "Data Access"

    ''' <summary>
    ''' Wraps RecordData.FindSet. It builds a RecordSetInfo for the table with the view text and any
    ''' requested calculated fields, in whatever transaction object the caller holds.
    ''' </summary>
    Public Shared Function FindSet(ByVal table_ As String, ByVal view_ As String, ByVal trans_ As Object, ByVal lic_ As LicenseInfo, Optional ByVal calcFields_ As List(Of String) = Nothing) As List(Of RecordInfo)
        Dim data As New RecordData(trans_, lic_)
        Dim rst As New RecordSetInfo(table_)
        rst.View = view_
        If Not calcFields_ Is Nothing Then
            rst.CalculatedFields = calcFields_
        End If

        Dim recList As List(Of RecordInfo) = data.FindSet(rst)
        ' The results are copied into a new list, so callers can add to or change it without
        ' touching the list RecordData returned.
        Dim recSet As New List(Of RecordInfo)
        For Each rec As RecordInfo In recList
            recSet.Add(rec)
        Next
        Return recSet
    End Function

#End Region


End Class
