' Turns TableInfo descriptions into SQL Server objects through SMO: base tables with columns and
' indexes, a companion "View$" view per table that adds flow-field columns, and helper sub-views
' for aggregate flow fields. It also renames and drops tables, rebuilds table metadata records
' from existing tables, and syncs logins, role memberships and grants. Every method relies on the
' SqlTransaction given to the constructor for the database name, data source and connection
' string. SMO work runs either on a server set through SetServer or on a connection opened by
' Connect, which begins its own transaction that Disconnect later commits or rolls back.
' CreateTable and UpdateTable share one path: UpdatePrimaryKey marks key columns, FillTable or
' FillTableForUpdate and FillTableForUpdate2 shape the SMO table, and UpdateTableView rebuilds the
' views through CreateTableView and UpdateSubViews. The AddFlowFields and RowVersions flags are
' instance state that those steps read.
Imports System.Data.SqlClient
Imports Microsoft.SqlServer.Management.Common
Imports Microsoft.SqlServer.Management.Smo
Imports Bravovo.Framework.InfoLayer
Imports Bravovo.Framework.LoggingLayer


''' <summary>
''' Class to create, change and delete tables
''' </summary>
Public Class TableData

    ''' <summary>
    ''' Checked for Nothing in the constructor. Its Connection supplies the database name used with
    ''' l_server.Databases, plus the data source and connection string for Connect. RenameTable,
    ''' GetDependencies and the record helpers also run their SQL directly on this transaction.
    ''' </summary>
    Dim m_transaction As SqlTransaction
    ''' <summary>
    ''' Only passed on to DataHelper.GetTable, RecordData and CompilationHelper; never read here.
    ''' </summary>
    Dim m_license As LicenseInfo

    ''' <summary>
    ''' Stays Nothing until SetServer is called. While it is Nothing, every method that checks it
    ''' opens a connection with Connect and closes it again with Disconnect before returning.
    ''' </summary>
    Dim m_server As Server

    ''' <summary>
    ''' Initializes a new instance of the <see cref="TableData"></see> class.
    ''' </summary>
    ''' <param name="trans_">The database transaction.</param>
    ''' <param name="license_">The license information.</param>
    Public Sub New(ByRef trans_ As SqlTransaction, license_ As LicenseInfo)

        ' Every method reads m_transaction.Connection, so a missing transaction is rejected here
        ' rather than failing later. The ByRef parameter is only stored, never reassigned.
        If trans_ Is Nothing Then
            Throw New Exception(Globals.GlobalLanguage("ERR_DBNOCONNECTION"))
        End If

        m_transaction = trans_
        m_license = license_

    End Sub


    ''' <summary>
    ''' Once a server is set, methods that check m_server use it as is and never commit or
    ''' disconnect it; the caller owns that connection and its transaction. DeleteTable, CreateUser
    ''' and CheckSecurity always open their own connection.
    ''' </summary>
    Public Sub SetServer(server_ As Object)
        ' The Object argument is converted to Server at run time, so an argument of any other type
        ' throws InvalidCastException here.
        m_server = server_
    End Sub

    ''' <summary>
    ''' True by default. When it is False, CreateTableView emits each flow field as an empty string
    ''' column named FF$&lt;column&gt; and builds no joins, so the view keeps the same column names
    ''' without any lookup cost.
    ''' </summary>
    Private m_addFlowfields As Boolean = True

    ''' <summary>
    ''' Gets or sets a value indicating whether [add flow fields].
    ''' </summary>
    ''' <value><c>true</c> if [add flow fields]; otherwise, <c>false</c>.</value>
    Public Property AddFlowFields As Boolean
        Get
            Return m_addFlowfields
        End Get
        Set(value As Boolean)
            m_addFlowfields = value
        End Set
    End Property


    ''' <summary>
    ''' False by default. When it is True, CreateTable adds a column named rowversion of SQL type
    ''' rowversion, and UpdateTable adds it only if it is missing. FillTableForUpdate never drops a
    ''' column with that name.
    ''' </summary>
    Private m_rowversions As Boolean = False

    ''' <summary>
    ''' Gets or sets a value indicating whether [row versions].
    ''' </summary>
    ''' <value><c>true</c> if [row versions]; otherwise, <c>false</c>.</value>
    Public Property RowVersions As Boolean
        Get
            Return m_rowversions
        End Get
        Set(value As Boolean)
            m_rowversions = value
        End Set
    End Property

    ''' <summary>
    ''' Creates the table.
    ''' </summary>
    ''' <param name="table_">The table.</param>
    Public Function CreateTable(table_ As TableInfo) As Boolean

        'Check if the table is created correctly
        If table_.Columns.Length = 0 Then
            ' Columns is an array and TableKeys a list, which is why one uses Length and the other
            ' Count. Both checks run before any connection is opened, so rejected input leaves the
            ' server untouched.
            Throw New Exception("Please add one or more columns to the table")
        End If

        If table_.TableKeys.Count = 0 Then
            Throw New Exception("Please add one or more keys to the table")
        End If

        ' Resets the PrimaryKey flags from the first key's column list. FillTable relies on these
        ' flags, through UpdateColumnProperties, to make the key columns NOT NULL.
        Call UpdatePrimaryKey(table_)

        'Connect with the database server
        Dim l_server As Server
        ' A server set through SetServer is used as it is. Otherwise Connect opens a new
        ' connection with an open transaction, which this method must end on every path.
        If m_server Is Nothing Then
            l_server = Connect()
        Else
            l_server = m_server
        End If

        Try

            ' SMO runs on its own connection, so the database is picked by the name of the
            ' transaction's database. That keeps both connections pointed at the same catalog.
            Dim l_db As Database = l_server.Databases(m_transaction.Connection.Database)

            ' A table with LinkedView is stored as a view named FriendlyName whose body is the
            ' LinkedView SELECT. No base table is created, but it still gets its View$ companion.
            If table_.LinkedView <> "" Then
                Dim v As New View(l_db, table_.FriendlyName)
                v.TextHeader = "CREATE VIEW [" & table_.FriendlyName & "] AS"
                v.TextBody = table_.LinkedView
                v.Create()

                ' Builds View$<FriendlyName> on top of the view just created. Then the method
                ' commits an owned connection and returns early.
                UpdateTableView(table_, l_db, l_server)

                'Disconnect from the database server
                If m_server Is Nothing Then
                    Disconnect(l_server, True)
                End If
                Return True
            End If
            ' The SMO Table exists only on the client until l_table.Create sends one CREATE TABLE
            ' statement that holds every column and index FillTable adds.
            Dim l_table As New Table(l_db, table_.FriendlyName)


            'Add all fields and keys in the table object


            If FillTable(table_, l_table) = False Then
                ' FillTable has already logged the cause. The rollback here is repeated by the
                ' Catch below, where Disconnect swallows errors, so the second call does not
                ' throw.
                If m_server Is Nothing Then
                    Disconnect(l_server, False)
                End If
                Throw New Exception(Globals.GlobalLanguage("ERR_DBDATALAYER"))
            End If


            'Create the table in the database
            l_table.Create()

            ' The statement runs on SMO's own SqlConnectionObject, the connection that Connect
            ' opened, so it reaches the table that Create just made.
            If m_rowversions Then
                ExecuteSQL(l_server.ConnectionContext.SqlConnectionObject, "ALTER TABLE [" & table_.FriendlyName & "] ADD rowversion rowversion NULL")
            End If

            ' Run after Create, because the view text selects base.* from the new table.
            UpdateTableView(table_, l_db, l_server)

            'Disconnect from the database server
            If m_server Is Nothing Then
                Disconnect(l_server, True)
            End If

        Catch ex As Exception
            LoggingHelper.LogException(ex, 5201)

            'Disconnect from the database server
            If m_server Is Nothing Then
                Disconnect(l_server, False)
            End If

            Throw ex
        End Try

        ' Every failure path throws, so when this function returns at all its result is True.
        Return True
    End Function

    ''' <summary>
    ''' Updates the table.
    ''' </summary>
    ''' <param name="table_">The table.</param>
    ''' <param name="skipKeys_">if set to <c>true</c> [skip keys_].</param>
    Public Function UpdateTable(table_ As TableInfo, Optional skipKeys_ As Boolean = False) As Boolean

        'Check if the table is created correctly
        If table_.Columns.Length = 0 Then
            Throw New Exception("Please add one or more columns to the table")
        End If

        If table_.TableKeys.Count = 0 Then
            Throw New Exception("Please add one or more keys to the table")
        End If

        ' The same preparation as in CreateTable. Key flags must be current before
        ' FillTableForUpdate compares the key columns.
        Call UpdatePrimaryKey(table_)

        'Connect with the database server
        Dim l_server As Server
        If m_server Is Nothing Then
            l_server = Connect()
        Else
            l_server = m_server
        End If

        Try

            Dim l_db As Database = l_server.Databases(m_transaction.Connection.Database)


            ' For a linked view, the view must already exist under FriendlyName. Its body is
            ' replaced through ALTER VIEW and no table columns are compared.
            If table_.LinkedView <> "" Then
                Dim l_view As View = l_db.Views(table_.FriendlyName)
                If l_view Is Nothing Then
                    If m_server Is Nothing Then
                        Disconnect(l_server, False)
                    End If
                    Throw New Exception(String.Format(Globals.GlobalLanguage("ERR_NOVIEW"), table_.Name))
                End If
                l_view.TextHeader = "ALTER VIEW [" & table_.FriendlyName & "] AS"
                l_view.TextBody = table_.LinkedView
                l_view.Alter()

                UpdateTableView(table_, l_db, l_server)

                'Disconnect from the database server
                If m_server Is Nothing Then
                    Disconnect(l_server, True)
                End If

                Return True
            End If

            ' The table is looked up under its current FriendlyName. If it still carries an old
            ' name, this lookup fails with ERR_NOTABLE, while columns are matched under their
            ' previous names through FriendlyXName.
            Dim l_table As Table = l_db.Tables(table_.FriendlyName)

            If l_table Is Nothing Then
                If m_server Is Nothing Then
                    Disconnect(l_server, False)
                End If
                Throw New Exception(String.Format(Globals.GlobalLanguage("ERR_NOTABLE"), table_.Name))
            End If

            ' SMO caches these collections. Refreshing them makes the comparisons below see the
            ' server's current indexes and columns, including those changed earlier on a shared
            ' server.
            l_table.Indexes.Refresh()
            l_table.ForeignKeys.Refresh()
            l_table.Columns.Refresh()
            l_table.Refresh()

            ' The update runs in two passes with an Alter after each. The first pass drops
            ' indexes, renames, retypes, adds and drops plain columns, drops computed ones and
            ' re-adds the primary key. The second pass then recreates computed columns and
            ' secondary indexes against the columns as already altered.
            If FillTableForUpdate(table_, l_table, skipKeys_) = False Then
                If m_server Is Nothing Then
                    Disconnect(l_server, False)
                End If
                Throw New Exception(Globals.GlobalLanguage("ERR_DBDATALAYER"))
            End If

            l_table.Alter()
            If FillTableForUpdate2(table_, l_table, skipKeys_) = False Then
                If m_server Is Nothing Then
                    Disconnect(l_server, False)
                End If
                Throw New Exception(Globals.GlobalLanguage("ERR_DBDATALAYER"))
            End If

            l_table.Alter()

            ' Checked against the refreshed column list, so the rowversion column is added only
            ' once.
            If m_rowversions And Not l_table.Columns.Contains("rowversion") Then
                ExecuteSQL(l_server.ConnectionContext.SqlConnectionObject, "ALTER TABLE [" & table_.FriendlyName & "] ADD rowversion rowversion NULL")
            End If

            UpdateTableView(table_, l_db, l_server)

            'Disconnect from the database server
            If m_server Is Nothing Then
                Disconnect(l_server, True)
            End If

        Catch ex As Exception
            LoggingHelper.LogException(ex, 5202)
            'Disconnect from the database server
            If m_server Is Nothing Then
                Disconnect(l_server, False)
            End If
            Throw ex
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Renames the table.
    ''' </summary>
    ''' <param name="table_">The table.</param>
    ''' <param name="oldName_">The old name_.</param>
    Public Function RenameTable(table_ As TableInfo, oldName_ As String) As Boolean

        ' An empty old name means there is nothing to rename, so the method returns True without
        ' touching the database.
        If oldName_ = "" Then
            Return True
        End If

        ' Rename a user-created object in the current database. 
        ' This stored procedure can be used to change the name of an index, table, column, alias data type, or user-defined function. 

        ' Note  If an object is renamed, you will have to manually change the routines that reference the object so that they reference the new name.

        Try
            ' The rename runs on the caller's transaction, not on an SMO connection, so it commits
            ' or rolls back with the caller's work. Both names go through SanitizeSQL before they
            ' are placed inside the N'' literals.
            SqlHelper.ExecuteNonQuery(m_transaction, CommandType.Text, "EXEC dbo.sp_rename @objname = N'" & SecurityHelper.SanitizeSQL(oldName_) & "', @newname = N'" & SecurityHelper.SanitizeSQL(table_.FriendlyName) & "', @objtype = N'OBJECT'")
        Catch ex As Exception
            ' Only the message translated by InfoHelper.CheckError is kept. The original exception
            ' is not attached as an inner exception.
            Throw New Exception(InfoHelper.CheckError(ex.Message))
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Deletes the table.
    ''' </summary>
    ''' <param name="table_">The table.</param>
    Public Function DeleteTable(table_ As TableInfo) As Boolean

        'Connect to the database server
        Dim l_server As Server = Connect()

        ' DeleteTable always opens its own connection through Connect, even when SetServer has
        ' been called, and always ends it with Disconnect.
        Try

            'Connect to the database that contains the table
            Dim l_db As Database = l_server.Databases(m_transaction.Connection.Database)

            Dim l_table As Table = l_db.Tables(table_.FriendlyName)
            If l_table Is Nothing Then
                Disconnect(l_server, False)
                Throw New Exception(String.Format(Globals.GlobalLanguage("ERR_NOTABLE"), table_.Name))
            End If

            ' The drops run on the connection with the transaction that Connect began, and they
            ' are committed only at the end. A failure in either drop rolls both back in the
            ' Catch.
            l_table.Drop()

            Dim l_view As View = l_db.Views("View$" & table_.FriendlyName)
            If l_view IsNot Nothing Then
                l_view.Drop()
            End If

            'Disconnect from the database server
            Disconnect(l_server, True)
        Catch ex As Exception
            ' Unwraps at most two levels of InnerException, so the exception logged and rethrown
            ' is the third one in the chain when that many exist. Deeper levels stay nested.
            If ex.InnerException IsNot Nothing Then
                ex = ex.InnerException
                If ex.InnerException IsNot Nothing Then
                    ex = ex.InnerException
                End If
            End If
            LoggingHelper.LogException(ex, 5203)
            Disconnect(l_server, False)
            Throw ex
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Creates the table view.
    ''' </summary>
    ''' <param name="table_">The table_.</param>
    ''' <param name="subviews">The subviews.</param>
    Public Function CreateTableView(table_ As TableInfo, ByRef subviews As List(Of String())) As String

        ' Builds text of the form "SELECT base.*<extra columns> FROM [T] AS base <joins> [WHERE
        ' ...]". Each flow field or lookup display column adds one select column named
        ' [FF$<column>].
        Dim l_select As String = "SELECT"
        Dim l_fields As String = "base.*"
        Dim l_from As String = "FROM [" & table_.FriendlyName & "] AS base"
        Dim l_where As String = ""

        ' Maps a join key (the table reference plus its WHERE text) to the alias that serves it.
        ' Two flow fields that read the same source under the same filter share one join. VB
        ' Collection keys compare without regard to case.
        Dim l_refs As New Collection

        ' Incremented once per flow field processed, even when an existing alias is reused, so
        ' alias numbers can skip values.
        Dim l_refnr As Integer = 1
        'Loop through all columns to add flowfields
        For Each l_column As ColumnInfo In table_.Columns
            ' Options is defaulted so the later Options.Contains("flownull:...") check never runs
            ' on Nothing.
            l_column.Options = InfoHelper.DefaultValue(l_column.Options, "")

            ' Columns without a flow field or lookup display, flow fields starting with
            ' "function", and flow filters all add no view column here.
            If l_column.FlowField = "" And l_column.LookupDisplayField = "" Then
                Continue For
            End If

            If l_column.FlowField <> "" And l_column.FlowField.StartsWith("function") Then
                Continue For
            End If

            If l_column.FlowFilter Then Continue For

            If Not m_addFlowfields Then
                l_fields = l_fields & ",'' as [FF$" & l_column.FriendlyName & "]"
            Else


                Dim l_flowfieldstring As String = l_column.FlowField

                ' A lookup display column is turned into a LOOKUP flow-field string. The options
                ' ffview, fftable, fffield and ffdisplay override the column's lookup filters,
                ' table, field and display field when they are set.
                If l_column.LookupDisplayField <> "" Then

                    Dim l_filters As String = ""
                    Dim l_ffview As String = l_column.GetOption("ffview")
                    Dim l_fftable As String = l_column.GetOption("fftable")
                    Dim l_fffield As String = l_column.GetOption("fffield")
                    Dim l_ffdisplay As String = l_column.GetOption("ffdisplay")

                    If l_ffview = "" Then
                        l_ffview = l_column.LookupFilters
                    End If
                    If l_fftable = "" Then
                        l_fftable = l_column.LookupTable
                    End If
                    If l_fffield = "" Then
                        l_fffield = l_column.LookupField
                    End If
                    If l_ffdisplay = "" Then
                        l_ffdisplay = l_column.LookupDisplayField
                    End If


                    ' Filter terms containing "%" are dropped. The others are appended with a
                    ' leading comma so they follow the FIELD condition inside WHERE(...).
                    For Each s As String In InfoHelper.GetFilterStrings(l_ffview)
                        If Not s.Contains("%") Then
                            l_filters = l_filters & "," & s
                        End If
                    Next

                    ' If the lookup field or the display field is itself a flow field on the
                    ' lookup table, it gets the FF$ prefix so the join reads the computed column.
                    ' Any failure leaves both names unprefixed.
                    Try
                        'Check if there is a flowfield connected to the field
                        Dim l_lookuptable As TableInfo = DataHelper.GetTable(InfoHelper.FriendifyName(l_fftable), m_license, m_transaction, False)


                        Dim l_newfield As ColumnInfo = l_lookuptable.Column(l_fffield)
                        If l_newfield IsNot Nothing Then
                            If l_newfield.FlowField <> "" Then
                                l_fffield = "FF$" & l_fffield
                            End If
                        End If

                        l_newfield = l_lookuptable.Column(l_ffdisplay)
                        If l_newfield IsNot Nothing Then
                            If l_newfield.FlowField <> "" Then
                                l_ffdisplay = "FF$" & l_ffdisplay
                            End If
                        End If
                    Catch ex As Exception

                    End Try


                    ' Produces LOOKUP("<table>"."<display>"
                    ' WHERE(<field>=FIELD(<column>)<,filters>)), with the names passed through
                    ' FriendifyName. The parser below then treats it like any LOOKUP flow field.
                    l_flowfieldstring = "LOOKUP(""" & InfoHelper.FriendifyName(l_fftable) & """.""" & InfoHelper.FriendifyName(l_ffdisplay) & """ WHERE(" & InfoHelper.FriendifyName(l_fffield) & "=FIELD(" & l_column.FriendlyName & ")" & l_filters & "))"

                End If

                'Remove parenthesis
                Try
                    ' Function is the text before the first "(", and l_string is what lies between
                    ' that "(" and the last character. For LOOKUP("Cust"."Name"
                    ' WHERE(No=FIELD(CustNo))) this gives LOOKUP and "Cust"."Name"
                    ' WHERE(No=FIELD(CustNo)). A string without "(" makes Substring throw, which
                    ' the Catch reports.
                    Dim l_function As String = l_flowfieldstring.Substring(0, l_flowfieldstring.IndexOf("("))
                    Dim l_ref As String = "ref" & l_refnr.ToString
                    Dim l_string As String = l_flowfieldstring.Substring(l_flowfieldstring.IndexOf("(") + 1)
                    l_string = l_string.Substring(0, l_string.Length - 1)

                    Dim l_parts As String()

                    ' Splits at the first "WHERE". The first part drops the one character before
                    ' WHERE, and the second keeps WHERE(...) for GetFilterStrings. A WHERE at
                    ' position 0 is not treated as a split.
                    If l_string.IndexOf("WHERE") > 0 Then
                        l_parts = New String() {l_string.Substring(0, l_string.IndexOf("WHERE") - 1), l_string.Substring(l_string.IndexOf("WHERE"))}
                    Else
                        l_parts = New String() {l_string}
                    End If
                    ' For "Cust"."Name" this yields two quoted parts, the source table and the
                    ' source column, with the quotes removed where each is used.
                    Dim l_lookuparr As String() = l_parts(0).Split("."c)

                    Dim l_tbl As TableInfo = DataHelper.GetTable(l_lookuparr(0).Replace("""", ""), m_license, m_transaction, False)


                    'Create subviews if necessary
                    Dim l_selfield As String = ""
                    Dim l_subselect As String = ""

                    ' Only LOOKUP, AVG, SUM, COUNT and EXISTS get past this check. Every later
                    ' branch assumes one of these five.
                    If InfoHelper.TextIn("LOOKUP,AVG,SUM,COUNT,EXISTS", l_function, ",", False) = False Then
                        Throw New Exception("Invalid flowfield type")
                    End If

                    'reports & flowfields
                    Dim l_lookupcolumn As ColumnInfo = l_tbl.Column(l_lookuparr(1).Replace("""", "").Replace("FF$", ""))
                    ' The column is looked up with quotes and FF$ removed, so both "Name" and
                    ' "FF$Name" find the column Name.
                    If l_lookupcolumn Is Nothing Then
                        Throw New Exception("Unable to find column " & l_lookuparr(1).Replace("""", "") & " in table " & l_tbl.Name)
                    End If
                    ' A source column that is itself a flow field exists only as FF$<name> in its
                    ' table's view, so the reference is renamed to match.
                    If l_lookupcolumn.FlowField <> "" And Not l_lookuparr(1).Contains("FF$") Then
                        l_lookuparr(1) = "FF$" & l_lookuparr(1).Replace("""", "")
                    End If

                    ' When an FF$ column is read from a plain table, the join must target that
                    ' table's View$ view. For example "Cust" becomes View$"Cust" and, once the
                    ' quotes are stripped, [View$Cust].
                    If l_tbl.LinkedView = "" And (l_flowfieldstring.Contains("FF$") Or l_lookuparr(1).Contains("FF$")) Then
                        l_lookuparr(0) = "View$" & l_lookuparr(0)
                    End If

                    ' For example source Entry, table Customer and column Total give
                    ' View$Entry$Customer$Total. The $Base and $FlowFilter variants add those
                    ' suffixes.
                    Dim l_subviewname As String = "View$" & l_tbl.FriendlyName & "$" & table_.FriendlyName & "$" & l_column.FriendlyName
                    Dim l_tableref As String = "[" & l_lookuparr(0).Replace("""", "") & "]"

                    ' Aggregates join the grouped sub-view instead of the source table. The
                    ' selected column becomes <FUNC>$<column>, and ISNULL(...,0) turns base rows
                    ' without a matching group into 0.
                    If InfoHelper.TextIn("AVG,SUM,COUNT,EXISTS", l_function, ",", False) Then
                        l_tableref = "[" & l_subviewname & "]"
                        l_lookuparr(1) = l_function & "$" & l_lookuparr(1).Replace("""", "")
                        l_selfield = "ISNULL("
                        l_subselect = ",0)"
                    End If

                    Dim l_crossjoin As Boolean = True
                    Dim l_exists As Boolean = False

                    'Check if the reference already exists
                    Dim l_comparetable As String = l_tableref
                    If l_parts.Length > 1 Then
                        l_comparetable = l_comparetable & l_parts(1)
                    End If
                    ' When the alias is reused, l_exists stops any new join or ON condition from
                    ' being added. Only the select column is added.
                    If l_refs.Contains(l_comparetable) Then
                        l_ref = CStr(l_refs(l_comparetable))
                        l_exists = True
                    Else
                        l_refs.Add(l_ref, l_comparetable)
                    End If

                    ' Adds, for example, ",ref1.[Name] as [FF$CustNo]" for a lookup, or
                    ' ",ISNULL(ref2.[SUM$Amount],0) as [FF$Total]" for an aggregate.
                    l_fields = l_fields & "," & l_selfield & l_ref & ".[" & l_lookuparr(1).Replace("""", "") & "]" & l_subselect & " as [FF$" & l_column.FriendlyName & "]"

                    Dim l_subwhere As String = ""
                    Dim l_subgroup As String = ""
                    Dim l_filters As String = ""
                    Dim l_subfilters As String = ""
                    If l_parts.Length > 1 Then

                        Dim l_filterarr As List(Of String) = InfoHelper.GetFilterStrings(l_parts(1))
                        Dim l_flowfilters As New List(Of RecordFieldInfo)

                        For Each l_filter As String In l_filterarr
                            ' Each filter has the form name=WRAPPER(value). l_filterfield is the name; l_filtervalue
                            ' is the value with FILTER(, FIELD(, CONST( and every ")" removed. A
                            ' filter without "=" makes Substring throw.
                            Dim l_filterfield = l_filter.Substring(0, l_filter.IndexOf("="))
                            Dim l_filtervalue = l_filter.Substring(l_filter.IndexOf("=") + 1).Replace("FILTER(", "").Replace("FIELD(", "").Replace("CONST(", "").Replace(")", "")

                            ' For lookup display columns, a filter on a flow filter or flow field
                            ' of the lookup table is skipped, since neither exists as a stored
                            ' column to join on.
                            If l_column.LookupDisplayField <> "" Then
                                'Check if table is flowfilter
                                Dim l_filtercolumn As ColumnInfo = l_tbl.Column(l_filterfield.Replace("FF$", ""))
                                If l_filtercolumn.FlowFilter Or l_filtercolumn.FlowField <> "" Then
                                    Continue For
                                End If
                            End If

                            ' A FIELD filter pointing at a flow filter of this table has no base
                            ' column to join on. Aggregates only collect it for the $FlowFilter
                            ' sub-view. Any other FIELD filter becomes an ON condition and, for
                            ' aggregates, a GROUP BY column of the sub-view, so it yields one row
                            ' per key.
                            If l_filter.Contains("FIELD") Then
                                If table_.Column(l_filtervalue.Replace("FF$", "")).FlowFilter Then
                                    If InfoHelper.TextIn("AVG,SUM,COUNT,EXISTS", l_function, ",", False) Then
                                        If l_filters = "" Then
                                            l_filters += "[" & l_filterfield & "]"
                                        Else
                                            l_filters += ",[" & l_filterfield & "]"
                                        End If
                                    End If
                                Else
                                    l_crossjoin = False
                                    If l_exists = False Then

                                        Dim l_extranull As String = ""

                                        ' The option flownull:<field> adds "OR base.[<field>] IS
                                        ' NULL", so base rows whose value is NULL still meet the
                                        ' join condition.
                                        If l_column.Options.Contains("flownull:" & l_filtervalue) Then
                                            l_extranull = " OR base.[" & l_filtervalue & "] IS NULL"
                                        End If

                                        If l_subfilters = "" Then
                                            l_subfilters += " ON (" & l_ref & ".[" & l_filterfield & "] = base.[" & l_filtervalue & "]" & l_extranull & ")"
                                        Else
                                            l_subfilters += " AND (" & l_ref & ".[" & l_filterfield & "] = base.[" & l_filtervalue & "]" & l_extranull & ")"
                                        End If
                                    End If
                                    If InfoHelper.TextIn("AVG,SUM,COUNT,EXISTS", l_function, ",", False) Then
                                        If l_subgroup = "" Then
                                            l_subgroup += "[" & l_filterfield & "]"
                                        Else
                                            l_subgroup += ",[" & l_filterfield & "]"
                                        End If
                                    End If
                                End If

                            ElseIf l_function = "LOOKUP" And l_filter.Contains("CONST") Then
                                ' CONST filters on a LOOKUP become a comparison against a literal,
                                ' with the value passed through SanitizeSQL. For aggregates, CONST
                                ' filters fall to the Else below instead.
                                If l_exists = False Then
                                    l_crossjoin = False


                                    l_filtervalue = SecurityHelper.SanitizeSQL(l_filtervalue)
                                    If l_subfilters = "" Then
                                        l_subfilters += " ON (" & l_ref & ".[" & l_filterfield & "] = '" & l_filtervalue & "')"
                                    Else
                                        l_subfilters += " AND (" & l_ref & ".[" & l_filterfield & "] = '" & l_filtervalue & "')"
                                    End If
                                End If
                            Else
                                ' Every remaining filter, such as FILTER values or CONST on
                                ' aggregates, is collected and later turned into SQL by
                                ' GetSQLFilterString against the source table.
                                l_flowfilters.Add(New RecordFieldInfo(l_filterfield, "", l_filtervalue, "", True))
                            End If
                        Next


                        ' For LOOKUP, these filters go into the outer WHERE. Each "[" is replaced
                        ' so every bracketed name is qualified with this join's alias.
                        If l_function = "LOOKUP" Then
                            'Add flowfilters
                            Dim l_subfilteradd As String = InfoHelper.GetSQLFilterString(l_flowfilters, l_tbl, True)
                            If l_subfilteradd <> "" Then
                                l_subfilteradd = l_subfilteradd.Replace("[", l_ref & ".[")
                                If l_where = "" Then
                                    l_where = l_subfilteradd
                                Else
                                    l_where = l_where & " AND " & l_subfilteradd
                                End If
                            End If
                        End If

                        ' For aggregates, the same filters go into the sub-view's WHERE
                        ' unqualified, because that sub-view reads the source table's data
                        ' directly.
                        If InfoHelper.TextIn("AVG,SUM,COUNT,EXISTS", l_function, ",", False) Then
                            'Add flowfilters
                            Dim l_subfilteradd As String = InfoHelper.GetSQLFilterString(l_flowfilters, l_tbl, False)
                            If l_subfilteradd <> "" Then
                                If l_subwhere = "" Then
                                    l_subwhere = l_subfilteradd
                                Else
                                    l_subwhere = l_subwhere & " AND " & l_subfilteradd
                                End If
                            End If
                        End If

                    End If

                    'from
                    If l_exists = False Then
                        ' A join with no FIELD or CONST condition becomes a CROSS JOIN. Otherwise
                        ' a LEFT OUTER JOIN keeps base rows that have no match, giving NULL or,
                        ' for aggregates, 0.
                        If l_crossjoin Then
                            l_from = l_from & " CROSS JOIN " & l_tableref & " as " & l_ref
                        Else
                            l_from = l_from & " LEFT OUTER JOIN " & l_tableref & " as " & l_ref
                        End If
                    End If
                    ' l_subfilters stays empty when the alias was reused, so nothing is appended
                    ' in that case.
                    l_from = l_from & l_subfilters


                    If InfoHelper.TextIn("AVG,SUM,COUNT,EXISTS", l_function, ",", False) Then
                        If l_subwhere <> "" Then
                            l_subwhere = " WHERE " & l_subwhere
                        End If
                        Dim l_groupfields As String = ""
                        If l_subgroup <> "" Then
                            l_groupfields = l_subgroup & ","
                            l_subgroup = " GROUP BY " & l_subgroup
                        End If

                        If l_subgroup <> "" Then
                            l_from = l_from.Replace(l_function & "GROUP", " GROUP BY " & l_subgroup)
                            l_from = l_from.Replace(l_function & "FIELDS", l_subgroup & ",")
                        Else
                            l_from = l_from.Replace(l_function & "GROUP", "")
                            l_from = l_from.Replace(l_function & "FIELDS", "")
                        End If

                        ' For example SUM$Amount gives SUM([Amount]). EXISTS selects (1), so the
                        ' sub-view column is 1 for each key group present, and the ISNULL in the
                        ' outer view turns a missing group into 0.
                        Dim l_subfield As String = l_function & "([" & l_lookuparr(1).Replace("""", "").Replace(l_function & "$", "") & "])"

                        If l_function = "EXISTS" Then
                            l_subfield = "(1)"
                        End If

                        ' For example: SELECT [CustNo],SUM([Amount]) AS [SUM$Amount] FROM
                        ' [View$Entry$Customer$Total$Base] WHERE ... GROUP BY [CustNo].
                        Dim l_subsql As String = "SELECT " & l_groupfields & l_subfield & " AS [" & l_lookuparr(1).Replace("""", "") & "] FROM [" & l_subviewname & "$Base]" & l_subwhere & l_subgroup

                        'Add the subview
                        Dim l_basesql As String = CreateSubView(l_subviewname & "$Base", l_tbl, l_groupfields, l_subgroup, l_subwhere)
                        ' The $Base view is added before the aggregate view that selects from it,
                        ' because UpdateSubViews creates the views in list order.
                        subviews.Add(New String() {l_subviewname & "$Base", l_basesql})

                        subviews.Add(New String() {l_subviewname, l_subsql})

                        ' When flow filters were found, a $FlowFilter variant also groups by those
                        ' filter columns and reads the source table reference directly instead of
                        ' $Base.
                        If l_filters <> "" Then
                            If l_subgroup = "" Then
                                l_groupfields = l_filters & ","
                                l_subgroup = " GROUP BY " & l_filters
                            Else
                                l_groupfields = l_groupfields & l_filters & ","
                                l_subgroup = l_subgroup & "," & l_filters
                            End If

                            Dim l_subsql2 As String = "SELECT " & l_groupfields & l_subfield & " AS [" & l_lookuparr(1).Replace("""", "") & "] FROM [" & l_lookuparr(0).Replace("""", "") & "]" & l_subwhere & l_subgroup
                            subviews.Add(New String() {l_subviewname & "$FlowFilter", l_subsql2})
                        End If
                    End If
                Catch ex As Exception
                    ' Any parsing or lookup failure for one column is reported with its table and
                    ' column name. Only the inner message is kept.
                    Throw New Exception("Flowfield calculation error: Table " & table_.Name & ", Column " & l_column.Name & ". Error: " & ex.Message)
                End Try

                l_refnr = l_refnr + 1
            End If
        Next

        ' Assigning to the function name sets the return value. The WHERE is added only when some
        ' LOOKUP produced outer flow filters.
        CreateTableView = l_select & " " & l_fields & " " & l_from
        If l_where <> "" Then
            CreateTableView = CreateTableView & " WHERE " & l_where
        End If

    End Function

    ''' <summary>
    ''' Creates the sub view.
    ''' </summary>
    ''' <param name="name_">The name_.</param>
    ''' <param name="table_">The table_.</param>
    ''' <param name="fields_">The fields_.</param>
    ''' <param name="group_">The group_.</param>
    ''' <param name="where_">The where_.</param>
    Public Function CreateSubView(name_ As String, table_ As TableInfo, fields_ As String, group_ As String, where_ As String) As String

        ' The reduced column list is assigned to this new TableInfo, so table_.Columns itself is
        ' not replaced.
        Dim l_table As New TableInfo
        l_table.Copy(table_)

        Dim l_cols As New ArrayList
        ' Keeps key columns plus any column whose bracketed name, with FF$ for flow fields,
        ' appears in the fields, group or where text. For example a where_ of " WHERE [Posted]=1"
        ' keeps the column Posted.
        For Each l_column As ColumnInfo In table_.Columns
            Dim l_prefix As String = ""
            If l_column.FlowField <> "" Then
                l_prefix = "FF$"
            End If

            If l_column.PrimaryKey Or fields_.Contains("[" & l_prefix & l_column.FriendlyName & "]") Or group_.Contains("[" & l_prefix & l_column.FriendlyName & "]") Or where_.Contains("[" & l_prefix & l_column.FriendlyName & "]") Then
                ' The ColumnInfo objects come from table_.Columns, so LookupDisplayField is
                ' cleared on them as well. For kept columns this stops the nested CreateTableView
                ' from adding lookup display joins.
                l_column.LookupDisplayField = ""
                l_cols.Add(l_column)
            End If
        Next

        l_table.Columns = l_cols.ToArray(GetType(ColumnInfo))

        ' The nested call gets a local list, so any sub-views it produces are not passed back to
        ' the caller.
        Dim subviews As New List(Of String())

        ' The result selects base.* from the source table plus the kept flow fields, and becomes
        ' the body of the $Base view.
        Return CreateTableView(l_table, subviews)

    End Function

    ''' <summary>
    ''' Connects the server.
    ''' </summary>
    Public Function Connect() As Object
        'Connect with the database server
        Dim l_server As New Server(m_transaction.Connection.DataSource)
        ' NoAutoDisconnect keeps the physical connection open between SMO calls, so the
        ' transaction begun below lasts until Disconnect ends it.
        With l_server.ConnectionContext
            .AutoDisconnectMode = AutoDisconnectMode.NoAutoDisconnect 'keep connection alive
        End With
        ' Copies the transaction's connection string and replaces every "Name=" with
        ' "Name=Database ". For example "Application Name=App" becomes "Application Name=Database
        ' App".
        l_server.ConnectionContext.ConnectionString = m_transaction.Connection.ConnectionString.Replace("Name=", "Name=Database ")
        l_server.ConnectionContext.Connect()

        'Start a transaction

        l_server.ConnectionContext.BeginTransaction()

        Dim l_db As Database = l_server.Databases(m_transaction.Connection.Database)
        ' Returned as Object. Callers assign it to a Server variable and must pass it to
        ' Disconnect with commit True or False to end the transaction.
        Return l_server
    End Function

    ''' <summary>
    ''' Disconnects the server.
    ''' </summary>
    ''' <param name="server_">The server_.</param>
    ''' <param name="commit_">if set to <c>true</c> [commit_].</param>
    Public Sub Disconnect(ByRef server_ As Object, commit_ As Boolean)

        ' Errors from commit, rollback or disconnect are swallowed. The failure paths depend on
        ' this, because they can call Disconnect twice on the same server.
        Try
            If commit_ Then
                server_.ConnectionContext.CommitTransaction()
            Else
                server_.ConnectionContext.RollBackTransaction()
            End If

            server_.ConnectionContext.Disconnect()
        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Checks if the table exists.
    ''' </summary>
    ''' <param name="name_">The name_ of the table.</param>
    Public Function TableExists(name_ As String) As Boolean

        Dim l_server As Server
        If m_server Is Nothing Then
            l_server = Connect()
        Else
            l_server = m_server
        End If

        ' A read-only check. An owned connection is closed with a rollback, since there is nothing
        ' to commit.
        TableExists = False

        If Not l_server.Databases(m_transaction.Connection.Database).Tables(name_) Is Nothing Then
            TableExists = True
        End If
        If m_server Is Nothing Then
            Disconnect(l_server, False)
        End If
    End Function

    ''' <summary>
    ''' Checks if the view exists.
    ''' </summary>
    ''' <param name="name_">The name_ of the view.</param>
    Public Function ViewExists(name_ As String) As Boolean

        Dim l_server As Server
        If m_server Is Nothing Then
            l_server = Connect()
        Else
            l_server = m_server
        End If

        ' Works like TableExists, but looks in the Views collection.
        ViewExists = False

        If Not l_server.Databases(m_transaction.Connection.Database).Views(name_) Is Nothing Then
            ViewExists = True
        End If
        If m_server Is Nothing Then
            Disconnect(l_server, False)
        End If
    End Function

    ''' <summary>
    ''' Gets the dependencies of the table.
    ''' </summary>
    ''' <param name="name_">The table name_.</param>
    Public Function GetDependencies(name_ As String) As List(Of String)

        Dim l_reader As SqlDataReader
        Try
            ' sp_msdependencies is given the name with a "dbo." prefix after SanitizeSQL. The
            ' oObjName column of every row returned is collected. The reader runs on the caller's
            ' transaction and is closed before returning.
            l_reader = SqlHelper.ExecuteReader(m_transaction, CommandType.Text, "EXEC sp_msdependencies 'dbo." & SecurityHelper.SanitizeSQL(name_) & "'")
            Dim l_result As New List(Of String)
            If l_reader.HasRows Then
                While l_reader.Read
                    l_result.Add(l_reader("oObjName"))
                End While
            End If
            l_reader.Close()
            Return l_result
        Catch ex As Exception
            LoggingHelper.LogException(ex, 0)
            ' l_reader is still Nothing when ExecuteReader itself failed.
            If l_reader IsNot Nothing Then
                l_reader.Close()
            End If
            ' Failures are logged with code 0 and rethrown with the message translated by
            ' InfoHelper.CheckError.
            Throw New Exception(InfoHelper.CheckError(ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Columns to column type.
    ''' </summary>
    ''' <param name="col">The col.</param>
    Private Function ColumnToColumnType(col As ColumnInfo) As DataType


        ' Maps the application type to an SMO DataType. Small picks the smaller SQL type, such as
        ' TinyInt for Integer or SmallDateTime for Date, DateTime and Time.
        Select Case col.Type
            Case "Integer"
                If col.Small Then
                    Return DataType.TinyInt
                Else
                    Return DataType.Int
                End If
            Case "Decimal"
                ' DecimalPlaces is "precision,scale". Without a comma it is overwritten on the
                ' column itself as "10,2". DataType.Decimal takes the scale first, so "10,2" gives
                ' decimal(10,2).
                If Not col.DecimalPlaces.Contains(",") Then
                    col.DecimalPlaces = "10,2"
                End If

                Return DataType.Decimal(Integer.Parse(col.DecimalPlaces.Split(","c)(1)), Integer.Parse(col.DecimalPlaces.Split(","c)(0)))
            Case "Text" : Return DataType.NVarChar(col.Size)
            Case "Code" : Return DataType.NVarChar(col.Size)
            Case "BigText" : Return DataType.NVarCharMax
            Case "Char" : Return DataType.Char(col.Size)
            Case "Date"
                If col.Small Then
                    Return DataType.SmallDateTime
                Else
                    Return DataType.DateTime
                End If
            Case "DateTime"
                If col.Small Then
                    Return DataType.SmallDateTime
                Else
                    Return DataType.DateTime
                End If
            Case "Time"
                If col.Small Then
                    Return DataType.SmallDateTime
                Else
                    Return DataType.DateTime
                End If
            Case "Blob" : Return DataType.VarBinary(col.Size)
            Case "Image" : Return DataType.Image
            Case "BigBlob" : Return DataType.VarBinaryMax
            ' Option values are stored as text in a fixed nvarchar(123) column.
            Case "Option" : Return DataType.NVarChar(123)
            Case "Boolean" : Return DataType.Bit
            Case "GUID" : Return DataType.UniqueIdentifier

            Case Else
                ' Any other type name yields Nothing. Callers use the result directly as a column
                ' type and in comparisons.
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Column type to column.
    ''' </summary>
    ''' <param name="type_">The type_.</param>
    Private Function ColumnTypeToColumn(type_ As SqlDataType) As String


        ' Matches on the SqlDataType enum name. TinyInt and SmallInt both come back as Integer,
        ' with Small set by Convert, and ColumnToColumnType maps a Small Integer to TinyInt. Any
        ' SQL type not listed, and Date, Time and Code, are never produced here; unlisted types
        ' give Nothing.
        Select Case type_.ToString
            Case "Int" : Return "Integer"
            Case "TinyInt" : Return "Integer"
            Case "SmallInt" : Return "Integer"
            Case "Decimal" : Return "Decimal"
            Case "NVarChar" : Return "Text"
            Case "VarChar" : Return "Text"
            Case "NVarCharMax" : Return "BigText"
            Case "NText" : Return "BigText"
            Case "NChar" : Return "Char"
            Case "Char" : Return "Char"
            Case "DateTime" : Return "DateTime"
            Case "SmallDateTime" : Return "DateTime"
            Case "VarBinary" : Return "Blob"
            Case "Image" : Return "Image"
            Case "VarBinaryMax" : Return "BigBlob"
            Case "Bit" : Return "Boolean"
            Case "UniqueIdentifier" : Return "GUID"
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Fills the table.
    ''' </summary>
    ''' <param name="tableInfo_">The table info_.</param>
    ''' <param name="table_">The table_.</param>
    Private Function FillTable(tableInfo_ As TableInfo, ByRef table_ As Table) As Boolean

        Try

            'Add Columns
            For Each l_column As ColumnInfo In tableInfo_.Columns
                ' Flow fields and flow filters have no stored column. They exist only as FF$
                ' columns in the View$ view.
                If l_column.FlowField <> "" Or l_column.FlowFilter Then
                    Continue For
                End If

                Dim l_tblColumn As New Column(table_, l_column.FriendlyName, ColumnToColumnType(l_column))
                UpdateColumnProperties(l_tblColumn, l_column)
                ' A Formula makes a computed column whose expression is the formula text as it
                ' stands.
                If l_column.Formula <> "" Then
                    l_tblColumn.Computed = True
                    l_tblColumn.ComputedText = l_column.Formula
                End If

                table_.Columns.Add(l_tblColumn)
            Next

            ' The first key becomes the primary key PK_<FriendlyName with spaces as underscores>,
            ' for example PK_Sales_Line. Later keys become plain indexes TIndex_1, TIndex_2 and so
            ' on, the same names FillTableForUpdate2 uses.
            Dim l_counter As Integer = 0
            'Add Keys
            For Each l_key As TableKeyInfo In tableInfo_.TableKeys
                Dim l_keyName As String = ""
                If l_counter = 0 Then
                    l_keyName = "PK_" & tableInfo_.FriendlyName.Replace(" ", "_")
                Else
                    l_keyName = "TIndex_" & l_counter.ToString
                End If

                Dim l_index As New Index(table_, l_keyName)
                l_index.IndexKeyType = If(l_counter = 0, IndexKeyType.DriPrimaryKey, IndexKeyType.None)
                ProcessKey(l_key, l_index)
                table_.Indexes.Add(l_index)

                l_counter = l_counter + 1
            Next
            l_counter = 0

        Catch ex As Exception
            ' Any failure is logged and reported as False. CreateTable then rolls back and throws
            ' ERR_DBDATALAYER.
            LoggingHelper.LogException(ex, 5204)
            Return False
        End Try


        Return True
    End Function

    ''' <summary>
    ''' Fills the table for update.
    ''' </summary>
    ''' <param name="tableInfo_">The table info_.</param>
    ''' <param name="table_">The table_.</param>
    ''' <param name="skipKeys_">if set to <c>true</c> [skip keys_].</param>
    Private Function FillTableForUpdate(tableInfo_ As TableInfo, ByRef table_ As Table, Optional skipKeys_ As Boolean = False) As Boolean


        ' Decides whether DropIndex also drops the primary key, and whether the primary key is
        ' recreated at the end.
        Dim l_keychange As Boolean = False
        Dim l_exists As Boolean = False

        ' With skipKeys_ set, all existing indexes stay as they are, only columns are updated, and
        ' no key is re-added.
        If Not skipKeys_ Then
            'Update Keys if necessary
            For Each l_column As ColumnInfo In tableInfo_.Columns
                ' A key column is looked up under its previous name, FriendlyXName. A rename, a
                ' type or size change or a missing column counts as a key change. The Exit For inside
                ' leaves only the inner loop.
                If l_column.PrimaryKey Then
                    l_exists = False
                    Dim l_type As DataType = ColumnToColumnType(l_column)
                    For Each l_tablecol As Column In table_.Columns
                        If l_tablecol.Name = l_column.FriendlyXName Then
                            l_exists = True
                            If l_tablecol.Name <> l_column.FriendlyName Or l_tablecol.DataType.SqlDataType.ToString <> l_type.SqlDataType.ToString Or (l_type.MaximumLength > 0 And l_tablecol.DataType.MaximumLength <> l_type.MaximumLength) Or (l_type.NumericPrecision > 0 And (l_tablecol.DataType.NumericPrecision <> l_type.NumericPrecision Or l_tablecol.DataType.NumericScale <> l_type.NumericScale)) Then
                                l_keychange = True
                                Exit For
                            End If

                        End If
                    Next
                    ' This Exit For leaves the outer column loop. The first key column missing on
                    ' the server is enough to mark a key change.
                    If l_exists = False Then
                        l_keychange = True
                        Exit For
                    End If
                End If
            Next

            'Check for keychanges
            Try
                ' Marks a key change when the server's primary key holds a column that is no
                ' longer in the first key's comma list, such as "No,Line No". Errors while reading
                ' the indexes are ignored.
                For Each l_index As Index In table_.Indexes
                    If l_index.IndexKeyType = IndexKeyType.DriPrimaryKey Then
                        For Each l_ic As IndexedColumn In l_index.IndexedColumns
                            If Not InfoHelper.TextIn(tableInfo_.TableKeys(0).Columns, l_ic.Name, ",", False) Then
                                l_keychange = True
                            End If
                        Next
                    End If
                Next
            Catch ex As Exception
            End Try

            'Drop indexes
            DropIndex(table_.Indexes, l_keychange)

        End If


        'Update columns
        For Each l_column As ColumnInfo In tableInfo_.Columns
            l_exists = False
            If l_column.FlowField <> "" Or l_column.FlowFilter Then
                Continue For
            End If

            If l_column.XName = "" Then l_column.XName = l_column.Name

            For Each l_tblColumn As Column In table_.Columns
                If l_tblColumn.Name = l_column.FriendlyXName Then
                    If l_tblColumn.Name <> l_column.FriendlyName Then
                        ' Renaming in place keeps the column's data. A dropped and re-added column
                        ' would come back empty.
                        l_tblColumn.Rename(l_column.FriendlyName)
                    End If

                    ' Besides the type, the length of text and the precision and scale of decimals are
                    ' compared, where the new type sets them.
                    Dim l_type As DataType = ColumnToColumnType(l_column)
                    If l_tblColumn.DataType.SqlDataType.ToString <> l_type.SqlDataType.ToString Or (l_type.MaximumLength > 0 And l_tblColumn.DataType.MaximumLength <> l_type.MaximumLength) Or (l_type.NumericPrecision > 0 And (l_tblColumn.DataType.NumericPrecision <> l_type.NumericPrecision Or l_tblColumn.DataType.NumericScale <> l_type.NumericScale)) Then
                        ' Assigning DataType only records the change. The Alter in UpdateTable
                        ' then sends it to the server.
                        l_tblColumn.DataType = l_type
                    End If
                    UpdateColumnProperties(l_tblColumn, l_column)

                    ' Computed columns are dropped here and recreated from Formula by
                    ' FillTableForUpdate2 after the first Alter. That is also how a changed
                    ' formula takes effect.
                    If l_tblColumn.Computed Then
                        l_tblColumn.Drop()
                    End If

                    l_exists = True

                    Exit For
                End If
            Next
            ' Columns not found on the server are added here only when they are plain. New formula
            ' columns are left to FillTableForUpdate2.
            If l_exists = False And l_column.Formula = "" Then
                Dim l_tblColumn As New Column(table_, l_column.FriendlyName, ColumnToColumnType(l_column))
                UpdateColumnProperties(l_tblColumn, l_column)
                table_.Columns.Add(l_tblColumn)
            End If

        Next

        Dim l_c As Integer = 0
        ' Index-based loop, because Drop removes the column from the collection. Stepping back
        ' keeps the next column from being skipped: with [A,B,C], dropping B at 1 moves back to 0,
        ' then 1 checks C.
        While l_c < table_.Columns.Count
            l_exists = False
            For Each l_col As ColumnInfo In tableInfo_.Columns
                If l_col.FriendlyName = table_.Columns(l_c).Name Then
                    ' A server column survives only if a ColumnInfo with the same FriendlyName is
                    ' a plain column. Server columns matching a flow field or flow filter are
                    ' dropped, and rowversion is always kept.
                    l_exists = (l_col.FlowField = "") And (l_col.FlowFilter = False)
                    Exit For
                End If
            Next
            If l_exists = False And table_.Columns(l_c).Name <> "rowversion" Then
                table_.Columns(l_c).Drop()
                l_c = l_c - 1
            End If
            l_c = l_c + 1
        End While


        'Update Keys
        If l_keychange = True Then
            ' The primary key is recreated with FillTable's naming rule, after the column changes
            ' above, so it can cover renamed or retyped key columns.
            Dim l_key As TableKeyInfo = tableInfo_.TableKeys(0)
            Dim l_keyname = "PK_" & tableInfo_.FriendlyName.Replace(" ", "_")

            Dim l_index As New Index(table_, l_keyname)
            l_index.IndexKeyType = IndexKeyType.DriPrimaryKey
            ProcessKey(l_key, l_index)
            table_.Indexes.Add(l_index)

        End If

        Return True
    End Function

    ''' <summary>
    ''' Fills the table for update2.
    ''' </summary>
    ''' <param name="tableInfo_">The table info_.</param>
    ''' <param name="table_">The table_.</param>
    ''' <param name="skipKeys_">if set to <c>true</c> [skip keys_].</param>
    Private Function FillTableForUpdate2(tableInfo_ As TableInfo, ByRef table_ As Table, Optional skipKeys_ As Boolean = False) As Boolean
        'Add formula columns

        For Each l_column As ColumnInfo In tableInfo_.Columns
            If l_column.FlowField <> "" Or l_column.FlowFilter Then
                Continue For
            End If

            ' Formula columns are added after the first Alter, once the columns they may reference
            ' have been renamed or added.
            If l_column.Formula <> "" Then
                Dim l_tblColumn As New Column(table_, l_column.FriendlyName, ColumnToColumnType(l_column))
                l_tblColumn.Computed = True
                l_tblColumn.ComputedText = l_column.Formula
                table_.Columns.Add(l_tblColumn)
            End If
        Next

        Dim l_counter As Integer = 0
        'Add Keys
        If Not skipKeys_ Then
            For Each l_key As TableKeyInfo In tableInfo_.TableKeys
                Dim l_keyName As String = ""
                ' The first key is skipped but still counted, so secondary indexes get the same
                ' TIndex_1, TIndex_2 names as FillTable gives them.
                If l_counter = 0 Then
                    l_counter = l_counter + 1
                    'Skip primary key, done in FillTableForUpdate
                Else

                    l_keyName = "TIndex_" & l_counter.ToString

                    Dim l_index As New Index(table_, l_keyName)
                    l_index.IndexKeyType = IndexKeyType.None
                    ProcessKey(l_key, l_index)
                    table_.Indexes.Add(l_index)

                    l_counter = l_counter + 1
                End If
            Next
        End If
        Return True
    End Function

    ''' <summary>
    ''' Drop index.
    ''' </summary>
    ''' <param name="indexes_">The indexes_.</param>
    Private Sub DropIndex(ByRef indexes_ As IndexCollection, dropPK_ As Boolean)

        Dim i As Integer = 0
        ' Drops every secondary index, and the primary key only when dropPK_ is True. Stepping
        ' back after each Drop keeps the next entry from being skipped in the shrinking
        ' collection.
        While i < indexes_.Count
            If indexes_(i).IndexKeyType = IndexKeyType.DriPrimaryKey Then
                If dropPK_ Then
                    indexes_(i).Drop()
                    i = i - 1
                End If
            Else
                indexes_(i).Drop()
                i = i - 1
            End If
            i = i + 1
        End While

    End Sub

    ''' <summary>
    ''' Processes the key.
    ''' </summary>
    ''' <param name="key_">The key_.</param>
    ''' <param name="index_">The index_.</param>
    Private Sub ProcessKey(key_ As TableKeyInfo, ByRef index_ As Index)
        ' Columns and Sorting are parallel comma lists. For example "No,Date" with ",DESC" gives
        ' No ascending and Date descending. Positions beyond the end of Sorting are ascending.
        Dim l_Cols As String() = key_.Columns.Split(","c)
        Dim l_sortarr As String() = key_.Sorting.Split(","c)
        Dim l_sortcount As Integer = 0

        'Split into Columns
        For Each f As String In l_Cols
            Dim l_isDescending As Boolean = False

            If l_sortcount < l_sortarr.Length AndAlso l_sortarr(l_sortcount) = "DESC" Then
                l_isDescending = True
            End If

            ' Column names go through FriendifyName, as table and column names do elsewhere in
            ' this class.
            index_.IndexedColumns.Add(New IndexedColumn(index_, InfoHelper.FriendifyName(f), l_isDescending))
            l_sortcount = l_sortcount + 1

        Next


        'Add Included
        If key_.Included <> "" Then
            Dim l_inclCols As String = key_.Included


            ' Included columns are stored in the index but are not part of its key, so their sort
            ' direction does not matter.
            For Each f As String In l_inclCols.Split(","c)
                Dim l_incl As New IndexedColumn(index_, InfoHelper.FriendifyName(f), False) With {.IsIncluded = True}

                index_.IndexedColumns.Add(l_incl)
            Next
        End If

        ' Unique and the filter text come straight from the key definition.
        index_.IsUnique = key_.Unique
        index_.FilterDefinition = key_.Filter
    End Sub

    ''' <summary>
    ''' Updates the primary key.
    ''' </summary>
    ''' <param name="table_">The table_.</param>
    Private Sub UpdatePrimaryKey(ByRef table_ As TableInfo)

        ' All flags are cleared first, so columns dropped from the key lose their flag. Matching
        ' uses Name, not FriendlyName, against the first key's comma list, for example "No,Line
        ' No".
        For Each col As ColumnInfo In table_.Columns
            col.PrimaryKey = False
        Next

        'Check keys for table
        If table_.TableKeys.Count > 0 Then
            For Each column As String In table_.TableKeys(0).Columns.Split(","c)
                For Each col As ColumnInfo In table_.Columns
                    If col.Name = column Then
                        col.PrimaryKey = True
                    End If
                Next
            Next
        End If

    End Sub

    ''' <summary>
    ''' Updates the column properties.
    ''' </summary>
    ''' <param name="column_">The column_.</param>
    ''' <param name="col_">The col_.</param>
    Private Sub UpdateColumnProperties(ByRef column_ As Column, col_ As ColumnInfo)
        Dim l_nullable As Boolean = False
        ' Nullable can throw on a column that has not been created yet, in which case it is
        ' treated as False. That gives new non-key columns an explicit Nullable = True.
        Try
            l_nullable = column_.Nullable
        Catch ex As Exception

        End Try


        'Add primary key fields always as required
        If col_.PrimaryKey Or col_.Identity Then
            ' Key and identity columns are made NOT NULL and every other column NULL. The property
            ' is written only when it differs from the current value.
            If l_nullable Then
                column_.Nullable = False
            End If
        Else
            If Not l_nullable Then
                column_.Nullable = True
            End If
        End If

        'Set Identity
        If col_.Identity Then
            ' Identity always steps by 1. The seed is raised to at least 1, and is set to 1 when
            ' reading it fails on a new column.
            column_.Identity = True
            column_.IdentityIncrement = 1
            Try
                If column_.IdentitySeed < 1 Then
                    column_.IdentitySeed = 1
                End If
            Catch ex As Exception
                column_.IdentitySeed = 1
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Updates the table view.
    ''' </summary>
    ''' <param name="table_">The table_.</param>
    ''' <param name="database_">The database_.</param>
    ''' <param name="server_">The server_.</param>
    Private Sub UpdateTableView(table_ As TableInfo, database_ As Database, server_ As Server)

        Dim subviews As New List(Of String())

        Dim l_new As Boolean = False
        ' The companion view is always named View$<FriendlyName>. It is created on first use and
        ' altered afterwards, and in both cases its text is rebuilt from the current TableInfo.
        Dim l_view As View = database_.Views("View$" & table_.FriendlyName)
        If l_view Is Nothing Then
            l_new = True
            l_view = New View(database_, "View$" & table_.FriendlyName)
        End If

        If l_new Then
            l_view.TextHeader = "CREATE VIEW [View$" & table_.FriendlyName & "] AS"
            l_view.TextBody = CreateTableView(table_, subviews)
            ' Sub-views are created or altered before the main view, because the main view's joins
            ' reference them.
            UpdateSubViews(subviews, database_)
            l_view.Create()
        Else
            l_view.TextHeader = "ALTER VIEW [View$" & table_.FriendlyName & "] AS"
            l_view.TextBody = CreateTableView(table_, subviews)
            UpdateSubViews(subviews, database_)
            l_view.Alter()
        End If

        'Update all views

        Try
            ' Builds one "EXEC sp_refreshview '<view>'" statement for each view that depends on
            ' this table, View$ included. The statements are then run as a single batch so
            ' dependent views pick up column changes. Failures are only logged.
            Dim l_result As List(Of Object) = ExecuteSQL(server_.ConnectionContext.SqlConnectionObject, "  
            SELECT DISTINCT 'EXEC sp_refreshview ''' + name + ''''   
            FROM sys.objects AS so   
            INNER JOIN sys.sql_expression_dependencies AS sed   
                ON so.object_id = sed.referencing_id   
            WHERE so.type = 'V' AND sed.referenced_id = OBJECT_ID('" & SecurityHelper.SanitizeSQL(table_.FriendlyName) & "');")

            Dim l_builder As New System.Text.StringBuilder
            For Each o As Object() In l_result
                l_builder.Append(o(0).ToString & ";")
            Next

            ' Nothing is executed when no view depends on the table.
            If l_builder.Length > 0 Then
                ExecuteSQL(server_.ConnectionContext.SqlConnectionObject, l_builder.ToString)
            End If

        Catch ex As Exception
            LoggingHelper.LogException(ex, 0)
        End Try


    End Sub

    ''' <summary>
    ''' Updates the sub views.
    ''' </summary>
    ''' <param name="subviews">The subviews.</param>
    ''' <param name="database_">The database_.</param>
    Private Sub UpdateSubViews(subviews As List(Of String()), database_ As Database)
        ' Each entry is {view name, SELECT body}. Entries are created or altered in list order, so
        ' a view must come after any view it reads from.
        For Each l_subview As String() In subviews
            Dim l_view As View = database_.Views(l_subview(0))

            If l_view Is Nothing Then
                l_view = New View(database_, l_subview(0))
                l_view.TextHeader = "CREATE VIEW [" & l_subview(0) & "] AS"
                l_view.TextBody = l_subview(1)
                l_view.Create()
            Else
                l_view.TextHeader = "ALTER VIEW [" & l_subview(0) & "] AS"
                l_view.TextBody = l_subview(1)
                l_view.Alter()
            End If

        Next

    End Sub


    ''' <summary>
    ''' Generates the table meta.
    ''' </summary>
    ''' <param name="startRange_">The start range_.</param>
    ''' <param name="licPart_">The licenseinfo part of the new environment.</param>
    ''' <param name="solution_">The solution of the generated objects.</param>
    Public Sub GenerateTableMeta(startRange_ As Integer, licPart_ As String, solution_ As String)

        'Connect to the database server
        Dim l_server As Server
        ' The same connection choice as in CreateTable. The SMO part ends with its own commit
        ' before the record part starts.
        If m_server Is Nothing Then
            l_server = Connect()
        Else
            l_server = m_server
        End If

        Try

            'Connect to the database that contains the tables
            Dim l_db As Database = l_server.Databases(m_transaction.Connection.Database)

            Dim l_tables As New List(Of TableInfo)

            ' Every table whose name does not start with the excluded prefix is converted to a
            ' TableInfo and gets its View$ view rebuilt.
            For Each table_ As Table In l_db.Tables
                If Not table_.Name.StartsWith("Xpress") Then


                    Dim l_table As TableInfo = Convert(table_)
                    l_table.LicensePart = licPart_
                    l_tables.Add(l_table)
                    table_.Alter()

                    UpdateTableView(l_table, l_db, l_server)


                End If
            Next

            'Disconnect from the database server
            If m_server Is Nothing Then
                ' SMO changes are committed here, before any records are written. A later failure
                ' only reaches the outer Catch, whose rollback is swallowed by Disconnect, so
                ' these changes stay.
                Disconnect(l_server, True)
            End If


            Try

                ' The metadata records are written in a transaction on m_transaction.
                ' CommitTransaction is called with False on success and True in the Catch.
                DataHelper.NewTransaction(m_transaction)
                Dim l_rdata As New RecordData(m_transaction, m_license)
                For Each l_table As TableInfo In l_tables
                    Dim l_rset As New RecordSetInfo("Xpress Object")
                    l_rdata.Init(l_rset)
                    l_rset.SetValue("Type", "TABL")
                    l_rset.SetValue("Name", l_table.Name)
                    l_rset.SetValue("Version", licPart_)
                    l_rset.SetValue("Modified", Now())
                    ' IDs are consecutive from startRange_, one per table, in the order the tables
                    ' were converted.
                    l_rset.SetValue("ID", startRange_)
                    startRange_ = startRange_ + 1

                    l_rset.SetValue("VersionList", "CIMS4.0.0")
                    l_rset.SetValue("MetaData", CompilationHelper.CompileTableInfo(l_table, m_license))
                    l_rset.SetValue("Solution", solution_)
                    Try
                        l_rdata.Insert(l_rset, Nothing, False)
                    Catch ex As Exception
                        ' Only an error whose message equals the formatted ERR_RECORDINSERT text
                        ' switches the record to Modify. Any other error is rethrown.
                        If ex.Message <> String.Format(Globals.GlobalLanguage("ERR_RECORDINSERT"), "Xpress Object") Then
                            Throw ex
                        Else
                            l_rset.Record.NewRecord = False
                            l_rset.xRecord = New RecordInfo(l_rset.Record)
                            l_rdata.Modify(l_rset, False)
                        End If
                    End Try

                    ' Foreign key records are rebuilt once per table, inside the same transaction
                    ' as the object record.
                    UpdateForeignKeys(l_table)

                Next
                DataHelper.CommitTransaction(m_transaction, m_transaction.Connection, False)

            Catch ex As Exception
                DataHelper.CommitTransaction(m_transaction, m_transaction.Connection, True)
                Throw ex
            End Try

        Catch ex As Exception
            LoggingHelper.LogException(ex, 5201)

            'Disconnect from the database server
            If m_server Is Nothing Then
                Disconnect(l_server, False)
            End If

            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Converts the specified table_.
    ''' </summary>
    ''' <param name="table_">The table.</param>
    Private Function Convert(table_ As Table) As TableInfo
        Dim l_table As New TableInfo
        l_table.Name = table_.Name

        ' Existing metadata is used when GetTable succeeds. Otherwise a bare TableInfo with only
        ' Name is kept.
        Try
            l_table = DataHelper.GetTable(table_.Name, m_license, m_transaction, False)
        Catch ex As Exception

        End Try

        ' Keys are always rebuilt from the server's indexes. The primary key is inserted at
        ' position 0, because the rest of the class treats TableKeys(0) as the primary key.
        l_table.TableKeys = New List(Of TableKeyInfo)
        For Each l_index As Index In table_.Indexes
            Dim l_fields As String = ""
            Dim l_included As String = ""
            Dim l_key As New TableKeyInfo
            For Each l_column As IndexedColumn In l_index.IndexedColumns
                If Not l_column.IsIncluded Then
                    If l_fields = "" Then
                        l_fields += l_column.Name
                    Else
                        l_fields &= "," & l_column.Name
                    End If
                Else
                    If l_included = "" Then
                        l_included += l_column.Name
                    Else
                        l_included &= "," & l_column.Name
                    End If
                End If
            Next
            l_key.Columns = l_fields
            l_key.Included = l_included
            l_key.Unique = l_index.IsUnique
            l_key.Filter = l_index.FilterDefinition
            If l_index.IndexKeyType = IndexKeyType.DriPrimaryKey Then
                l_table.TableKeys.Insert(0, l_key)
            Else
                l_table.TableKeys.Add(l_key)
            End If
        Next


        For Each l_column As Column In table_.Columns
            Dim l_newcol As New ColumnInfo
            l_newcol.Name = l_column.Name
            l_newcol.XName = l_column.Name
            l_newcol.Type = ColumnTypeToColumn(l_column.DataType.SqlDataType)
            ' Size is copied only for Blob, Char, Code and Text. Decimal becomes
            ' "precision,scale", for example decimal(18,4) gives "18,4".
            If InfoHelper.TextIn("Blob,Char,Code,Text", l_newcol.Type, ",", False) Then
                l_newcol.Size = l_column.DataType.MaximumLength
            End If
            If l_newcol.Type = "Decimal" Then
                l_newcol.DecimalPlaces = l_column.DataType.NumericPrecision.ToString & "," & l_column.DataType.NumericScale.ToString
            End If

            If l_column.Identity Then
                l_newcol.Identity = True
            End If 'Add Identity

            If l_column.Computed Then
                l_newcol.Formula = l_column.ComputedText
            End If

            If l_column.DataType.SqlDataType.ToString = "TinyInt" Or l_column.DataType.SqlDataType.ToString = "SmallInt" Or l_column.DataType.SqlDataType.ToString = "SmallDateTime" Then
                l_newcol.Small = True
            End If

            l_newcol.Caption = l_column.Name

            ' For a column already in the metadata, only Small and DecimalPlaces are taken from
            ' the server. Its type, size and caption are kept.
            If l_table.Column(l_column.Name) Is Nothing Then
                l_table.AddColumn(l_newcol)
            Else
                Dim l_col As ColumnInfo = l_table.Column(l_column.Name)
                l_col.Small = l_newcol.Small
                l_col.DecimalPlaces = l_newcol.DecimalPlaces
                ' Columns looking up SelectionListItem get Name as display, column and caption,
                ' and a default filter when none is set.
                If l_col.LookupTable = "SelectionListItem" Then
                    l_col.LookupDisplayField = "Name"
                    If l_col.LookupFilters = "" Then
                        l_col.LookupFilters = "SORTING(SortOrder) WHERE(Type=CONST())"
                    End If
                    l_col.LookupColumns = "Name"
                    l_col.LookupColumnCaptions = "Name"

                End If
            End If
        Next

        'Add Foreign Keys
        For Each l_key As ForeignKey In table_.ForeignKeys
            ' Only the first column of each foreign key is used, to set the lookup table and field
            ' of the matching column.
            If l_key.Columns.Count = 0 Then Continue For
            Dim l_col As ColumnInfo = l_table.Column(l_key.Columns.Item(0).Name)
            l_col.LookupTable = l_key.ReferencedTable
            l_col.LookupField = l_key.Columns.Item(0).ReferencedColumn
            l_col.LookupColumns = l_col.LookupField
            l_col.LookupColumnCaptions = l_col.LookupColumns
        Next

        ' Sets the PrimaryKey flags from the rebuilt first key.
        UpdatePrimaryKey(l_table)

        Return l_table
    End Function

    ''' <summary>
    ''' Updates the foreign keys.
    ''' </summary>
    ''' <param name="table_">The table info.</param>
    Private Sub UpdateForeignKeys(table_ As TableInfo)

        ' Linked views get no foreign key records.
        If table_.LinkedView = "" Then

            Dim l_data As New RecordData(m_transaction, m_license)
            Dim l_rset As New RecordSetInfo("Xpress Foreign Key")
            l_data.Init(l_rset)
            ' All existing foreign key records for the table are deleted first, so the loop below
            ' writes the complete current set.
            l_rset.View = ("WHERE(Table=CONST(" & table_.Name & "))")
            l_data.DeleteAll(l_rset, Nothing)

            Dim newline As New RecordSetInfo

            For Each c As ColumnInfo In table_.Columns
                If c.LookupTable <> "" Then
                    'Check compound keys
                    Try
                        Dim ftable As TableInfo = DataHelper.GetTable(c.LookupTable, m_license, m_transaction, False)
                        ' Lookups into tables whose first key has more than one column are
                        ' skipped, as are lookup tables that cannot be loaded.
                        If ftable.TableKeys(0).Columns.Split(","c).Length > 1 Then
                            Continue For
                        End If

                    Catch ex As Exception
                        Continue For
                    End Try

                    newline = New RecordSetInfo("Xpress Foreign Key")
                    l_data.Init(newline)
                    newline.SetValue("Table", table_.Name)
                    newline.SetValue("Field", c.Name)
                    newline.SetValue("Foreign Table", c.LookupTable)
                    newline.SetValue("Foreign Field", c.LookupField)

                    Try
                        ' If the insert fails for any reason, the same record is written with
                        ' Modify instead.
                        l_data.Insert(newline, Nothing, False)
                    Catch ex As Exception
                        newline.Record.NewRecord = False
                        l_data.Modify(newline, True)
                    End Try
                End If
            Next
        End If


    End Sub


    ''' <summary>
    ''' Creates the user.
    ''' </summary>
    ''' <param name="username_">The name of the user.</param>
    ''' <param name="password_">The default password.</param>
    Public Sub CreateUser(username_ As String, password_ As String)


        'Connect to the SQL server
        Dim l_server As Server = Connect()
        Dim l_db As Database = l_server.Databases(m_transaction.Connection.Database)

        Try
            'Do we have a login?
            Dim l_login As Login = l_server.Logins(username_)
            If l_login Is Nothing Then
                l_login = New Login(l_server, username_)
                l_login.LoginType = LoginType.SqlLogin
                l_login.PasswordPolicyEnforced = False
                l_login.Create(password_)
            Else
                l_login.ChangePassword(password_)
                l_login.Alter()
            End If

        Catch ex As Exception
            LoggingHelper.LogException(ex, 0)
            Disconnect(l_server, False)
            Throw ex
        End Try

        Disconnect(l_server, True)

    End Sub


    ''' <summary>
    ''' Syncs the security.
    ''' </summary>
    ''' <param name="user_">The username</param>
    Public Sub SyncSecurity(user_ As String)
        Dim l_server As Server = Connect()
        Dim l_db As Database = l_server.Databases(m_transaction.Connection.Database)
        Try
            ' The user's application role is named as DataHelper's SetAppRole names it.
            Dim l_role As String = ""
            Dim l_pass As String = ""
            ' GetUserRoleDetails fills the role name and a password. Only the role name is used
            ' below.
            InfoHelper.GetUserRoleDetails(user_, l_role, l_pass)
            Dim l_user As New RecordSetInfo("Xpress User")
            l_user.Filter("Username", user_)
            Dim l_list As List(Of RecordInfo) = New RecordData(m_transaction, m_license).FindSet(l_user)
            ' Only the first user record found is synced. When there is none, nothing changes and
            ' the commit ends an empty transaction.
            If l_list.Count > 0 Then
                l_user.Record = l_list(0)
                ' The ApplicationRole is built locally with only Name set. Its name is all that
                ' the Grant calls use.
                SyncUser(l_user, New ApplicationRole With {.Name = l_role}, l_db)
            End If
        Catch ex As Exception
            LoggingHelper.LogException(ex, 0)
            Disconnect(l_server, False)
            Throw ex
        End Try
        Disconnect(l_server, True)
    End Sub

    ''' <summary>
    ''' Checks the security.
    ''' </summary>
    ''' <param name="user_">The username</param>
    ''' <param name="super_">The super_.</param>
    ''' <returns>
    ''' 	<c>true</c> if [check security] [the specified user_]; otherwise, <c>false</c>.
    ''' </returns>
    Public Function CheckSecurity(user_ As String, super_ As Boolean) As Boolean
        'Connect to the SQL server
        Dim l_server As Server = Connect()
        Dim l_db As Database = l_server.Databases(m_transaction.Connection.Database)


        'Check if the user should be added to super or regular
        If super_ Then

            ' Super requires db_owner membership. Non-super requires no db_owner membership and
            ' db_datareader membership. Every path commits, though nothing is changed.
            If l_db.Roles("db_owner").EnumMembers().Contains(user_) = False Then
                Disconnect(l_server, True)
                Return False
            End If

        Else

            If l_db.Roles("db_owner").EnumMembers().Contains(user_) Then
                Disconnect(l_server, True)
                Return False
            End If

            If l_db.Roles("db_datareader").EnumMembers().Contains(user_) = False Then
                Disconnect(l_server, True)
                Return False
            End If

        End If

        Disconnect(l_server, True)


        Return True
    End Function

    ''' <summary>
    ''' Syncs the user.
    ''' </summary>
    ''' <param name="user_">The user_.</param>
    ''' <param name="role_">The role_.</param>
    Private Sub SyncUser(user_ As RecordSetInfo, role_ As ApplicationRole, database_ As Database)
        Dim l_rdata As New RecordData(m_transaction, m_license)
        Dim l_super As Boolean = False
        Dim l_rset As New RecordSetInfo("Xpress User Security Role")
        l_rset.Filter("Username", user_.GetValue("Username"))
        Dim l_list As List(Of RecordInfo) = l_rdata.FindSet(l_rset)
        ' Each security role record is handled on its own. SUPER adds db_owner membership, and any
        ' other role grants that role's table permissions.
        For Each l_linfo As RecordInfo In l_list
            l_rset.Record = l_linfo
            If l_rset.GetValue("Role") = "SUPER" Then
                l_super = True

                database_.Roles("db_owner").AddMember(l_rset.GetValue("Username"))

            Else
                SyncPermissions(l_rset, role_, database_)
            End If
        Next

        ' Users without a SUPER role are removed from db_owner and added to db_datareader. Errors
        ' from either step are ignored.
        If l_super = False Then
            Try
                If database_.Roles("db_owner").EnumMembers().Contains(user_.GetValue("Username")) Then
                    database_.Roles("db_owner").DropMember(user_.GetValue("Username"))
                End If
            Catch ex As Exception

            End Try

            Try
                If database_.Roles("db_datareader").EnumMembers().Contains(user_.GetValue("Username")) = False Then
                    database_.Roles("db_datareader").AddMember(user_.GetValue("Username"))
                End If
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Syncs the permissions.
    ''' </summary>
    ''' <param name="userrole_">The userrole_.</param>
    ''' <param name="role_">The role_.</param>
    Private Sub SyncPermissions(userrole_ As RecordSetInfo, role_ As ApplicationRole, database_ As Database)
        Dim l_rdata As New RecordData(m_transaction, m_license)
        Dim l_rset As New RecordSetInfo("Xpress Security Line")
        ' Only security lines of this role with ObjectType TABL are granted.
        l_rset.Filter("Role", userrole_.GetValue("Role"))
        l_rset.Filter("ObjectType", "TABL")
        Dim l_list As List(Of RecordInfo) = l_rdata.FindSet(l_rset)
        For Each l_linfo As RecordInfo In l_list
            l_rset.Record = l_linfo
            GrantPermissionOnTable(l_rset, l_rset.GetValue("ObjectName"), role_, database_)
        Next
    End Sub

    ''' <summary>
    ''' Grants the permission on table.
    ''' </summary>
    ''' <param name="permission_">The permission_.</param>
    ''' <param name="name_">The name_.</param>
    ''' <param name="role_">The role_.</param>
    Private Sub GrantPermissionOnTable(permission_ As RecordSetInfo, name_ As String, role_ As ApplicationRole, database_ As Database)
        Dim l_grant As Boolean = False
        Dim l_permissions As New ObjectPermissionSet
        ' Select also grants ViewDefinition. l_grant records whether any permission was set.
        If GetBoolean(permission_.GetValue("AllowSelect")) Then l_permissions.Add(ObjectPermission.Select) : l_permissions.Add(ObjectPermission.ViewDefinition) : l_grant = True
        If GetBoolean(permission_.GetValue("AllowInsert")) Then l_permissions.Add(ObjectPermission.Insert) : l_grant = True
        If GetBoolean(permission_.GetValue("AllowModify")) Then l_permissions.Add(ObjectPermission.Update) : l_grant = True
        If GetBoolean(permission_.GetValue("AllowDelete")) Then l_permissions.Add(ObjectPermission.Delete) : l_grant = True

        ' Grants go to the table when it exists, otherwise to a view of the same name.
        Dim l_table As Table = database_.Tables(InfoHelper.FriendifyName(name_))
        If l_table Is Nothing Then
            Dim vw As View = database_.Views(InfoHelper.FriendifyName(name_))
            If vw IsNot Nothing And l_grant Then
                vw.Grant(l_permissions, role_.Name)
            End If
        Else
            If l_grant Then
                l_table.Grant(l_permissions, role_.Name)
            End If
        End If

        ' Prefix matching also reaches View$<name> and the sub-views View$<name>$<table>$<column>,
        ' whose names start with their source table's name.
        For Each v As View In database_.Views
            If v.Name.StartsWith("View$" & InfoHelper.FriendifyName(name_)) Then
                v.Grant(l_permissions, role_.Name)
            End If

        Next
    End Sub

    ''' <summary>
    ''' Gets the boolean.
    ''' </summary>
    ''' <param name="object_">The object_.</param>
    Private Function GetBoolean(object_ As Object) As Boolean
        ' DBNull counts as False. Any other value goes through CBool, which throws when it cannot
        ' convert.
        If IsDBNull(object_) Then
            Return False
        Else
            Return CBool(object_)
        End If
    End Function

    ''' <summary>
    ''' Executes the SQL.
    ''' </summary>
    ''' <param name="connection_">The connection_.</param>
    ''' <param name="sql_">The SQL_.</param>
    Private Function ExecuteSQL(ByRef connection_ As SqlConnection, sql_ As String) As List(Of Object)
        Dim l_Reader As SqlDataReader
        Dim l_list As New List(Of Object)
        Try
            ' Runs on the given connection, not on m_transaction. UpdateTableView and the
            ' rowversion steps pass SMO's own SqlConnectionObject.
            l_Reader = SqlHelper.ExecuteReader(connection_, CommandType.Text, sql_)
            If l_Reader.HasRows Then
                While l_Reader.Read()
                    ' Each row is copied into its own Object array sized by FieldCount. Callers
                    ' read the first value of each array.
                    Dim objects(l_Reader.FieldCount - 1) As Object
                    l_Reader.GetValues(objects)
                    l_list.Add(objects)
                End While
            End If
            Return l_list
        Catch ex As Exception
            LoggingHelper.LogException(ex, 0)
            Throw ex
        Finally
            ' l_Reader is Nothing when ExecuteReader itself failed, which CloseReader allows.
            CloseReader(l_Reader)
        End Try
    End Function

    ''' <summary>
    ''' Closes the reader.
    ''' </summary>
    ''' <param name="reader_">The reader_.</param>
    Private Sub CloseReader(ByRef reader_ As SqlDataReader)
        ' Accepts Nothing, so ExecuteSQL can call it from Finally on every path.
        If reader_ IsNot Nothing Then
            reader_.Close()
        End If
    End Sub


End Class
