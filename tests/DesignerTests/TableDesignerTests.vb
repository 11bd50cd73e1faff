''' <summary>Issue 7: the table designer (VT$Table, VT$Columns, VT$TableKeys, VP$TableDesigner) and the Table* JSON methods.</summary>
<Collection("Installed")>
Public Class TableDesignerTests

    ''' <summary>
    ''' The fixture is shared by every class in the "Installed" collection, so each test here works
    ''' on its own table name (Designed, Unreadable, Filtered, Plain, Resynced) and does not clash
    ''' with the others on the same database.
    ''' </summary>
    Private ReadOnly m_f As Installed

    Public Sub New(ByVal f As Installed)
        m_f = f
    End Sub

    <Fact>
    Public Sub SaveTableCreatesThenAltersKeepingData()
        ' DesignNew runs inside the hosted program under the SA session; the test only gets "ok"
        ' if it reaches its last line, so any exception from Save Table fails here.
        Assert.Equal("ok", m_f.Site.Run(AddressOf DesignNew, m_f.Session("SA")))
        ' The LookupTable and LookupField of the Host column are stored as exactly one row in
        ' Xpress Foreign Key, pointing at Xpress Hosts.ID.
        Assert.Equal(1, CInt(m_f.Scalar("SELECT COUNT(*) FROM [Xpress Foreign Key] WHERE [Table]='Designed' AND [Field]='Host' AND [Foreign Table]='Xpress Hosts' AND [Foreign Field]='ID'")))
        ' The stored definition is XML in the MetaData of the TABL object, and it keeps per-column
        ' settings such as ValidateCode as well as the names.
        Assert.Contains("<Name>Description</Name>", CStr(m_f.Scalar("SELECT [MetaData] FROM [Xpress Object] WHERE [Type]='TABL' AND [Name]='Designed'")))
        Assert.Contains("<ValidateCode>checked()</ValidateCode>", CStr(m_f.Scalar("SELECT [MetaData] FROM [Xpress Object] WHERE [Type]='TABL' AND [Name]='Designed'")))
        m_f.Insert("Designed|No=A|Description=kept|Host=1")
        m_f.Insert("Xpress Foreign Key|Table=Elsewhere|Field=Description|Foreign Table=Xpress Hosts|Foreign Field=ID;Xpress Foreign Key|Table=Elsewhere|Field=Desc|Foreign Table=Other|Foreign Field=Description")
        Assert.Equal("ok", m_f.Site.Run(AddressOf DesignChange, m_f.Session("SA")))
        ' The value stored under Description is now under Notes, so the designer renamed the
        ' column rather than dropping it and adding a new one.
        Assert.Equal("kept", m_f.Scalar("SELECT [Notes] FROM [Designed] WHERE [No]='A'"))
        Assert.Equal("No,Notes,Qty", ColumnsOf(m_f, "Designed"))
        ' Dropping Host also dropped its foreign key, and Designed has no other lookups, so the
        ' count is zero.
        Assert.Equal(0, CInt(m_f.Scalar("SELECT COUNT(*) FROM [Xpress Foreign Key] WHERE [Table]='Designed'")))
        Assert.Equal(0, CInt(m_f.Scalar("SELECT COUNT(*) FROM [Xpress Foreign Key] WHERE [Field]='Notes' OR [Foreign Field]='Notes'")))
    End Sub

    'A stored definition that does not load is an error for the designer, not a blank table to save over the real one.
    <Fact>
    Public Sub UnreadableDefinitionIsRaisedNotReplacedByABlankOne()
        ' The Xpress Object row has to exist before TableInsert; the other JSON tests follow the
        ' same order.
        m_f.Insert("Xpress Object|Type=TABL|Name=Unreadable|Version=00002")
        Assert.Equal("true", m_f.Query("BeginTransaction", "SA"))
        Assert.Equal("true", m_f.Query("TableInsert", "SA", TableJson("Unreadable", "")))
        Assert.Equal("true", m_f.Query("CommitTransaction", "SA"))
        m_f.Insert("Unreadable|No=U1|Amount=1")
        m_f.Scalar("UPDATE [Xpress Object] SET [MetaData]='unreadable' WHERE [Type]='TABL' AND [Name]='Unreadable'")
        ' All three designer paths must fail on the unreadable definition, in the order
        ' LoadUnreadable runs them.
        Assert.Equal("raised|raised|raised", m_f.Site.Run(AddressOf LoadUnreadable, m_f.Session("SA")))
        ' Neither the physical columns nor the stored metadata changed, so no failed path saved a
        ' blank definition over the table.
        Assert.Equal("No,Amount", ColumnsOf(m_f, "Unreadable"))
        Assert.Equal("unreadable", m_f.Scalar("SELECT [MetaData] FROM [Xpress Object] WHERE [Type]='TABL' AND [Name]='Unreadable'"))
    End Sub

    'Save Table, the key list and the table card, each on the unreadable definition.
    Private Shared Function LoadUnreadable(ByVal sid As String) As String
        Dim ws As WebService = Installed.Service(sid, "SA")
        ' The definition was cached by TableInsert; removing it makes the next load read the
        ' corrupted MetaData from the database.
        CacheHelper.RemoveTableFromCache(Installed.Instance, "Unreadable", ws.GetTableCache())
        Dim t As RecordInfo = Rec(ws, "VT$Table", "", "Name=Unreadable").Record
        Dim ret As New List(Of String)
        ' The three actions are Save Table on the card, listing the keys, and listing the table
        ' card itself.
        For Each a As Action In {Sub() Run(ws, "VP$TableDesigner", "Save Table", t), Sub() Records(ws, "VT$TableKeys", "WHERE(TableName=CONST(Unreadable))"), Sub() Records(ws, "VT$Table", "WHERE(Name=CONST(Unreadable))")}
            ws.BeginTransaction()
            Try
                a()
                ret.Add("blank")
            Catch ex As Exception
                ret.Add("raised")
            End Try
            ' This runs after both success and a caught exception, so no transaction is left open
            ' between iterations.
            ws.RollbackTransaction()
        Next
        ' For example, if all three raise, the result is "raised|raised|raised", which is what the
        ' test expects.
        Return String.Join("|", ret)
    End Function

    'Position counts in the list the view gives: a Name filter lists one column, the Caption filter leaves out unused ones.
    <Fact>
    Public Sub ColumnRowsAreFoundInTheFilteredList()
        ' Amount is replaced by Qty, while Old, which comes right after No in the full list, is
        ' left alone.
        Assert.Equal("No,Old,Qty", m_f.Site.Run(AddressOf EditFiltered, m_f.Session("SA")))
    End Sub

    Private Shared Function EditFiltered(ByVal sid As String) As String
        Dim ws As WebService = Installed.Service(sid, "SA")
        ws.BeginTransaction()
        ' The object row is committed before the column edits so the VT$Columns view can find the
        ' table.
        NewObject(ws, "TABL", "Filtered", "00002")
        ws.CommitTransaction()
        Const view As String = "WHERE(TableName=CONST(Filtered))"
        For Each c As String In {"No", "Old|Caption=DO NOT USE", "Amount", "Spare"}
            ws.RecordInsert(Rec(ws, "VT$Columns", view, "Type=Integer|Caption=" & c.Split("|"c)(0) & "|Name=" & c), False)
        Next
        ' Within the Name=Spare filter, Spare is the only row, so the record set points at it
        ' without a Position being set.
        Dim d As RecordSetInfo = Rec(ws, "VT$Columns", "WHERE(TableName=CONST(Filtered),Name=CONST(Spare))", "")
        ' Marking the record as not new makes RecordDelete act on the existing Spare row.
        d.Record.NewRecord = False
        ws.RecordDelete(d)
        ' With Old filtered out, the list is No, Amount; Position 1 is Amount here, while in the
        ' unfiltered list position 1 would be Old.
        Dim m As RecordSetInfo = Rec(ws, "VT$Columns", "WHERE(TableName=CONST(Filtered),Caption=FILTER(<>DO NOT USE))", "Name=Qty|Type=Integer|Caption=Qty")
        m.Position = 1
        ws.RecordModify(m)
        ' Names are read in the order the unfiltered view lists them.
        Return String.Join(",", Records(ws, "VT$Columns", view).Select(Function(r) CStr(r.GetValue("Name"))))
    End Function

    ''' <summary>
    ''' Builds only the table_ parameter, not a whole JSON object: a Code primary key No, a Decimal
    ''' Amount and a key on No; extra is placed inside the Columns array, so it must begin with a
    ''' comma.
    ''' </summary>
    Private Shared Function TableJson(ByVal name As String, ByVal extra As String) As String
        Return """table_"":{""Name"":""" & name & """,""LicensePart"":""00002"",""TableKeys"":[{""Columns"":""No""}],""Columns"":[" &
            "{""Name"":""No"",""Caption"":""No"",""Type"":""Code"",""Size"":20,""PrimaryKey"":true},{""Name"":""Amount"",""Caption"":""Amount"",""Type"":""Decimal"",""DecimalPlaces"":""10,2""}" & extra & "]}"
    End Function

    <Fact>
    Public Sub TableJsonMethodsCreateAlterRenameAndDrop()
        m_f.Insert("Xpress Object|Type=TABL|Name=Plain|Version=00002;Xpress Object|Type=TABL|Name=PlainRef|Version=00002;Xpress Foreign Key|Table=PlainRef|Field=Other|Foreign Table=Plain|Foreign Field=No")
        Assert.Equal("true", m_f.Query("BeginTransaction", "SA"))
        Assert.Equal("true", m_f.Query("TableInsert", "SA", TableJson("Plain", "")))
        Assert.Equal("true", m_f.Query("TableInsert", "SA", TableJson("PlainRef", ",{""Name"":""Other"",""Caption"":""Other"",""Type"":""Code"",""Size"":20,""LookupTable"":""Plain"",""LookupField"":""No""}")))
        Assert.Equal("true", m_f.Query("CommitTransaction", "SA"))
        m_f.Insert("Plain|No=P1|Amount=2.5")
        Assert.Equal("true", m_f.Query("BeginTransaction", "SA"))
        Assert.Equal("true", m_f.Query("TableModify", "SA", TableJson("Plain", ",{""Name"":""Extra"",""Caption"":""Extra"",""Type"":""Text"",""Size"":30}")))
        Assert.Equal("true", m_f.Query("TableRename", "SA", TableJson("Renamed", ",{""Name"":""Extra"",""Caption"":""Extra"",""Type"":""Text"",""Size"":30}") & ",""oldName_"":""Plain"""))
        Assert.Equal("true", m_f.Query("CommitTransaction", "SA"))
        Assert.Equal("No,Amount,Extra", ColumnsOf(m_f, "Renamed"))
        Assert.Equal(2.5D, CDec(m_f.Scalar("SELECT [Amount] FROM [Renamed] WHERE [No]='P1'")))
        ' The object row keeps the name Plain while its metadata carries the new name Renamed.
        Assert.Contains("<Name>Renamed</Name>", CStr(m_f.Scalar("SELECT [MetaData] FROM [Xpress Object] WHERE [Type]='TABL' AND [Name]='Plain'")))
        Assert.Equal(1, CInt(m_f.Scalar("SELECT COUNT(*) FROM [Xpress Foreign Key] WHERE [Field]='Other' AND [Foreign Table]='Renamed'")))
        ' The lookup in the referencing table's metadata is updated as well as the foreign-key
        ' row.
        Assert.Contains("<LookupTable>Renamed</LookupTable>", CStr(m_f.Scalar("SELECT [MetaData] FROM [Xpress Object] WHERE [Type]='TABL' AND [Name]='PlainRef'")))
        Assert.Equal("true", m_f.Query("BeginTransaction", "SA"))
        Assert.Equal("true", m_f.Query("TableDelete", "SA", TableJson("Renamed", "")))
        Assert.Equal("true", m_f.Query("CommitTransaction", "SA"))
        ' After TableDelete the physical table is gone, so the column query fails in SQL.
        Assert.Throws(Of SqlClient.SqlException)(Function() ColumnsOf(m_f, "Renamed"))
        ' CLERK lacks insert rights, and the answer is an error message instead of "true".
        Assert.StartsWith("{""Message"":""You do not have permission to insert Table", m_f.Query("TableInsert", "CLERK", TableJson("Clerks", "")))
    End Sub

    <Fact>
    Public Sub ResyncTablesBringsBackTheStoredColumns()
        m_f.Insert("Xpress Object|Type=TABL|Name=Resynced|Version=00002")
        Assert.Equal("true", m_f.Query("BeginTransaction", "SA"))
        Assert.Equal("true", m_f.Query("TableInsert", "SA", TableJson("Resynced", "")))
        Assert.Equal("true", m_f.Query("CommitTransaction", "SA"))
        ' The column is dropped directly in SQL, so the database no longer matches the stored
        ' definition.
        m_f.Scalar("ALTER TABLE [Resynced] DROP COLUMN [Amount]")
        Assert.Equal("No", ColumnsOf(m_f, "Resynced"))
        Assert.Equal("true", m_f.Query("BeginTransaction", "SA"))
        Assert.Equal("null", m_f.Query("ResyncTables", "SA", """view_"":""WHERE(Type=CONST(TABL),Name=CONST(Resynced))"""))
        Assert.Equal("true", m_f.Query("CommitTransaction", "SA"))
        Assert.Equal("No,Amount", ColumnsOf(m_f, "Resynced"))
    End Sub

    Private Const Tbl As String = "WHERE(Name=CONST(Designed))"
    Private Const Cols As String = "WHERE(TableName=CONST(Designed))"

    Private Shared Function DesignNew(ByVal sid As String) As String
        Dim ws As WebService = Installed.Service(sid, "SA")
        ws.BeginTransaction()
        ' The object is created and committed first; the column and key rows are edited outside a
        ' transaction, and only Save Table runs in one.
        NewObject(ws, "TABL", "Designed", "00002")
        ws.CommitTransaction()
        Dim t As RecordInfo = Records(ws, "VT$Table", Tbl)(0)
        ws.RecordModify(Rec(ws, "VT$Table", Tbl, "Name=Designed|LicensePart=00002"))
        ws.RecordInsert(Rec(ws, "VT$Columns", Cols, "Name=No|Type=Code|Size=20|PrimaryKey=True"), False)
        ws.RecordInsert(Rec(ws, "VT$Columns", Cols, "Name=Description|Type=Text|Size=50|ValidateCode=checked()"), False)
        ws.RecordInsert(Rec(ws, "VT$Columns", Cols, "Name=Host|Type=Integer|LookupTable=Xpress Hosts|LookupField=ID"), False)
        ws.RecordInsert(Rec(ws, "VT$TableKeys", Cols, "Columns=No"), False)
        ws.BeginTransaction()
        Run(ws, "VP$TableDesigner", "Save Table", t)
        ws.CommitTransaction()
        Return "ok"
    End Function

    'Renames Description to Notes, drops Host (and so its lookup), adds Qty.
    Private Shared Function DesignChange(ByVal sid As String) As String
        Dim ws As WebService = Installed.Service(sid, "SA")
        Dim t As RecordInfo = Records(ws, "VT$Table", Tbl)(0)
        Dim d As RecordSetInfo = Rec(ws, "VT$Columns", "WHERE(TableName=CONST(Designed),Name=CONST(Description))", "Name=Notes|XName=Description|Type=Text|Size=50")
        ws.RecordModify(d)
        Dim h As RecordSetInfo = Rec(ws, "VT$Columns", Cols, "")
        h.Record.NewRecord = False
        ' After the rename the list is No, Notes, Host, so position 2 is Host.
        h.Position = 2
        ws.RecordDelete(h)
        ws.RecordInsert(Rec(ws, "VT$Columns", Cols, "Name=Qty|Type=Integer"), False)
        ws.BeginTransaction()
        Run(ws, "VP$TableDesigner", "Save Table", t)
        ws.CommitTransaction()
        Return "ok"
    End Function

End Class
