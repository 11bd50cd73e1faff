' Installs, updates, exports and imports solution packages, where a package is a set of table,
' page and code module objects plus the records that go with it. Incoming objects pass through
' GetUpdates, which drops unchanged ones, then AddSolutionMetaData or AddObjectMetaData, which
' store object blobs, then AddTables, which builds the physical tables in dependency order via
' OrderByDependency, and last AddSolutionRecordData, which replaces the solution's records. The
' Collection cache filled by AddTables, keyed by table name, is read again by
' AddSolutionRecordData. Exports and splits serialise ObjectsInfo to XML and store each result
' through SaveFile in the session file collection, where the caller picks it up by the returned
' name.
Imports Bravovo.Framework.DataLayer
Imports Bravovo.Framework.InfoLayer
Imports Bravovo.Framework.LoggingLayer
Imports Bravovo.Framework.URL
Imports Ionic.Zip
Imports System.Web

Public Class SolutionHelper

    ''' <summary>
    ''' Every member is Shared, so the private constructor keeps the class from being instantiated.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Registers a new instance whose connection string still has the {0} user and {1} password
    ''' placeholders; SetupDatabase fills them in later from the supplied credentials.
    ''' </summary>
    Public Shared Sub SetupInstance(ByVal name_ As String, ByVal cust_ As String, ByVal dbserver_ As String, ByVal db_ As String)

        Dim inst_ As InstanceInfo = New InfoLayer.InstanceInfo()
        ' The {0} and {1} tokens must stay in this template, because SetupDatabase passes it
        ' straight to String.Format with the username and password.
        inst_.ConnectionString = "User Id={0};password={1};data source=" + dbserver_ + ";initial catalog=" + db_ + ";persist security info=True;Application Name=" + Branding.BrandingHelper.APP_NAME + ";Connect Timeout=200;pooling='false';Max Pool Size=200"
        inst_.LicenseGroup = cust_
        inst_.SiteTitle = "New " + Branding.BrandingHelper.APP_NAME + " Site"
        inst_.Timeout = 20
        ApplicationHelper.SaveInstance(name_, inst_)

    End Sub

    ''' <summary>
    ''' Creates a fresh database for an instance registered by SetupInstance. It fills in the
    ''' credentials, builds the system solution's tables, writes its object metadata, then inserts
    ''' the solution records plus an admin user, its roles and the host entry, all on one
    ''' transaction.
    ''' </summary>
    Public Shared Sub SetupDatabase(ByVal auth_ As AuthInfo, ByVal host_ As String)

        Dim instName_ As String = auth_.Instance
        Dim inst_ As InstanceInfo = ApplicationHelper.LoadInstance(instName_)
        ' SetupInstance must have saved the instance under auth_.Instance first, otherwise setup
        ' stops here.
        If inst_ Is Nothing Then
            Throw New Exception("Instance " + instName_ + " was not found.")
        End If
        LoggingHelper.LogDebug("SetupDatabase: Got Instance", 0)

        ' The license is built in memory with one part rather than loaded. The same object is
        ' passed to the table, metadata and record steps below.
        Dim lic_ As LicenseInfo = New LicenseInfo()
        Dim pinf_ As PartInfo = New PartInfo()
        pinf_.ID = "00002"
        pinf_.Key = "LICENSE_PART_KEY_PLACEHOLDER"
        lic_.AvailableParts = New PartsInfo()
        lic_.AvailableParts.AvailableParts = {pinf_}
        LoggingHelper.LogDebug("SetupDatabase: Generated License", 0)

        Dim conn_ As SqlClient.SqlConnection = Nothing
        Dim trans_ As SqlClient.SqlTransaction = Nothing
        DataHelper.ClearTransaction(conn_, trans_)

        ' With a template such as "User Id={0};password={1};..." and a username of "admin", the
        ' {0} slot becomes "admin" and {1} becomes the password. The filled string is also saved
        ' back to the instance on the next lines, so later loads of the instance get the concrete
        ' credentials.
        Dim connString_ = String.Format(inst_.ConnectionString, auth_.Username, auth_.Password)
        inst_.ConnectionString = String.Format(inst_.ConnectionString, auth_.Username, auth_.Password)
        ApplicationHelper.SaveInstance(instName_, inst_)

        trans_ = DataHelper.GetTransaction(auth_.Username, conn_, trans_, connString_, False)
        LoggingHelper.LogDebug("SetupDatabase: Connected to the Database", 0)

        Try
            ' The system solution is downloaded rather than read from disk. Its TABL objects are
            ' turned into tables first, on the transaction opened above.
            Dim sol_ As SolutionInfo = ApplicationHelper.ExecuteEndpoint(Of SolutionInfo)(URLHelper.URL_SYSTEM, 10000)
            LoggingHelper.LogDebug("SetupDatabase: Downloaded system solution", 0)
            Dim cache_ As Collection = New Collection()
            AddTables(sol_.GetObjectsByType("TABL"), trans_, lic_, cache_, Nothing, False)
            LoggingHelper.LogDebug("SetupDatabase: Added Tables", 0)

            ' Metadata and records are written after DataHelper.NewTransaction is called on the
            ' same transaction object that was used for the tables.
            DataHelper.NewTransaction(trans_)
            ' Passing Nothing as the service makes AddSolutionMetaData insert every object blob
            ' without checking for an existing row, and skip cache eviction. That suits an empty
            ' database.
            AddSolutionMetaData(sol_, trans_, lic_, Nothing)
            LoggingHelper.LogDebug("SetupDatabase: Added meta data", 0)

            ' The records added to sol_.Records here are inserted together with the downloaded
            ' solution records. They create a login for the setup user with the same text as
            ' username and full name, link it to the ADMIN role and the SUPER security role, and
            ' register host_ as host ID 1.
            Dim recInst_ As RecordInfo = New RecordInfo("Xpress User: " + auth_.Username)
            recInst_.Table = "Xpress User"
            recInst_.Fields.Add(New RecordFieldInfo("Username", "Code", auth_.Username, "", True))
            recInst_.Fields.Add(New RecordFieldInfo("Full Name", "Text", auth_.Username, "", True))
            recInst_.Fields.Add(New RecordFieldInfo("Enabled", "Boolean", True, "", True))
            recInst_.Fields.Add(New RecordFieldInfo("Login Type", "Text", "Login", "", True))
            recInst_.Fields.Add(New RecordFieldInfo("Password", "Text", auth_.Password, "", True))
            sol_.Records.Add(recInst_)

            Dim recInst2_ As RecordInfo = New RecordInfo("Xpress User Role: ADMIN")
            recInst2_.Table = "Xpress User Role"
            recInst2_.Fields.Add(New RecordFieldInfo("Username", "Code", auth_.Username, "", True))
            recInst2_.Fields.Add(New RecordFieldInfo("Role", "Code", "ADMIN", "", True))
            sol_.Records.Add(recInst2_)

            Dim recInst3_ As RecordInfo = New RecordInfo("Xpress User Security Role: SUPER")
            recInst3_.Table = "Xpress User Security Role"
            recInst3_.Fields.Add(New RecordFieldInfo("Username", "Code", auth_.Username, "", True))
            recInst3_.Fields.Add(New RecordFieldInfo("Role", "Code", "SUPER", "", True))
            sol_.Records.Add(recInst3_)

            Dim recInst4_ As RecordInfo = New RecordInfo("Xpress Hosts: " + host_)
            recInst4_.Table = "Xpress Hosts"
            recInst4_.Fields.Add(New RecordFieldInfo("ID", "Integer", 1, "", True))
            recInst4_.Fields.Add(New RecordFieldInfo("Host", "Text", host_, "", True))
            sol_.Records.Add(recInst4_)

            ' Before inserting, AddSolutionRecordData also deletes existing security, roles,
            ' tours, offline objects and global search rows for this solution and appends the
            ' Xpress Solution record.
            AddSolutionRecordData(sol_, trans_, conn_, lic_, cache_, Nothing)
            LoggingHelper.LogDebug("SetupDatabase: Added solution records", 0)

            ' The third argument is False on success here and True in the failure path below. The
            ' same pattern is used inside AddSolutionRecordData.
            DataHelper.CommitTransaction(trans_, conn_, False)
        Catch ex As Exception
            DataHelper.CommitTransaction(trans_, conn_, True)
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Asks the solution's own URL with "Check" appended for a two-element string array. Element 0
    ''' is compared with the installed Version, and element 1 is appended to the prompt. An empty
    ''' string means no prompt is shown.
    ''' </summary>
    Public Shared Function CheckUpdate(ByRef service_ As WebService, ByVal sol_ As RecordInfo) As String

        Dim ver_() As String = ApplicationHelper.ExecuteEndpoint(Of String())(sol_.GetValue("URL") + "Check", 10000)
        ' Only a positive CompareVersion result of the installed version against the remote one
        ' produces the update prompt. Zero or negative results fall through to the empty return.
        If InfoHelper.CompareVersion(sol_.GetValue("Version"), ver_(0)) > 0 Then
            Return "A new version of " + sol_.GetValue("Name") + " is available. Update? " + ver_(1)
        End If

        Return ""

    End Function

    ''' <summary>
    ''' Downloads a solution and applies only the objects that GetUpdates reports as changed. The
    ''' metadata is committed in one transaction, the tables are rebuilt, and then the solution
    ''' records are replaced in a second transaction. The returned HTML reports the counts and, when
    ''' customized objects were held back, says they need a manual merge.
    ''' </summary>
    Public Shared Function UpdateSolution(ByRef service_ As WebService, ByVal url_ As String, Optional skipCustomized_ As Boolean = True) As String

        '  *** Start by downloading the solution ***
        service_.MyMessage = "Downloading solution..."

        Dim merge_ As ObjectsInfo = New ObjectsInfo()
        Dim newobjs_ = New ObjectsInfo()
        ' merge_ being Nothing switches off customized-object tracking in GetUpdates, so
        ' customized objects are overwritten like any other changed object.
        If skipCustomized_ = False Then merge_ = Nothing

        Dim sol_ As SolutionInfo = ApplicationHelper.ExecuteEndpoint(Of SolutionInfo)(url_, 30000)
        ' The count is taken before filtering so the skipped total can be computed at the end. For
        ' example, 10 downloaded objects of which 7 are returned gives "Updated: 7" and "Skipped:
        ' 3".
        Dim upc_ As Integer = sol_.Objects.Count
        ' merge_ and newobjs_ are filled by GetUpdates as a side effect with the installed and
        ' incoming versions of customized objects.
        Dim objects_ = GetUpdates(service_, sol_.Objects, merge_, newobjs_)
        sol_.Objects = objects_

        '  *** Add the metadata of the objects ***
        Try
            service_.MyMessage = "Adding object metadata..."
            service_.BeginTransaction()
            AddSolutionMetaData(sol_, service_.GetTransaction, service_.GetLicense(), service_)
            service_.CommitTransaction()
        Catch ex As Exception
            service_.RollbackTransaction()
            Throw ex
        End Try

        '  *** Add the tables ***
        Dim cache_ As Collection = New Collection()
        service_.MyMessage = "Adding tables..."
        ' This step runs on the service's current transaction without the Begin/Commit pair used
        ' around the other two steps. It also fills cache_ for the record step.
        AddTables(sol_.GetObjectsByType("TABL"), service_.GetTransaction, service_.GetLicense(), cache_, service_, False)

        '  *** Lastly, add the solution record data ***
        Try
            service_.MyMessage = "Adding solution records..."
            service_.BeginTransaction()
            AddSolutionRecordData(sol_, service_.GetTransaction, service_.MyConnection, service_.GetLicense(), cache_, service_)
            service_.CommitTransaction()
        Catch ex As Exception
            service_.RollbackTransaction()
            Throw ex
        End Try

        ' *** Return the skipped objects if necessary ***
        Dim skipped_ As String = ""
        ' When skipping was off, merge_ is Nothing here, so it is replaced with an empty set to
        ' make the Count check below false without a null reference.
        If skipCustomized_ = False Then merge_ = New ObjectsInfo()
        ' Two files are produced for a manual merge: CustomizedObjects holds the installed
        ' customized objects, and NewObjects holds the incoming versions. Each name gets a tick
        ' suffix and the files expire after 30 minutes.
        If merge_.Objects.Count > 0 Then

            skipped_ = "<br/><br/><p>One or more objects need to be merged manually. Please merge and upload using the Object Designer.</p>"
            Dim sw_ As Utf8StringWriter = New Utf8StringWriter()
            Dim xs_ As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(GetType(ObjectsInfo))
            Dim sw2_ As Utf8StringWriter = New Utf8StringWriter()
            Dim xs2_ As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(GetType(ObjectsInfo))
            xs_.Serialize(sw_, merge_)
            SaveFile(sw_.ToString, "CustomizedObjects", 30, True)
            xs2_.Serialize(sw2_, newobjs_)
            SaveFile(sw2_.ToString, "NewObjects", 30, True)

        End If

        ' sol_.UpdateText comes from the downloaded solution and is placed into the HTML as is.
        Return "<p>Updated: " + objects_.Count.ToString + " Objects<br/>Skipped: " + (upc_ - objects_.Count).ToString + " Objects</p><p>" + sol_.UpdateText + "</p>" + skipped_

    End Function

    ''' <summary>
    ''' Looks up the first matching row of the Xpress Enabled Objects View for the type and name and
    ''' returns its Enabled value. It returns False when there is no row. The trace is stopped in
    ''' Finally on every path, including errors.
    ''' </summary>
    Public Shared Function CheckSolutionActive(ByVal type_ As String, ByVal name_ As String, ByRef transaction_ As Object, ByVal lic_ As LicenseInfo, ByVal tbl_ As TableInfo) As Boolean

        TraceHelper.StartTrace("CheckSolutionActive - " & name_, "ServiceLayer")
        Try
            Dim data_ = New DataLayer.RecordData(transaction_, lic_)
            Dim set_ = New RecordSetInfo("Xpress Enabled Objects View")
            set_.Filter("Type", type_)
            set_.Filter("Name", name_)
            data_.FindSet(set_, tbl_, Nothing, False)
            If set_.Count > 0 Then Return set_.GetValue("Enabled")
            Return False
        Catch ex As Exception
            Throw ex
        Finally
            TraceHelper.StopTrace()
        End Try

    End Function

    ''' <summary>
    ''' In individual mode, one XML file per object in the view is written, named "Type Name"
    ''' without a tick suffix, and an empty string is returned. Otherwise a single XML file is
    ''' written for the whole view and its generated name is returned.
    ''' </summary>
    Public Shared Function ExportObjects(ByRef service_ As WebService, ByVal view_ As String, ByVal src_ As Boolean, Optional individual_ As Boolean = False) As String

        If individual_ Then
            ' The session file collection is emptied first. Individual files have fixed names, and
            ' Collection.Add throws on a key that is already present.
            CType(Globals.GlobalWebSession(S_OBJECTS.G_FILES), Collection).Clear()
            Dim objects_ As List(Of RecordInfo) = DataHelper.FindSet("Xpress Object", view_, service_.GetTransaction, service_.GetLicense, Nothing)
            For Each obj_ As RecordInfo In objects_
                ' A view string of the form WHERE(Type=CONST(x),Name=CONST(y)) is built for each
                ' object, so every file holds exactly the objects matching that type and name.
                Dim objs_ As ObjectsInfo = DataHelper.ExportObjects("WHERE(Type=CONST(" + obj_.GetValue("Type") + "),Name=CONST(" + obj_.GetValue("Name") + "))", src_, service_.GetTransaction, service_.GetLicense)
                Dim sw_ As Utf8StringWriter = New Utf8StringWriter()
                Dim xs_ As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(GetType(ObjectsInfo))
                xs_.Serialize(sw_, objs_)
                SaveFile(sw_.ToString, obj_.GetValue("Type") + " " + obj_.GetValue("Name"), 30, False)
            Next
            Return ""
        End If

        Dim exported_ As ObjectsInfo = DataHelper.ExportObjects(view_, src_, service_.GetTransaction, service_.GetLicense)
        Dim sw2_ As Utf8StringWriter = New Utf8StringWriter()
        Dim xs2_ As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(GetType(ObjectsInfo))
        xs2_.Serialize(sw2_, exported_)
        Return SaveFile(sw2_.ToString, "", 30, True)

    End Function

    ''' <summary>
    ''' Same as the bulk path of ExportObjects, but the objects come from
    ''' DataHelper.ExportObjectBackup and are saved under a tick-stamped name valid for 30 minutes.
    ''' </summary>
    Public Shared Function ExportObjectBackup(ByRef service_ As WebService, ByVal view_ As String, ByVal src_ As Boolean) As String

        Dim objects_ As ObjectsInfo = DataHelper.ExportObjectBackup(view_, src_, service_.GetTransaction, service_.GetLicense)
        Dim sw_ As Utf8StringWriter = New Utf8StringWriter()
        Dim xs_ As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(GetType(ObjectsInfo))
        xs_.Serialize(sw_, objects_)
        Return SaveFile(sw_.ToString, "", 30, True)

    End Function

    ''' <summary>
    ''' Imports an uploaded XML export. Each table, page and code module definition is recompiled
    ''' into its object's MetaData, unchanged objects are filtered out unless ImportAll is set, and
    ''' then the metadata and tables are written. Unlike UpdateSolution, no records are inserted.
    ''' </summary>
    Public Shared Function UploadObjects(ByRef service_ As WebService, ByVal name_ As String) As String

        Dim file_() As Object = ApplicationHelper.GetFile(name_)
        Dim cnt_ As Integer = 0
        Dim objects_ As ObjectsInfo
        Try
            ' Element 1 of the stored file is the upload split into string chunks. Joined, they
            ' form a data URL whose payload starts after "base64,", and adding 7, the length of
            ' that marker, skips it.
            Dim bits_() As String = file_(1)
            Dim dataUrl_ = String.Join("", bits_)
            Dim bytes_ As Byte() = Convert.FromBase64String(dataUrl_.Substring(dataUrl_.IndexOf("base64,") + 7))
            Dim xml_ As String = System.Text.Encoding.UTF8.GetString(bytes_)
            Dim ser_ As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(GetType(ObjectsInfo))
            Dim rdr_ As New System.IO.StringReader(xml_)
            objects_ = ser_.Deserialize(rdr_)
        Catch ex As Exception
            ' Any decoding or deserialisation failure is rethrown with only its message, so the
            ' original stack trace is lost here.
            Throw New Exception("Unable to import XML. Error: " + ex.Message)
        End Try

        '  *** Compile the pages, tables and code modules ***
        Dim objs_ As List(Of ObjectInfo) = New List(Of ObjectInfo)
        ' Definitions are matched to objects by type code and name. A definition with no matching
        ' object entry is ignored, and an object with no definition keeps the MetaData it arrived
        ' with.
        For Each tbl_ As TableInfo In objects_.Tables
            Dim obj_ As ObjectInfo = objects_.GetObjectByName("TABL", tbl_.Name)
            If obj_ IsNot Nothing Then
                obj_.MetaData = CompilationHelper.CompileTableInfo(tbl_, service_.GetLicense())
            End If
        Next
        For Each page_ As PageInfo In objects_.Pages
            Dim obj_ As ObjectInfo = objects_.GetObjectByName("PAGE", page_.Name)
            If obj_ IsNot Nothing Then
                obj_.MetaData = CompilationHelper.CompilePageInfo(page_, service_.GetLicense())
            End If
        Next
        For Each code_ As CodeModuleInfo In objects_.CodeModules
            Dim obj_ As ObjectInfo = objects_.GetObjectByName("CODE", code_.Name)
            If obj_ IsNot Nothing Then
                obj_.MetaData = CompilationHelper.CompileCodeModuleInfo(code_, service_.GetLicense())
            End If
        Next

        ' The count is taken before GetUpdates filters the list, so it can be used in the skipped
        ' total below.
        cnt_ = objects_.Objects.Count
        If objects_.ImportAll = False Then
            ' Both tracking sets are Nothing, so customized objects are not held back; every new
            ' or changed object is imported.
            objs_ = GetUpdates(service_, objects_.Objects, Nothing, Nothing)
            objects_.Objects = objs_
        End If

        '  *** Add the metadata of the objects ***
        Try
            service_.MyMessage = "Adding object metadata..."
            service_.BeginTransaction()
            ' AddObjectMetaData stores each object under its own Version and Solution, not a
            ' solution-wide license part.
            AddObjectMetaData(objects_, service_.GetTransaction, service_)
            service_.CommitTransaction()
        Catch ex As Exception
            service_.RollbackTransaction()
            Throw ex
        End Try

        '  *** Add the tables ***
        service_.MyMessage = "Adding tables..."
        AddTables(objects_.GetObjectsByType("TABL"), service_.GetTransaction, service_.GetLicense, Nothing, service_, False)

        '  *** Show a message ***
        If objects_.ImportAll = False Then
            Return "<p>Updated: " + objs_.Count.ToString + " Objects<br/>Skipped: " + (cnt_ - objs_.Count).ToString + " Objects</p>"
        Else
            Return "<p>Imported: " + cnt_.ToString + " Objects</p>"
        End If

    End Function

    ''' <summary>
    ''' Combines every .xml entry of an uploaded ZIP into one ObjectsInfo. Tables, pages, code
    ''' modules and objects are concatenated without removing duplicates, and the result is returned
    ''' as a single tick-named XML file.
    ''' </summary>
    Public Shared Function MergeObjects(ByRef service_ As WebService, ByVal name_ As String) As String

        Dim file_() As Object = ApplicationHelper.GetFile(name_)
        Dim obj_ As ObjectsInfo = New ObjectsInfo()
        Try
            Dim bits_() As String = file_(1)
            Dim dataUrl_ = String.Join("", bits_)
            Dim bytes_ As Byte() = Convert.FromBase64String(dataUrl_.Substring(dataUrl_.IndexOf("base64,") + 7))
            ' The upload is written to Merge.zip in the application root so that Ionic.Zip can
            ' open it by path. FileMode.Create replaces any file left by an earlier merge.
            Dim fs_ As System.IO.FileStream = New System.IO.FileStream(HttpContext.Current.Server.MapPath("~/") + "Merge.zip", System.IO.FileMode.Create)
            fs_.Write(bytes_, 0, bytes_.Length)
            fs_.Close()
            Using zip_ As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(HttpContext.Current.Server.MapPath("~/") + "Merge.zip")
                For Each entry_ As Ionic.Zip.ZipEntry In zip_
                    ' The extension test is case-insensitive, and entries that are not XML are
                    ' skipped.
                    If entry_.FileName.ToLower.EndsWith(".xml") Then
                        Using memst_ As System.IO.MemoryStream = New System.IO.MemoryStream()
                            entry_.Extract(memst_)
                            memst_.Seek(0, System.IO.SeekOrigin.Begin)
                            ' The buffer is sized to the stream length, so Length - 1 is the upper
                            ' bound of the VB array. A 100-byte entry gives indexes 0 to 99.
                            Dim bytes2_(memst_.Length - 1) As Byte
                            memst_.Read(bytes2_, 0, memst_.Length)
                            Dim ser2_ As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(GetType(ObjectsInfo))
                            Dim xml_ = System.Text.Encoding.UTF8.GetString(bytes2_)
                            Dim rdr2_ As New System.IO.StringReader(xml_)
                            Dim objs_ As ObjectsInfo = ser2_.Deserialize(rdr2_)
                            obj_.Tables.AddRange(objs_.Tables)
                            obj_.Pages.AddRange(objs_.Pages)
                            obj_.CodeModules.AddRange(objs_.CodeModules)
                            obj_.Objects.AddRange(objs_.Objects)
                        End Using
                    End If
                Next
            End Using
        Catch ex As Exception
            Throw New Exception("Unable to import ZIP. Error: " + ex.Message)
        End Try

        Dim sw_ As Utf8StringWriter = New Utf8StringWriter()
        Dim xs_ As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(GetType(ObjectsInfo))
        xs_.Serialize(sw_, obj_)
        Return SaveFile(sw_.ToString, "", 30, True)

    End Function

    ''' <summary>
    ''' Splits one uploaded XML export into one file per definition, named "TABL name", "PAGE name"
    ''' or "CODE name". Each file holds that definition together with its matching object entry.
    ''' </summary>
    Public Shared Function SplitObjects(ByRef service_ As WebService, ByVal name_ As String) As String

        Dim file_() As Object = ApplicationHelper.GetFile(name_)
        Dim obj_ As ObjectsInfo
        Try
            Dim bits_() As String = file_(1)
            Dim dataUrl_ = String.Join("", bits_)
            Dim bytes_ As Byte() = Convert.FromBase64String(dataUrl_.Substring(dataUrl_.IndexOf("base64,") + 7))
            Dim xml_ As String = System.Text.Encoding.UTF8.GetString(bytes_)
            Dim ser_ As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(GetType(ObjectsInfo))
            Dim rdr_ As New System.IO.StringReader(xml_)
            obj_ = ser_.Deserialize(rdr_)
        Catch ex As Exception
            Throw New Exception("Unable to import XML. Error: " + ex.Message)
        End Try

        ' The session file collection is cleared because the split files carry no tick suffix. A
        ' name left from an earlier split would otherwise make Collection.Add throw.
        CType(Globals.GlobalWebSession(S_OBJECTS.G_FILES), Collection).Clear()
        For Each tbl_ As TableInfo In obj_.Tables
            Dim sw_ As Utf8StringWriter = New Utf8StringWriter()
            Dim xs_ As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(GetType(ObjectsInfo))
            Dim split_ As ObjectsInfo = New ObjectsInfo()
            split_.Objects.Add(obj_.GetObjectByName("TABL", tbl_.Name))
            split_.Tables.Add(tbl_)
            xs_.Serialize(sw_, split_)
            SaveFile(sw_.ToString, "TABL " + tbl_.Name, 30, False)
        Next
        For Each page_ As PageInfo In obj_.Pages
            Dim sw_ As Utf8StringWriter = New Utf8StringWriter()
            Dim xs_ As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(GetType(ObjectsInfo))
            Dim split_ As ObjectsInfo = New ObjectsInfo()
            split_.Objects.Add(obj_.GetObjectByName("PAGE", page_.Name))
            split_.Pages.Add(page_)
            xs_.Serialize(sw_, split_)
            SaveFile(sw_.ToString, "PAGE " + page_.Name, 30, False)
        Next
        For Each code_ As CodeModuleInfo In obj_.CodeModules
            Dim sw_ As Utf8StringWriter = New Utf8StringWriter()
            Dim xs_ As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(GetType(ObjectsInfo))
            Dim split_ As ObjectsInfo = New ObjectsInfo()
            split_.Objects.Add(obj_.GetObjectByName("CODE", code_.Name))
            split_.CodeModules.Add(code_)
            xs_.Serialize(sw_, split_)
            SaveFile(sw_.ToString, "CODE " + code_.Name, 30, False)
        Next

        Return ""

    End Function

    ''' <summary>
    ''' Returns the objects that must be applied. An object is kept when it is new, when its stored
    ''' blob, Version, ID or VersionList differs, or when checking it throws. An identical object is
    ''' dropped. When customized_ is given, a customized installed object is dropped too, and it is
    ''' recorded in customized_ with the incoming copy in newobjects_.
    ''' </summary>
    Private Shared Function GetUpdates(Of T)(ByRef service_ As WebService, ByVal objects_ As List(Of T), ByRef customized_ As ObjectsInfo, ByRef newobjects_ As ObjectsInfo) As List(Of T)

        '  *** Find the objects that need to be updated ***
        Dim objs_ As List(Of T) = New List(Of T)
        ' The loop variable is typed Object, so Type, Name, MetaData and the other members below
        ' are resolved late at run time. This is why the method accepts lists of any element type.
        For Each obj_ As Object In objects_
            '  *** See if we already have the object ***
            Dim flds_ = New List(Of String)
            flds_.Add("Customized")
            ' Only the Customized field is requested explicitly in this lookup.
            Dim res_ As List(Of RecordInfo) = DataHelper.FindSet("Xpress Object", "WHERE(Type=CONST(" + obj_.Type + "),Name=CONST(" + obj_.Name + "))", service_.GetTransaction, service_.GetLicense, flds_)
            Try
                '  *** Get the metadata in the old object ***
                Dim meta_ As String = DataHelper.SelectObjectBLOB(service_.GetTransaction, obj_.Type, obj_.Name, True)

                ' update_ starting as True means "skip" unless one of the checks below finds a
                ' difference. The name reads backwards: False adds the object to the result at the
                ' end of the block.
                Dim update_ As Boolean = True
                If res_.Count = 0 Then
                    update_ = False  '  *** A new object ***
                Else
                    '  *** Check the meta data is different ***
                    If meta_ <> obj_.MetaData Then
                        update_ = False
                    End If
                    '  *** Check the version and ID is the same ***
                    If res_(0).GetValue("Version") <> obj_.Version Then
                        update_ = False
                    End If
                    If res_(0).GetValue("ID") <> obj_.ID Then
                        update_ = False
                    End If
                    If res_(0).GetValue("VersionList") <> obj_.VersionList Then
                        update_ = False
                    End If
                    '  *** If customized see if we can update it ***
                    If res_(0).GetValue("Customized") = True And customized_ IsNot Nothing Then
                        update_ = True
                        Dim lic_ As LicenseInfo = service_.GetLicense
                        Dim _obj As ObjectInfo = DataHelper.ConvertObject(res_(0), lic_, False)
                        customized_.Objects.Add(_obj)
                        Dim new_ As ObjectInfo = New ObjectInfo()
                        new_.ID = obj_.ID
                        new_.MetaData = obj_.MetaData
                        new_.Modified = obj_.Modified
                        new_.Name = obj_.Name
                        new_.ProtectedObject = obj_.ProtectedObject
                        ' The installed Solution is kept on the new copy, so a manual merge keeps
                        ' the object under its current solution.
                        new_.Solution = res_(0).GetValue("Solution")
                        new_.Startup = obj_.Startup
                        new_.Type = obj_.Type
                        new_.Version = obj_.Version
                        new_.VersionList = obj_.VersionList
                        new_.Virtual = obj_.Virtual
                        '  *** Check if the version is old ***
                        Dim old_ As Boolean = lic_.GetPart(_obj.Version, True) IsNot Nothing
                        If old_ Then new_.MetaData = ""
                        newobjects_.Objects.Add(new_)
                        '  *** Check if the object is old version ***
                        If old_ And _obj.Virtual = False Then
                            If _obj.Type = "TABL" Then
                                Dim meta2_ As TableInfo = CompilationHelper.UnCompileTableInfo(meta_, lic_)
                                customized_.Tables.Add(meta2_)
                                Dim sol2_ As TableInfo = CompilationHelper.UnCompileTableInfo(obj_.MetaData, lic_)
                                newobjects_.Tables.Add(sol2_)
                            End If
                            If _obj.Type = "PAGE" Then
                                Dim meta2_ As PageInfo = CompilationHelper.UnCompilePageInfo(meta_, lic_)
                                customized_.Pages.Add(meta2_)
                                Dim sol2_ As PageInfo = CompilationHelper.UnCompilePageInfo(obj_.MetaData, lic_)
                                newobjects_.Pages.Add(sol2_)
                            End If
                            If _obj.Type = "CODE" Then
                                Dim meta2_ As CodeModuleInfo = CompilationHelper.UnCompileCodeModuleInfo(meta_, lic_)
                                customized_.CodeModules.Add(meta2_)
                                Dim sol2_ As CodeModuleInfo = CompilationHelper.UnCompileCodeModuleInfo(obj_.MetaData, lic_)
                                newobjects_.CodeModules.Add(sol2_)
                            End If
                        End If
                    End If
                End If

                If update_ = False Then objs_.Add(obj_)

            Catch ex As Exception
                ' When the blob lookup or any comparison fails, the object is treated as changed
                ' and applied rather than skipped.
                objs_.Add(obj_)
            End Try

        Next

        Return objs_

    End Function

    ''' <summary>
    ''' Builds or alters the physical tables for the given TABL objects in four passes. Tables with
    ''' no LinkedView are created without flow fields; then tables with a LinkedView that lacks
    ''' "View$"; then flow fields are added to the first group; then tables whose LinkedView
    ''' contains "View$". Virtual objects are skipped. With single_ set, it stops after the first
    ''' pass.
    ''' </summary>
    Private Shared Sub AddTables(Of T)(ByVal tables_ As List(Of T), ByRef trans_ As Object, ByVal lic_ As LicenseInfo, ByRef cache_ As Collection, ByRef serv_ As WebService, Optional single_ As Boolean = False)

        '  *** We need to add the tables in the correct order as some of them depend on others ***
        Dim data_ As TableData = New TableData(trans_, lic_)
        Dim conn_ As Object = data_.Connect()
        data_.SetServer(conn_)
        ' Row versioning is only configured when a service is available. During first-time setup
        ' no service is passed, so the default applies.
        If serv_ IsNot Nothing Then data_.RowVersions = serv_.MyInstance.RowVersionEnabledValue
        Try

            '  *** First, decompile the tables ***
            Dim tables2_ As List(Of TableInfo) = New List(Of TableInfo)()
            Dim views2_ As List(Of TableInfo) = New List(Of TableInfo)()
            Dim links_ As List(Of TableInfo) = New List(Of TableInfo)()
            For Each obj_ As Object In tables_
                If obj_.Virtual = False Then
                    Dim tbl_ As TableInfo = CompilationHelper.UnCompileTableInfo(obj_.MetaData, lic_)
                    ' Keys are table names, and a duplicate name throws. AddSolutionRecordData
                    ' reads this cache by record table name so it need not reload definitions.
                    If cache_ IsNot Nothing Then cache_.Add(tbl_, tbl_.Name)
                    ' An empty LinkedView goes to links_, a value containing "View$" goes to
                    ' views2_, and any other value goes to tables2_.
                    If tbl_.LinkedView <> "" Then
                        If tbl_.LinkedView.Contains("View$") Then
                            views2_.Add(tbl_)
                        Else
                            tables2_.Add(tbl_)
                        End If
                    Else
                        links_.Add(tbl_)
                    End If
                End If
            Next

            '  *** Add all of the linked aka system tables ***
            data_.AddFlowFields = False
            ' indexes_ records every first-pass table by FriendlyName and is passed to
            ' OrderByDependency as the processed set. Dependencies on those tables then count as
            ' already satisfied.
            Dim indexes_ = New Collection
            For Each tbl2_ As TableInfo In links_
                If serv_ IsNot Nothing Then serv_.MyMessage = "Adding Table (no ff): " + tbl2_.Name
                ' A missing table is created and an existing one is updated, so this pass can be
                ' rerun on a database that already has the tables.
                If data_.TableExists(tbl2_.FriendlyName) = False Then
                    data_.CreateTable(tbl2_)
                Else
                    data_.UpdateTable(tbl2_, False)
                End If
                indexes_.Add(tbl2_, tbl2_.FriendlyName)
            Next
            ' In single mode the connection is closed with True, the same flag the success path
            ' uses, before returning.
            If single_ Then
                data_.Disconnect(conn_, True)
                Return
            End If

            '  *** Add the tables first ***
            Dim stage1_ = OrderByDependency(tables2_, indexes_, 0)
            For Each tbl_ As TableInfo In stage1_
                If serv_ IsNot Nothing Then serv_.MyMessage = "Adding View: " + tbl_.Name
                If data_.ViewExists(tbl_.FriendlyName) = False Then
                    data_.CreateTable(tbl_)
                Else
                    data_.UpdateTable(tbl_, False)
                End If
            Next

            '  *** Add the flow fields ***
            data_.AddFlowFields = True
            Dim completed2_ As Collection = New Collection()
            ' Base count 1 seeds the order with tables that have exactly one dependency. A table's
            ' dependency on itself is ignored during ordering. The processed set is empty here, so
            ' only ordering within links_ counts.
            Dim flowStage_ = OrderByDependency(links_, completed2_, 1)
            For Each tbl2_ As TableInfo In flowStage_
                If serv_ IsNot Nothing Then serv_.MyMessage = "Adding Table: " + tbl2_.Name
                ' Every table in this pass already exists from the first pass, so it is only
                ' updated, now with flow fields enabled.
                data_.UpdateTable(tbl2_, False)
            Next

            '  *** Now, add the views ***
            Dim stage2_ = OrderByDependency(views2_, indexes_, 0)
            For Each tbl_ As TableInfo In stage2_
                If serv_ IsNot Nothing Then serv_.MyMessage = "Adding View: " + tbl_.Name
                If data_.ViewExists(tbl_.FriendlyName) = False Then
                    data_.CreateTable(tbl_)
                Else
                    data_.UpdateTable(tbl_, False)
                End If
            Next

            ' The same connection serves all four passes and is closed once here. The failure path
            ' closes it with False.
            data_.Disconnect(conn_, True)

        Catch ex As Exception
            ' *** Disconnect and throw ***
            data_.Disconnect(conn_, False)
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Sorts tables so that each comes after the tables it depends on within the list. Tables whose
    ''' Depends count equals baseCount_ come first in input order. The rest are then moved over in
    ''' up to 20 sweeps, and whatever is still waiting, such as a cycle, is appended in its current
    ''' order. Duplicate FriendlyNames throw from Collection.Add.
    ''' </summary>
    Private Shared Function OrderByDependency(ByVal tablelist As List(Of InfoLayer.TableInfo), ByVal processed As Collection, baseCount_ As Integer) As Collection

        '  *** Index the tables while we order them ***
        Dim ordered_ = New Collection()
        Dim unordered_ = New Collection()
        For Each tbl_ As InfoLayer.TableInfo In tablelist
            If tbl_.Depends.Count = baseCount_ Then
                ordered_.Add(tbl_, tbl_.FriendlyName)
            Else
                unordered_.Add(tbl_, tbl_.FriendlyName)
            End If
        Next

        '  *** Now, go through the unordered collection until we find ones that depend on others ***
        For i_ = 0 To 19
            ' Collection indexes start at 1.
            Dim count_ As Integer = 1
            While count_ <= unordered_.Count
                Dim tbl_ As TableInfo = unordered_.Item(count_)
                Dim waiting_ = False
                For Each dep_ As String In tbl_.Depends
                    ' A table waits only for a dependency that is still unordered in this same
                    ' list. Dependencies on itself, on tables already ordered, on tables in
                    ' processed, or on tables outside the list do not block it. For example, with
                    ' input [B (none), C (needs A), A (needs B)], B is seeded; the first sweep
                    ' moves A and the second moves C, giving B, A, C.
                    If dep_ <> tbl_.FriendlyName AndAlso (ordered_.Contains(dep_) = False And processed.Contains(dep_) = False And unordered_.Contains(dep_) = True) Then
                        waiting_ = True
                        Exit For
                    End If
                Next
                If waiting_ = False Then
                    ordered_.Add(tbl_, tbl_.FriendlyName)
                    ' Removing item count_ shifts later items down by one, so the index is stepped
                    ' back to stay on the next unread table after the increment.
                    unordered_.Remove(count_)
                    count_ = count_ - 1
                End If
                count_ += 1
            End While
        Next

        '  *** Add the rest ***
        For Each tbl_ As TableInfo In unordered_
            ordered_.Add(tbl_, tbl_.FriendlyName)
        Next

        Return ordered_

    End Function

    ''' <summary>
    ''' Writes each solution object's blob under the solution's LicensePart and Name. With a
    ''' service, it inserts or updates depending on whether an Xpress Object row with the same type
    ''' and name exists, then evicts the object from the instance's table, page or code module
    ''' cache. Without a service, it always inserts and evicts nothing.
    ''' </summary>
    Private Shared Sub AddSolutionMetaData(ByVal solution_ As SolutionInfo, ByRef transaction_ As Object, ByRef license_ As LicenseInfo, ByRef service_ As WebService)

        '  *** Write the meta data first ***
        For Each obj_ As SolutionObjectInfo In solution_.Objects
            '  *** Write the metadata ***
            If service_ IsNot Nothing Then service_.MyMessage = "Adding object metadata: " + obj_.Name
            If service_ IsNot Nothing Then
                If DataHelper.FindSet("Xpress Object", "WHERE(Type=CONST(" + obj_.Type + "),Name=CONST(" + obj_.Name + "))", transaction_, license_, Nothing).Count = 0 Then
                    DataHelper.InsertObjectBLOB(transaction_, obj_, solution_.LicensePart, solution_.Name)
                Else
                    DataHelper.UpdateObjectBLOB(transaction_, obj_, solution_.LicensePart, solution_.Name)
                End If
            Else
                DataHelper.InsertObjectBLOB(transaction_, obj_, solution_.LicensePart, solution_.Name)
            End If
            If service_ IsNot Nothing Then
                ' The cache is evicted after the blob is written, so the next read loads the new
                ' definition.
                If obj_.Type = "TABL" Then CacheHelper.RemoveTableFromCache(service_.Auth.Instance, obj_.Name, service_.GlobalTableCache)
                If obj_.Type = "PAGE" Then CacheHelper.RemovePageFromCache(service_.Auth.Instance, obj_.Name, service_.GlobalPageCache)
                If obj_.Type = "CODE" Then CacheHelper.RemoveCodeModuleFromCache(service_.Auth.Instance, obj_.Name, service_.GlobalCodeModuleCache)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Like AddSolutionMetaData, but each object carries its own Version and Solution. The
    ''' existence check uses the service's transaction and license, so service_ must not be Nothing
    ''' here despite the guard on the progress message.
    ''' </summary>
    Private Shared Sub AddObjectMetaData(ByVal objects_ As ObjectsInfo, ByRef transaction_ As Object, ByRef service_ As WebService)

        '  *** Write the meta data first ***
        Dim index_ As Integer = 1
        For Each obj_ As ObjectInfo In objects_.Objects
            '  *** Write the metadata ***
            If service_ IsNot Nothing Then service_.MyMessage = "Updating object metadata: " + index_.ToString + " of " + objects_.Objects.Count.ToString
            index_ += 1
            If DataHelper.FindSet("Xpress Object", "WHERE(Type=CONST(" + obj_.Type + "),Name=CONST(" + obj_.Name + "))", service_.GetTransaction, service_.GetLicense, Nothing).Count = 0 Then
                DataHelper.InsertObjectBLOB(transaction_, obj_, obj_.Version, obj_.Solution)
            Else
                DataHelper.UpdateObjectBLOB(transaction_, obj_, obj_.Version, obj_.Solution)
            End If
            If obj_.Type = "TABL" Then CacheHelper.RemoveTableFromCache(service_.Auth.Instance, obj_.Name, service_.GlobalTableCache)
            If obj_.Type = "PAGE" Then CacheHelper.RemovePageFromCache(service_.Auth.Instance, obj_.Name, service_.GlobalPageCache)
            If obj_.Type = "CODE" Then CacheHelper.RemoveCodeModuleFromCache(service_.Auth.Instance, obj_.Name, service_.GlobalCodeModuleCache)
        Next

    End Sub

    ''' <summary>
    ''' Replaces a solution's records. It appends an Xpress Solution row, deletes the solution's
    ''' security roles, roles, non-customized tours, offline objects and global search setup
    ''' together with their child rows, then inserts every record in solution_.Records. cache_ must
    ''' not be Nothing, because it is read and extended by table name.
    ''' </summary>
    Private Shared Sub AddSolutionRecordData(ByVal solution_ As SolutionInfo, ByRef transaction_ As Object, ByRef conn_ As Object, ByVal lic_ As LicenseInfo, ByRef cache_ As Collection, ByRef serv_ As WebService)

        Try
            Dim data_ As RecordData = New RecordData(transaction_, lic_)
            ' Security mode is off while the records are written and is set back to True in
            ' Finally, even when an error is thrown.
            GlobalConstants.SECURITY_MODE = False

            '  *** Write the meta data first ***
            Dim instsol_ = New RecordInfo("Xpress Solution: " + solution_.Name)
            instsol_.Table = "Xpress Solution"
            instsol_.Fields.Add(New RecordFieldInfo("Name", "Text", solution_.Name, "", True))
            instsol_.Fields.Add(New RecordFieldInfo("Version", "Text", solution_.Version, "", True))
            instsol_.Fields.Add(New RecordFieldInfo("Enabled", "Boolean", True, "", True))
            instsol_.Fields.Add(New RecordFieldInfo("URL", "Text", solution_.URL, "", True))
            instsol_.Fields.Add(New RecordFieldInfo("Description", "Text", solution_.Description, "", True))
            instsol_.Fields.Add(New RecordFieldInfo("Support Email", "Text", solution_.SupportEmail, "", True))
            instsol_.Fields.Add(New RecordFieldInfo("Partner", "Text", solution_.Partner, "", True))
            instsol_.Fields.Add(New RecordFieldInfo("License Part", "Text", solution_.LicensePart, "", True))
            ' The solution row is added at the end of the list, so it is inserted after all the
            ' other records.
            solution_.Records.Add(instsol_)

            '  *** Remove the security if necessary ***
            If serv_ IsNot Nothing Then serv_.MyMessage = "Removing security..."
            Dim set_ As RecordSetInfo = New RecordSetInfo("Xpress Security Role")
            data_.Init(set_)
            set_.View = "WHERE(Solution=CONST(" + solution_.Name + "))"
            ' Child rows are deleted per role code first, and then the roles themselves with the
            ' same view.
            Dim records_ As List(Of RecordInfo) = data_.FindSet(set_)
            For Each rec_ As RecordInfo In records_
                Dim set2_ As RecordSetInfo = New RecordSetInfo("Xpress Security Line")
                data_.Init(set2_)
                set2_.View = "WHERE(Role=CONST(" + rec_.GetValue("Code") + "))"
                data_.DeleteAll(set2_, Nothing)
                Dim set3_ As RecordSetInfo = New RecordSetInfo("Xpress Record Security")
                data_.Init(set3_)
                set3_.View = "WHERE(Security Role=CONST(" + rec_.GetValue("Code") + "))"
                data_.DeleteAll(set3_, Nothing)
            Next
            data_.DeleteAll(set_, Nothing)

            '  *** Remove the menus if necessary ***
            If serv_ IsNot Nothing Then serv_.MyMessage = "Removing roles..."
            Dim set4_ As RecordSetInfo = New RecordSetInfo("Xpress Role")
            data_.Init(set4_)
            set4_.View = "WHERE(Solution=CONST(" + solution_.Name + "))"
            Dim records4_ As List(Of RecordInfo) = data_.FindSet(set4_)
            For Each rec_ As RecordInfo In records4_
                Dim set5_ As RecordSetInfo = New RecordSetInfo("Xpress Role Home Part")
                data_.Init(set5_)
                set5_.View = "WHERE(Role=CONST(" + rec_.GetValue("Code") + "))"
                data_.DeleteAll(set5_, Nothing)
                Dim set6_ As RecordSetInfo = New RecordSetInfo("Xpress Menu Group")
                data_.Init(set6_)
                set6_.View = "WHERE(Role=CONST(" + rec_.GetValue("Code") + "))"
                data_.DeleteAll(set6_, Nothing)
                Dim set7_ As RecordSetInfo = New RecordSetInfo("Xpress Menu Item")
                data_.Init(set7_)
                set7_.View = "WHERE(Role=CONST(" + rec_.GetValue("Code") + "))"
                data_.DeleteAll(set7_, Nothing)
            Next
            data_.DeleteAll(set4_, Nothing)

            '  *** Remove any old tours if necessary ***
            If serv_ IsNot Nothing Then serv_.MyMessage = "Removing tours..."
            Dim set8_ As RecordSetInfo = New RecordSetInfo("Xpress Tour Header")
            data_.Init(set8_)
            ' Only tours not flagged Customized are removed. Their lines are found by Page Name,
            ' so lines of a customized tour on the same page are deleted as well.
            set8_.View = "WHERE(Solution=CONST(" + solution_.Name + "), Customized=CONST(False))"
            Dim records8_ As List(Of RecordInfo) = data_.FindSet(set8_)
            For Each rec_ As RecordInfo In records8_
                Dim set9_ As RecordSetInfo = New RecordSetInfo("Xpress Tour Line")
                data_.Init(set9_)
                set9_.View = "WHERE(Page Name=CONST(" + rec_.GetValue("Page Name") + "))"
                data_.DeleteAll(set9_, Nothing)
            Next
            data_.DeleteAll(set8_, Nothing)

            '  *** Delete offline objects ***
            If serv_ IsNot Nothing Then serv_.MyMessage = "Removing offline objects..."
            Dim set10_ As RecordSetInfo = New RecordSetInfo("Xpress Offline Object")
            data_.Init(set10_)
            set10_.View = "WHERE(Solution=CONST(" + solution_.Name + "))"
            data_.DeleteAll(set10_, Nothing)

            '  *** Delete global search ***
            If serv_ IsNot Nothing Then serv_.MyMessage = "Removing global search..."
            Dim set11_ As RecordSetInfo = New RecordSetInfo("Xpress Global Search Setup")
            data_.Init(set11_)
            set11_.View = "WHERE(Solution=CONST(" + solution_.Name + "))"
            data_.DeleteAll(set11_, Nothing)

            '  *** Now, add the solution records ***
            Dim rcount_ As Integer
            For Each rec_ As RecordInfo In solution_.Records
                rcount_ += 1
                If serv_ IsNot Nothing Then serv_.MyMessage = "Adding solution record (" + rec_.Table + "): " + rcount_.ToString + " of " + solution_.Records.Count.ToString
                '  *** Create the SET ***
                Dim tbl_ As TableInfo
                ' Definitions built by AddTables are reused here. Tables not seen there are loaded
                ' once and added, so later records of the same table skip the lookup.
                If cache_.Contains(rec_.Table) Then
                    tbl_ = cache_.Item(rec_.Table)
                Else
                    tbl_ = DataHelper.GetTable(rec_.Table, lic_, transaction_, False)
                    cache_.Add(tbl_, rec_.Table)
                End If
                Dim recSet_ As RecordSetInfo = New RecordSetInfo(rec_.Table)
                data_.Init(recSet_, tbl_)
                ' Each record is first tried as an insert. The Catch below decides whether a
                ' failed insert is tolerated or turned into a modify.
                rec_.NewRecord = True
                recSet_.Record = rec_
                '  *** Insert the record ***
                Try
                    data_.Insert(recSet_, tbl_, False, True, False)
                Catch ex As Exception
                    ' Only the localized ERR_RECORDINSERT and ERR_RECORDUNIQUE messages for this
                    ' table are tolerated. Any other error is rethrown and rolls back the whole
                    ' method. An ERR_RECORDUNIQUE failure leaves the record out without a modify.
                    If ex.Message <> String.Format(InfoLayer.Globals.GlobalLanguage("ERR_RECORDINSERT"), rec_.Table) And ex.Message <> String.Format(InfoLayer.Globals.GlobalLanguage("ERR_RECORDUNIQUE"), rec_.Table) Then Throw ex
                    ' Failed inserts into Xpress Foreign Key, Xpress Tour Line and Xpress Tour
                    ' Header are skipped rather than modified.
                    If ex.Message = String.Format(InfoLayer.Globals.GlobalLanguage("ERR_RECORDINSERT"), rec_.Table) And rec_.Table <> "Xpress Foreign Key" And rec_.Table <> "Xpress Tour Line" And rec_.Table <> "Xpress Tour Header" Then
                        '  *** If the record exists, we will do a modify instead can't delete because there are supporting records ***
                        rec_.NewRecord = False
                        ' Only the primary key columns are copied into xRecord, so the modify
                        ' targets the existing row by its key while the new values come from the
                        ' record itself.
                        For Each column_ As ColumnInfo In tbl_.Columns
                            If column_.PrimaryKey Then
                                recSet_.xRecord.SetValue(column_.Name, rec_.GetValue(column_.Name))
                            End If
                        Next
                        data_.Modify(recSet_, tbl_, False, False)
                    End If
                End Try
            Next
        Catch ex As Exception
            ' Any failure ends the transaction with the True flag before rethrowing, so callers
            ' with their own rollback see a transaction that has already been ended.
            DataHelper.CommitTransaction(transaction_, conn_, True)
            Throw ex
        Finally
            GlobalConstants.SECURITY_MODE = True
        End Try

    End Sub

    ''' <summary>
    ''' Collects the given objects and, recursively, the tables they rely on. The lines are sorted
    ''' and joined with CRLF, and the list is stored as a text file that expires after 5 minutes.
    ''' The returned name is the current tick count followed by ".txt".
    ''' </summary>
    Public Shared Function GetDependencies(ByRef service_ As WebService, ByVal view_ As String) As String

        Dim objs_ = New List(Of String)
        ' objs_ doubles as the visited set, which stops the recursion when tables depend on each
        ' other in a cycle.
        AddDependencies(view_, service_, objs_)

        objs_.Sort()
        Dim str_ As String = ""
        For Each obj_ As String In objs_
            str_ += obj_ + vbCrLf
        Next

        Dim base64_ As String = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(str_))
        Dim files_ = CType(Globals.GlobalWebSession(S_OBJECTS.G_FILES), Collection)
        Dim name_ = DateAndTime.Now.Ticks.ToString + ".txt"
        Dim info_ As ApplicationFileInfo = New ApplicationFileInfo(name_, base64_.Length)
        info_.Expires = Now.AddMinutes(5)
        info_.MimeType = "text/plain"
        files_.Add({info_, base64_}, name_)
        Return name_

    End Function

    ''' <summary>
    ''' Rebuilds the physical tables for the TABL objects matching a view. Their MetaData is loaded
    ''' as a calculated field, and they go through AddTables with a fresh cache.
    ''' </summary>
    Public Shared Sub ResyncTables(ByRef service_ As WebService, ByVal view_ As String)

        Dim data_ As RecordData = New RecordData(service_.GetTransaction, service_.GetLicense)
        Dim set_ As RecordSetInfo = New RecordSetInfo("Xpress Object")
        data_.Init(set_)
        set_.View = view_
        set_.CalculatedFields.Add("MetaData")

        '  *** Get the tables ***
        Dim res_ As List(Of RecordInfo) = data_.FindSet(set_)
        Dim objs_ As List(Of ObjectInfo) = New List(Of ObjectInfo)
        For Each r_ As RecordInfo In res_
            If r_.GetValue("Type") = "TABL" Then
                objs_.Add(DataHelper.ConvertObject(r_, service_.GetLicense, True))
            End If
        Next

        Dim single_ As Boolean = False
        ' A view containing ">-1" runs AddTables in single mode, so only the first pass is
        ' applied.
        If view_.Contains(">-1") Then
            single_ = True
        End If
        Dim cache_ As Collection = New Collection()
        AddTables(objs_, service_.GetTransaction, service_.GetLicense, cache_, service_, single_)

    End Sub

    ''' <summary>
    ''' Adds a line for each object in the view and, the first time an object is seen, recurses into
    ''' every table listed in a table's Depends, or into a page's SourceID table. Virtual objects
    ''' are listed but not followed.
    ''' </summary>
    Private Shared Sub AddDependencies(ByVal view_ As String, ByRef service_ As WebService, ByRef objects_ As List(Of String))

        Dim flds_ = New List(Of String)
        flds_.Add("MetaData")
        Dim res_ As List(Of RecordInfo) = DataHelper.FindSet("Xpress Object", view_, service_.GetTransaction, service_.GetLicense, flds_)
        For Each obj_ As RecordInfo In res_
            Dim str_ As String = ConvertObject(obj_)
            ' Recursion happens only for an object not already listed, so each object is expanded
            ' once however many others refer to it.
            If objects_.Contains(str_) = False Then
                objects_.Add(str_)
                If obj_.GetValue("Virtual") <> True Then
                    If obj_.GetValue("Type") = "TABL" Then
                        Dim m_ As TableInfo = CompilationHelper.UnCompileTableInfo(obj_.GetValue("MetaData"), service_.GetLicense())
                        For Each d_ As String In m_.Depends
                            AddDependencies("WHERE(Type=CONST(TABL),Name=CONST(" + d_ + "))", service_, objects_)
                        Next
                    End If
                    If obj_.GetValue("Type") = "PAGE" Then
                        Dim m_ As PageInfo = CompilationHelper.UnCompilePageInfo(obj_.GetValue("MetaData"), service_.GetLicense())
                        AddDependencies("WHERE(Type=CONST(TABL),Name=CONST(" + m_.SourceID + "))", service_, objects_)
                    End If
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Builds one tab-separated line: Type, ID, Name, three empty columns, then Solution. A table
    ''' with ID 5 in solution Base gives "TABL", "5", the name, three empty fields and "Base".
    ''' </summary>
    Private Shared Function ConvertObject(ByVal obj_ As InfoLayer.RecordInfo) As String

        Return obj_.GetValue("Type") + vbTab + obj_.GetValue("ID").ToString + vbTab + obj_.GetValue("Name") + vbTab + vbTab + vbTab + vbTab + obj_.GetValue("Solution")

    End Function

    ''' <summary>
    ''' Stores a UTF-8 string as base64 in the session file collection with an ".XML" suffix. The
    ''' entry is an {ApplicationFileInfo, base64} array keyed by file name, and it expires after
    ''' expires_ minutes.
    ''' </summary>
    Private Shared Function SaveFile(ByVal xml_ As String, ByVal name_ As String, ByVal expires_ As Integer, Optional addTicks_ As Boolean = True) As String

        '   *** Create the file ***
        Dim bytes_ As Byte() = System.Text.Encoding.UTF8.GetBytes(xml_)

        ' With ticks, an empty name becomes the tick count alone, such as "638000000000000000",
        ' and any other name becomes "name-ticks". Without ticks the name is used as given, so the
        ' caller must keep it unique.
        If addTicks_ Then
            If name_ = "" Then
                name_ = DateAndTime.Now.Ticks.ToString
            Else
                name_ += "-" + DateAndTime.Now.Ticks.ToString
            End If
        End If
        Dim base64_ As String = Convert.ToBase64String(bytes_)
        Dim files_ = CType(Globals.GlobalWebSession(S_OBJECTS.G_FILES), Collection)
        Dim info_ As ApplicationFileInfo = New ApplicationFileInfo(name_ + ".XML", base64_.Length)
        info_.Expires = Now.AddMinutes(expires_)
        info_.MimeType = "application/xml"
        ' Collection.Add throws if an entry with this name is already present in the collection.
        files_.Add({info_, base64_}, info_.Name)
        Return info_.Name

    End Function

End Class
