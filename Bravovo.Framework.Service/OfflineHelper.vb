' Builds offline data packs for a user and applies packs that come back. DownloadDataPack reads
' the "Xpress Offline Object" entries to gather pages, code modules, table definitions and table
' records, then serializes them with an encrypted username into JSON. It also inserts a "Created"
' row in "Xpress Offline Data Pack", whose ID names the returned file. UploadDataPack reads a
' named pack, turns its three record lists into insert, modify and delete operations for
' BatchProcess, and UpdateDataPackStatus moves the pack's status to "Uploaded" and then "Applied".
Imports System.Linq
Imports Bravovo.Framework.LoggingLayer
Public Class OfflineHelper

    ''' <summary>
    ''' Private so the class cannot be instantiated.
    ''' </summary>
    Private Sub New()

    End Sub

#Region "Data Pocket Methods"

    ''' <summary>
    ''' With pack_ 0 the result also carries pages, code modules and every table definition, and
    ''' records for tables whose Pack is 0. Any other pack_ carries records only for tables whose
    ''' Pack matches, with empty page, table and module lists.
    ''' </summary>
    Public Shared Function DownloadDataPack(auth_ As InfoLayer.AuthInfo, pack_ As Integer) As String()
        Dim l_Service = LoadExtension(auth_)
        Dim l_RecordData As New DataLayer.RecordData(l_Service.GetTransaction, l_Service.GetLicense)

        Dim l_FromRecordSet As New InfoLayer.RecordSetInfo("Xpress Offline Object")
        Dim l_FromRecords As List(Of InfoLayer.RecordInfo)

        Dim l_OfflinePages As New List(Of Bravovo.Framework.InfoLayer.PageInfo)
        Dim l_OfflineTables As New List(Of Bravovo.Framework.InfoLayer.TableInfo)
        Dim l_OfflineCodeModules As New List(Of Bravovo.Framework.InfoLayer.CodeModuleInfo)
        Dim l_OfflineRecords As New List(Of List(Of OfflineRecord))

        l_Service.MyMessage = "Generating Data"
        If pack_ = 0 Then

            'Downloading pages
            l_FromRecordSet.View = "WHERE(Type=CONST(PAGE))"
            l_FromRecords = l_RecordData.FindSet(l_FromRecordSet)
            For Each l_Record In l_FromRecords
                Dim l_Page = l_Service.PageFetch(l_Record.GetValue("Name"), True)
                l_OfflinePages.Add(l_Page)
            Next

            'Downloading code modules
            l_FromRecordSet.View = "WHERE(Type=CONST(CODE))"
            l_FromRecords = l_RecordData.FindSet(l_FromRecordSet)
            For Each l_Record In l_FromRecords
                Dim l_CodeModule = l_Service.CodeModuleFetch(l_Record.GetValue("Name"), False)
                l_OfflineCodeModules.Add(l_CodeModule)
            Next

        End If


        'Retrieving tables
        l_FromRecordSet.View = "WHERE(Type=CONST(TABL))"
        l_FromRecords = l_RecordData.FindSet(l_FromRecordSet)
        ' One-based position of the table, shown only in the pack-0 progress message.
        Dim l_Counter As Integer = 1
        For Each l_Record In l_FromRecords
            If pack_ > 0 Then
                l_Service.MyMessage = "Fetching Additional Data - Pack " & pack_.ToString
            Else
                l_Service.MyMessage = "Fetching Data - " + l_Record.GetValue("Name") + " (" + l_Counter.ToString + " of " + l_FromRecords.Count.ToString + ")"
            End If

            l_Counter += 1

            Dim l_Table = l_Service.TableFetch(l_Record.GetValue("Name"), True)
            ' Only full packs send table definitions, so a numbered pack's record lists cannot be
            ' matched to tables by index.
            If pack_ = 0 Then l_OfflineTables.Add(l_Table)

            ' The entry's Pack value, with 0 given as the default, decides whether this table's
            ' records belong to the requested pack.
            If InfoLayer.InfoHelper.DefaultValue(l_Record.GetValue("Pack"), 0) <> pack_ Then
                If pack_ = 0 Then
                    ' For a full pack, an empty list keeps the record lists at the same index as
                    ' the table list, so the third table always has the third record list.
                    l_OfflineRecords.Add(New List(Of OfflineRecord))
                End If
            Else


                'Query data
                Dim l_View As String = l_Record.GetValue("Object View")
                If l_View Is Nothing Then
                    l_View = ""
                End If
                ' An empty view is still passed through ViewSubstitute, so the query always goes
                ' through it.
                l_View = ViewSubstitute(auth_, l_View)

                ' Collects the table's calculated columns for the RecordSet call. Product.Document
                ' is left out even when it is calculated.
                Dim l_CalculatedColumns As New ArrayList
                For Each l_Column In l_Table.Columns
                    Dim l_IsProduct As Boolean = False
                    If l_Table.Name = "Product" And l_Column.Name = "Document" Then l_IsProduct = True
                    If l_Column.Calculated And Not l_IsProduct Then l_CalculatedColumns.Add(l_Column.Name)
                Next

                Dim l_List As New List(Of OfflineRecord)
                Dim l_Records = l_Service.RecordSet(l_Record.GetValue("Name"), l_View, False, l_CalculatedColumns, New ArrayList, New ArrayList, False)

                For Each l_TableRecord As InfoLayer.RecordInfo In l_Records
                    Dim l_OfflineRecord = New OfflineRecord
                    l_OfflineRecord.RecID = l_TableRecord.RecID

                    For Each l_Field As Bravovo.Framework.InfoLayer.RecordFieldInfo In l_TableRecord.Fields
                        ' Each field becomes a two-element array of name and value.
                        l_OfflineRecord.Fields.Add(New Object() {l_Field.Name, l_Field.Value})
                    Next

                    l_List.Add(l_OfflineRecord)
                Next
                l_OfflineRecords.Add(l_List)

            End If


        Next

        l_Service.MyMessage = "Downloading Data Pack..."

        ' The order pages, tables, code modules, records and credentials is positional in the
        ' JSON, so a reader must index by position.
        Dim l_SerialObj As New ArrayList
        l_SerialObj.Add(l_OfflinePages)
        l_SerialObj.Add(l_OfflineTables)
        l_SerialObj.Add(l_OfflineCodeModules)
        l_SerialObj.Add(l_OfflineRecords)

        Dim l_UserName As String = auth_.Username
        ' The username is encrypted with the session's USERHASH, which GetOfflineCookie also
        ' returns beside the username.
        Dim l_UserCredentials As String = (New InfoLayer.Crypto(l_Service.WebSession(Globals.S_OBJECTS.USERHASH))).Encrypt(l_UserName)
        l_SerialObj.Add(l_UserCredentials)

        Dim l_Result As String = ToJSON(l_SerialObj)


        'Create temp data pack object so we can store things
        Dim l_NewRecordSet As New InfoLayer.RecordSetInfo("Xpress Offline Data Pack")
        l_RecordData.Init(l_NewRecordSet)
        l_NewRecordSet.SetValue("Username", auth_.Username)
        l_NewRecordSet.SetValue("Status", "Created")
        l_NewRecordSet.SetValue("Created Date", Now)
        l_NewRecordSet.SetValue("Created Time", Now)
        l_NewRecordSet.SetValue("Size", 0)
        l_RecordData.Insert(l_NewRecordSet)

        l_Service.MyMessage = ""

        Return New String() {"DataPack" & l_NewRecordSet.GetValue("ID").ToString & ".pak", l_Result}
    End Function

    Public Shared Function GetOfflineCookie(auth_ As InfoLayer.AuthInfo) As String
        Dim l_Service = LoadExtension(auth_)
        ' Joined with a pipe, for example "jsmith|<hash>".
        Return auth_.Username + "|" + l_Service.WebSession(Globals.S_OBJECTS.USERHASH)
    End Function

    ''' <summary>
    ''' name_ must have the "DataPack&lt;digits&gt;.pak" form that UpdateDataPackStatus parses. The
    ''' status becomes "Uploaded" before any parsing, so a failed apply leaves it at "Uploaded"
    ''' rather than "Applied".
    ''' </summary>
    Public Shared Function UploadDataPack(auth_ As Bravovo.Framework.InfoLayer.AuthInfo, name_ As String) As List(Of String)
        Dim l_Service = LoadExtension(auth_)
        Dim l_Messages As List(Of String)

        UpdateDataPackStatus(name_, l_Service, "Uploaded")
        l_Service.MyMessage = ""
        l_Service.WebSession(Globals.S_OBJECTS.PROCESSING) = True

        Try
            ' The second element of GetFile's result holds the content as chunks, which are joined
            ' with no separator.
            Dim l_Chunks As String() = GetFile(name_)(1)
            Dim l_Result As String = String.Join("", l_Chunks)
            LoggingHelper.LogDebug("Uploading data pack: " & l_Result, 0)

            Dim l_SerialObj As Object() = FromJSON(Of Object())(l_Result)

            ' Slots 0, 1 and 2 of the pack hold new, changed and deleted records. They are queued
            ' in that order, each with its own Timestamp.
            Dim processes As New ArrayList

            'Insert into tables
            For Each l_RecordObj As Object In l_SerialObj(0)
                Dim l_Record As New InfoLayer.RecordInfo(l_RecordObj)
                ' Marks the record as new before it is queued for insert.
                l_Record.NewRecord = True
                processes.Add(New InfoLayer.RecordProcessInfo(l_Record, "INS", l_Record.Timestamp))

            Next

            For Each l_RecordObj As Object In l_SerialObj(1)
                Dim l_Record As New InfoLayer.RecordInfo(l_RecordObj)
                processes.Add(New InfoLayer.RecordProcessInfo(l_Record, "MOD", l_Record.Timestamp))
            Next

            For Each l_RecordObj As Object In l_SerialObj(2)
                Dim l_Record As New InfoLayer.RecordInfo(l_RecordObj)
                processes.Add(New InfoLayer.RecordProcessInfo(l_Record, "DEL", l_Record.Timestamp))
            Next

            l_Messages = BatchProcess(processes, l_Service, True, (Not l_Service.TransactionStarted)) 'Checks to see if the transaction is started if not it will start it and commit it.
            LoggingHelper.LogDebug("Upload done", 0)
            UpdateDataPackStatus(name_, l_Service, "Applied")
        Finally
            ' Runs even when parsing or the batch throws, so PROCESSING is always cleared and a
            ' set DELAYDISCONNECT is acted on.
            l_Service.WebSession(Globals.S_OBJECTS.PROCESSING) = False
            If l_Service.WebSession(Globals.S_OBJECTS.DELAYDISCONNECT) = True Then
                l_Service.Disconnect(False)
            End If
        End Try

        Return l_Messages

    End Function

    Public Shared Sub UpdateDataPackStatus(name_ As String, ByRef service_ As Object, status_ As String)
        ' "DataPack42.pak" gives "42". An empty or non-digit result throws before any query, so
        ' only digits reach the WHERE clause.
        Dim l_ID As String = name_.Replace("DataPack", "").Replace(".pak", "")
        If l_ID.Length = 0 OrElse Not l_ID.All(Function(c) c >= "0"c AndAlso c <= "9"c) Then Throw New Exception("Cannot find data pack on server")

        ' A transaction is opened here only when none is active, and only that one is committed or
        ' rolled back. Otherwise the caller's transaction owns the change.
        Dim l_Started = (Not service_.TransactionStarted)
        If l_Started Then service_.BeginTransaction()
        Try

            Dim l_RecordData As New DataLayer.RecordData(service_.GetTransaction, service_.GetLicense)
            Dim l_RecordSet As New InfoLayer.RecordSetInfo("Xpress Offline Data Pack")
            l_RecordSet.View = "WHERE(ID=CONST(" & l_ID & "))"
            l_RecordData.FindSet(l_RecordSet)
            ' A well-formed ID with no matching row fails with the same message as a bad name.
            If l_RecordSet.Count = 0 Then Throw New Exception("Cannot find data pack on server")

            l_RecordSet.SetValue("Status", status_)
            l_RecordData.Modify(l_RecordSet, True)

            If l_Started Then service_.CommitTransaction()

        Catch ex As Exception
            If l_Started Then service_.RollbackTransaction()
            Throw ex
        End Try
    End Sub

#End Region

End Class
