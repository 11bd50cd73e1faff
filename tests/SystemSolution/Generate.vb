Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web.Script.Serialization

' Writes the system solution (Bravovo.Framework.Service/System/System.json) that
' SolutionHelper.SetupDatabase installs. Run from the repository root:
'   dotnet build tests/SystemSolution && mono tests/SystemSolution/bin/Debug/net48/SystemSolution.exe
Module Generate

    ' {name, primary key, columns[, linked view]}. A column is "Name=TypeSize" followed by flags:
    ' + identity, # stored as hash (Encrypt), ! stored encrypted (Encrypt, nohash), ~ read only on request (Calculated).
    Private ReadOnly TableDefs As String()() = {
        New String() {"Xpress Object", "Type,Name", "Type=Code10|Name=Text128|Version=Text20|Modified=DateTime|ID=Integer|VersionList=Text|MetaData=BigText~|Solution=Text128|Virtual=Boolean|Protected=Boolean|Startup=Boolean|Customized=Boolean|Linked=Integer"},
        New String() {"Xpress Object Backup", "Type,Name,Modified", "Type=Code10|Name=Text128|Version=Text20|Modified=DateTime|ID=Integer|VersionList=Text|MetaData=BigText~|Solution=Text128|Virtual=Boolean|Protected=Boolean|Startup=Boolean|Customized=Boolean|Linked=Integer|Time=Time|Solution Version=Text20"},
        New String() {"Xpress Hosts", "ID", "ID=Integer|Host=Text"},
        New String() {"Xpress User", "Username", "Username=Code50|Full Name=Text100|Enabled=Boolean|Login Type=Text20|Password=Text#|User Image=Image|User Image Type=Text50"},
        New String() {"Xpress User Role", "Username,Role", "Username=Code50|Role=Code20"},
        New String() {"Xpress User Security Role", "Username,Role", "Username=Code50|Role=Code20"},
        New String() {"Xpress Security Role", "Code", "Code=Code20|Solution=Text128"},
        New String() {"Xpress Security Line", "Role,ObjectType,ObjectName", "Role=Code20|ObjectType=Code10|ObjectName=Text128|AllowSelect=Boolean|AllowInsert=Boolean|AllowModify=Boolean|AllowDelete=Boolean"},
        New String() {"Xpress Record Security", "Security Role,Table Name,Column", "Security Role=Code20|Table Name=Text128|Column=Text128|Record Filter=Text"},
        New String() {"Xpress Role", "Code", "Code=Code20|Solution=Text128"},
        New String() {"Xpress Role Home Part", "Role,Part Caption", "Role=Code20|Part Caption=Text100|Home Part=Text128|Sort=Integer|Overridable=Boolean|Options=Text"},
        New String() {"Xpress Menu Group", "Role,Group", "Role=Code20|Group=Text100"},
        New String() {"Xpress Menu Item", "Role,Group,Object Type,Object ID", "Role=Code20|Group=Text100|Sort=Integer|Object Type=Code10|Object ID=Text128|Caption=Text100|Image=Text100|Options=Text"},
        New String() {"Xpress License", "Name", "Name=Text50|License=BigText|Date=Date|Licensed To=Text100|Password=Boolean"},
        New String() {"Xpress User License", "User", "User=Code50|License=Text50|Password=Text"},
        New String() {"Xpress Session Event", "ID", "ID=Integer+|Username=Code50|Event=Text30|Event Date=Date|Event Time=Time|Instance=Text50|Seats Used=Integer|Reason=Text100|Screen Type=Text30"},
        New String() {"Xpress User Layout", "Username,Page Name", "Username=Code50|Page Name=Text128|Layout=BigText"},
        New String() {"Xpress Foreign Key", "Table,Field,Foreign Table,Foreign Field", "Table=Text128|Field=Text128|Foreign Table=Text128|Foreign Field=Text128"},
        New String() {"Xpress Solution", "Name", "Name=Text128|Version=Text20|Enabled=Boolean|URL=Text|Description=Text|Support Email=Text100|Partner=Text100|License Part=Text20"},
        New String() {"Xpress Solution Setup", "Name", "Name=Text128|URL=Text|Description=Text|Support Email=Text100|License Part=Text20|Repo Folder=Text|Disable Backups=Boolean"},
        New String() {"Xpress Solution Version", "ID", "ID=Integer+|Solution=Text128|Version=Text20|Published=Boolean|Objects=BigText~|Date=DateTime|Update Notes=BigText"},
        New String() {"Xpress Tour Header", "Page Name", "Page Name=Text128|Solution=Text128|Customized=Boolean"},
        New String() {"Xpress Tour Line", "Page Name,Line No", "Page Name=Text128|Line No=Integer"},
        New String() {"Xpress Offline Object", "Type,Name", "Type=Code10|Name=Text128|Pack=Integer|Object View=Text|Solution=Text128"},
        New String() {"Xpress Offline Data Pack", "ID", "ID=Integer+|Username=Code50|Status=Text30|Created Date=Date|Created Time=Time|Size=Integer"},
        New String() {"Xpress Global Search Setup", "Solution,Sort", "Solution=Text128|Sort=Integer|Table Name=Text128|Page Name=Text128|Table View=Text|Fields to Search=Text|Merge Field 1=Text128|Merge Field 2=Text128|Merge Field 3=Text128|Merge Field 4=Text128|Caption=Text|On Click=Text|Icon=Text100"},
        New String() {"Xpress Change Log Setup", "Table Name", "Table Name=Text128|Track All Fields=Boolean|Track Insert=Boolean|Track Modify=Boolean|Track Delete=Boolean"},
        New String() {"Xpress Change Log Fields", "Table Name,Column Name", "Table Name=Text128|Column Name=Text128"},
        New String() {"Xpress Change Log", "ID", "ID=Integer+|Table Name=Text128|Column Name=Text128|Log Date=DateTime|Log Time=Time|Action=Text10|Username=Code50|Old Value=BigText|New Value=BigText|Record ID=Text"},
        New String() {"Xpress Email", "Code", "Code=Code20|Template=Code20|To Address=Text|From Address=Text|Subject=Text|Merge Field 1=Text128|Merge Field 2=Text128|Merge Field 3=Text128|Merge Field 4=Text128|Merge Field 5=Text128"},
        New String() {"Xpress Email Template", "Code", "Code=Code20|HTML=BigText"},
        New String() {"Xpress Email Setup", "Primary Key", "Primary Key=Integer|Email Server=Text100|Port=Integer|Use Default Credentials=Boolean|Username=Text100|Password=Text100|Domain=Text100|Use TSL=Boolean|Use User Auth=Boolean"},
        New String() {"Xpress User Email Setup", "Username", "Username=Code50|Email=Text100|Password=Text!"},
        New String() {"Xpress Email Log", "ID", "ID=Integer+|To Address=Text|From Address=Text|CC=Text|BCC=Text|Subject=Text|Body=BigText~|Attachment Name=Text|Attachment=BigBlob~|Sent Date=Date|Sent Time=Time|Sent By=Code50|Status=Text30|Error Message=Text|Date to Send=Date|Time to Send=Time"},
        New String() {"Xpress Import Header", "ID", "ID=Integer|Import Table=Text128|Conflict Resolution=Text30"},
        New String() {"Xpress Import Line", "Header ID,Line No", "Header ID=Integer|Line No=Integer+|Import Table=Text128|From Field Name=Text128|To Field Name=Text128|Validate on Import=Boolean|Record Match=Boolean"},
        New String() {"Xpress External Access", "ID", "ID=Text100|Page ID=Text128|Username=Code50"},
        New String() {"Xpress Database Information", "Primary Key", "Primary Key=Integer|API Key=Text100"},
        New String() {"Xpress Views", "Name", "Name=Text128", "SELECT [name] AS [Name] FROM sys.views"},
        New String() {"Xpress Enabled Objects View", "Type,Name", "Type=Code10|Name=Text128|Enabled=Boolean",
            "SELECT o.[Type], o.[Name], s.[Enabled] FROM [Xpress Object] AS o INNER JOIN [Xpress Solution] AS s ON s.[Name] = o.[Solution]"},
        New String() {"Xpress User Menu View", "Username,Group,Sort", "Username=Code50|Group=Text100|Sort=Integer|Object Type=Code10|Object ID=Text128|Caption=Text100|Image=Text100|Options=Text",
            "SELECT ur.[Username], mi.[Group], mi.[Sort], mi.[Object Type], mi.[Object ID], mi.[Caption], mi.[Image], mi.[Options] FROM [Xpress Menu Item] AS mi INNER JOIN [Xpress User Role] AS ur ON ur.[Role] = mi.[Role]"},
        New String() {"Xpress Role Center View", "UserName,Part Caption", "UserName=Code50|Part Caption=Text100|Overridable=Boolean|Home Part=Text128|Sort=Integer|Options=Text",
            "SELECT ur.[Username] AS [UserName], hp.[Part Caption], hp.[Overridable], hp.[Home Part], hp.[Sort], hp.[Options] FROM [Xpress Role Home Part] AS hp INNER JOIN [Xpress User Role] AS ur ON ur.[Role] = hp.[Role]"}
    }

    ' {table, field=value, ...}: the roles the code checks by name.
    Private ReadOnly RecordDefs As String()() = {
        New String() {"Xpress Role", "Code=ADMIN"},
        New String() {"Xpress Role", "Code=DESIGNER"},
        New String() {"Xpress Role", "Code=CUSTOMIZER"},
        New String() {"Xpress Security Role", "Code=SUPER"}
    }

    ''' <summary>
    ''' Builds the System solution in four steps: each TableDefs row becomes a TableInfo and a TABL
    ''' object with compiled metadata, reflection adds virtual table and page objects, RecordDefs
    ''' become records, and the JSON is read back and checked before anything is written. An
    ''' optional first argument overrides the output path.
    ''' </summary>
    Sub Main(ByVal args() As String)
        ' The licence object SolutionHelper.SetupDatabase installs with.
        Dim part As New PartInfo()
        ' Part ID 00002 matches the LicensePart set on the solution, on each table and on each
        ' object below.
        part.ID = "00002"
        part.Key = "LICENSE_PART_KEY_PLACEHOLDER"
        Dim lic As New LicenseInfo()
        lic.AvailableParts = New PartsInfo()
        lic.AvailableParts.AvailableParts = {part}

        Dim sol As New SolutionInfo()
        sol.Name = "System"
        sol.Version = "1.0"
        sol.LicensePart = "00002"
        sol.Description = "System tables"
        ' A fixed UTC stamp, not the current time, keeps Modified the same on every run, so
        ' unchanged definitions give the same file.
        Dim stamp As New Date(2024, 1, 1, 0, 0, 0, DateTimeKind.Utc)
        ' Keyed by table name; RecordDefs look up column types here, and the round-trip check
        ' compares column counts against it.
        Dim tables As New Dictionary(Of String, TableInfo)

        For Each t As String() In TableDefs
            Dim tbl As New TableInfo()
            tbl.Name = t(0)
            tbl.LicensePart = "00002"
            ' The key string is passed as written, e.g. "Type,Name".
            tbl.TableKeys.Add(New TableKeyInfo(t(1)))
            ' The optional fourth element is the SQL of the view the table is linked to.
            If t.Length > 3 Then tbl.LinkedView = t(3)
            For Each spec As String In t(2).Split("|"c)
                ' Groups are name, type word, size digits and flags. "ID=Integer+" gives ID,
                ' Integer, "", "+"; "Password=Text#" gives Password, Text, "", "#"; "Role=Code20"
                ' gives Role, Code, "20", "". The greedy name group runs to the last "=", which is
                ' harmless since each spec has only one.
                Dim m As Match = Regex.Match(spec, "^(.+)=([A-Za-z]+)(\d*)([+#!~]*)$")
                Dim col As New ColumnInfo()
                col.Name = m.Groups(1).Value
                col.Caption = col.Name
                col.Type = m.Groups(2).Value
                ' Explicit digits win; otherwise Code is 20, Text is 250 and any other type 0. So
                ' "Host=Text" is 250, "Modified=DateTime" 0, and "MetaData=BigText~" 0, since
                ' BigText is not Text.
                col.Size = If(m.Groups(3).Value <> "", CInt(m.Groups(3).Value), If(col.Type = "Code", 20, If(col.Type = "Text", 250, 0)))
                ' An exact match against the comma-split key list: in "Username,Role" both columns
                ' are key, while a column such as "User Image" is not.
                col.PrimaryKey = t(1).Split(","c).Contains(col.Name)
                col.Identity = m.Groups(4).Value.Contains("+")
                ' Both # and ! set Encrypt; ! also sets Options to nohash, which per the TableDefs
                ' legend stores the value encrypted rather than as a hash.
                col.Encrypt = m.Groups(4).Value.Contains("#") Or m.Groups(4).Value.Contains("!")
                If m.Groups(4).Value.Contains("!") Then col.Options = "nohash"
                ' ~ marks the column Calculated, read only on request per the legend.
                col.Calculated = m.Groups(4).Value.Contains("~")
                tbl.AddColumn(col)
            Next
            ' Dictionary.Add throws ArgumentException on a repeated name, so each TableDefs name
            ' must be unique.
            tables.Add(tbl.Name, tbl)

            Dim obj As New SolutionObjectInfo()
            obj.Type = "TABL"
            obj.Name = tbl.Name
            ' Version holds the licence part, 00002, not a version number.
            obj.Version = tbl.LicensePart
            obj.Modified = stamp
            ' This compiled MetaData is what the round-trip check uncompiles after reading the
            ' JSON back.
            obj.MetaData = CompilationHelper.CompileTableInfo(tbl, lic)
            sol.Objects.Add(obj)
        Next

        ' One row per built-in table and page that WebService.HandleBuiltIn reaches, for ValidatePage's licence part check.
        For Each t As Type In GetType(Bravovo.Framework.Service.WebService).Assembly.GetTypes().Where(Function(x) Not x.IsNested AndAlso x.GetMethod("HandleRequest") IsNot Nothing).OrderBy(Function(x) x.FullName)
            ' Only the two Virtual namespaces count; a HandleRequest type anywhere else is
            ' skipped.
            Dim kind As String = If(t.Namespace = "Bravovo.Framework.Service.Virtual.Tables", "TABL", If(t.Namespace = "Bravovo.Framework.Service.Virtual.Pages", "PAGE", Nothing))
            If kind Is Nothing Then Continue For
            Dim obj As New SolutionObjectInfo()
            obj.Type = kind
            ' A type named Users in the Tables namespace becomes "VT$Users", and in the Pages
            ' namespace "VP$Users".
            obj.Name = If(kind = "TABL", "VT$", "VP$") + t.Name
            obj.Version = "00002"
            obj.Modified = stamp
            ' Virtual objects get no MetaData, which is why the round-trip check skips them.
            obj.Virtual = True
            sol.Objects.Add(obj)
        Next

        For Each r As String() In RecordDefs
            Dim rec As New RecordInfo()
            rec.Table = r(0)
            ' Each element after the table name is "field=value"; the value is everything after
            ' the first "=", so "Code=ADMIN" gives Code and ADMIN.
            For Each pair As String In r.Skip(1)
                Dim name As String = pair.Split("="c)(0)
                ' The column type comes from the table built above, so each RecordDefs table must
                ' also be in TableDefs or the dictionary lookup throws KeyNotFoundException.
                rec.Fields.Add(New RecordFieldInfo(name, tables(r(0)).Column(name).Type, pair.Substring(name.Length + 1), name, True))
            Next
            ' Each record is tagged with the solution name, System; both tables named in
            ' RecordDefs have a Solution column.
            rec.Fields.Add(New RecordFieldInfo("Solution", "Text", sol.Name, "Solution", True))
            ' The record ID is the table plus the first field's value, e.g. "Xpress Role: ADMIN";
            ' the field is cast to RecordFieldInfo to read Value.
            rec.RecID = r(0) + ": " + CType(rec.Fields(0), RecordFieldInfo).Value
            sol.Records.Add(rec)
        Next

        Dim ser As New JavaScriptSerializer()
        ' Raising the limit to Integer.MaxValue keeps Serialize from throwing however long the
        ' solution's JSON grows.
        ser.MaxJsonLength = Integer.MaxValue
        ' JavaScriptSerializer escapes < and > as \u003c and \u003e; the file keeps them plain.
        Dim json As String = ser.Serialize(sol).Replace("\u003c", "<").Replace("\u003e", ">")
        ' Read back the way ApplicationHelper.ExecuteEndpoint(Of SolutionInfo) does.
        Dim back As SolutionInfo = ser.Deserialize(Of SolutionInfo)(json)
        ' Each non-virtual table's MetaData is uncompiled and its column count compared with the
        ' source table; a mismatch throws before File.WriteAllText, so no file is written.
        For Each obj As SolutionObjectInfo In back.GetObjectsByType("TABL").Where(Function(o) Not o.Virtual)
            If CompilationHelper.UnCompileTableInfo(obj.MetaData, lic).Columns.Length <> tables(obj.Name).Columns.Length Then Throw New Exception("Round trip failed: " + obj.Name)
        Next

        ' The default path is relative to the working directory, hence running from the repository
        ' root.
        Dim path As String = If(args.Length > 0, args(0), "Bravovo.Framework.Service/System/System.json")
        File.WriteAllText(path, json)
        ' Counts come from the read-back copy; records always number four, one per RecordDefs row.
        Console.WriteLine(path + ": " + back.Objects.Count.ToString + " objects, " + back.Records.Count.ToString + " records")
    End Sub

End Module
