''' <summary>Issue 6: record jobs through Service.asmx's class and QueryHandler, behind the licence check.</summary>
<Collection("Installed")>
Public Class RecordTests

    Private ReadOnly m_f As Installed

    Public Sub New(ByVal f As Installed)
        m_f = f
    End Sub

    Private Function Rows(ByVal sql As String) As Integer
        ' COUNT(*) comes back boxed and is converted to Integer for the assertions.
        Return CInt(m_f.Scalar(sql))
    End Function

    Private Shared Function Soap(ByVal sid As String) As AuthInfo
        ' Sets up the request context before the service is used inside the domain.
        Installed.Context()
        Return New AuthInfo With {.SessionID = sid, .Username = "SA", .Instance = Installed.Instance}
    End Function

    Private Shared Function Host(ByVal s As Service, ByVal a As AuthInfo, ByVal id As Integer, ByVal name As String) As RecordSetInfo
        Dim r As RecordSetInfo = s.RecordInit(a, "Xpress Hosts", "")
        r.SetValue("ID", id)
        r.SetValue("Host", name)
        Return r
    End Function

    <Fact>
    Public Sub RecordInitGivesEmptyFields()
        ' The output lists a field bare when its value is empty or zero, so "ID,Host" means both
        ' fields start blank.
        Assert.Equal("ID,Host", m_f.Site.Run(AddressOf SoapInit, m_f.Session("SA")))
    End Sub

    Private Shared Function SoapInit(ByVal sid As String) As String
        Dim r As RecordSetInfo = New Service().RecordInit(Soap(sid), "Xpress Hosts", "")
        ' For example, ID holding 0 gives "ID", and Host holding "" gives "Host". Any other value
        ' gives "Name=value".
        Return String.Join(",", r.Record.Fields.Cast(Of RecordFieldInfo).Select(Function(f) f.Name & If(f.Value Is Nothing OrElse IsDBNull(f.Value) OrElse f.Value.ToString() = "" OrElse f.Value.ToString() = "0", "", "=" & f.Value.ToString())))
    End Function

    <Fact>
    Public Sub RecordSetReadsWithViewAndCounts()
        m_f.Insert("Xpress Hosts|ID=20|Host=a.view;Xpress Hosts|ID=21|Host=b.view;Xpress Hosts|ID=22|Host=c.view")
        ' The filter keeps IDs 20 to 22; descending order with TOP(2) keeps 22 and 21.
        Dim view As String = """view_"":""TOP(2) SORTING(ID) ORDER(Descending) WHERE(ID=FILTER(20..22))"""
        Dim r As String = m_f.Query("RecordSet", "SA", """table_"":""Xpress Hosts""," & view & ",""reset_"":false,""calcfields_"":[],""groupFilters_"":[],""lookupCols_"":[],""group_"":false")
        Assert.Contains("""RecID"":""Xpress Hosts: 22""", r)
        Assert.Contains("c.view", r)
        Assert.Contains("b.view", r)
        Assert.DoesNotContain("a.view", r)
        ' Descending order puts c.view (22) before b.view (21).
        Assert.True(r.IndexOf("c.view") < r.IndexOf("b.view"))
        ' With group_ true, the same filter answers with the count, 3.
        Assert.Equal("3", m_f.Query("RecordSet", "SA", """table_"":""Xpress Hosts"",""view_"":""WHERE(ID=FILTER(20..22))"",""reset_"":false,""calcfields_"":[],""groupFilters_"":[],""lookupCols_"":[],""group_"":true"))
        ' Record 1 of Xpress Hosts holds "localhost".
        Assert.Contains("""localhost""", m_f.Query("RecordGet", "SA", """table_"":""Xpress Hosts"",""filters_"":""1"""))
    End Sub

    <Fact>
    Public Sub CommitPersistsRollbackUndoesAndWritesWithoutBeginAreNotKept()
        Assert.Equal("ok", m_f.Site.Run(AddressOf Transactions, m_f.Session("SA")))
        Assert.Equal(1, Rows("SELECT COUNT(*) FROM [Xpress Hosts] WHERE [ID]=30 AND [Host]='changed.example'"))
        Assert.Equal(0, Rows("SELECT COUNT(*) FROM [Xpress Hosts] WHERE [ID] IN (31,32,33)"))
    End Sub

    Private Shared Function Transactions(ByVal sid As String) As String
        Dim a As AuthInfo = Soap(sid)
        Dim s As New Service()
        s.BeginTransaction(a)
        s.RecordInsert(a, Host(s, a, 30, "kept.example"), False)
        s.RecordInsert(a, Host(s, a, 31, "deleted.example"), False)
        ' Records 30 and 31 are committed here.
        s.Commit(a)
        s.BeginTransaction(a)
        Dim rs As List(Of RecordInfo) = s.RecordSet(a, "Xpress Hosts", "WHERE(ID=CONST(30))", False)
        ' Record and xRecord come from two separate reads, so changing Record leaves xRecord with
        ' the values as read.
        Dim m As New RecordSetInfo("Xpress Hosts") With {.Record = rs(0), .xRecord = s.RecordSet(a, "Xpress Hosts", "WHERE(ID=CONST(30))", False)(0)}
        m.SetValue("Host", "changed.example")
        s.RecordModify(a, m)
        Dim d As New RecordSetInfo("Xpress Hosts") With {.Record = s.RecordSet(a, "Xpress Hosts", "WHERE(ID=CONST(31))", False)(0)}
        ' For the delete, both properties point at the same record.
        d.xRecord = d.Record
        s.RecordDelete(a, d)
        s.Commit(a)
        s.BeginTransaction(a)
        s.RecordInsert(a, Host(s, a, 32, "undone.example"), False)
        ' Rolling back undoes record 32.
        s.Rollback(a)
        ' Record 33 is written with no transaction begun. The test expects it to be absent after
        ' the empty Begin and Commit that follow.
        s.RecordInsert(a, Host(s, a, 33, "lost.example"), False)
        s.BeginTransaction(a)
        s.Commit(a)
        Return "ok"
    End Function

    <Fact>
    Public Sub BatchProcessInsertsModifiesAndDeletes()
        m_f.Insert("Xpress Hosts|ID=40|Host=batch.modify;Xpress Hosts|ID=41|Host=batch.delete")
        ' Builds one record's JSON for BatchProcess, using the id as RecID suffix, Timestamp and
        ' ID value.
        Dim rec As Func(Of Integer, String, String) = Function(id, h) "{""Table"":""Xpress Hosts"",""RecID"":""Xpress Hosts: " & id & """,""NewRecord"":false,""UnAssigned"":false,""Timestamp"":" & id &
            ",""Fields"":[{""Name"":""ID"",""Type"":""Integer"",""Caption"":"""",""Value"":" & id & "},{""Name"":""Host"",""Type"":""Text"",""Caption"":"""",""Value"":""" & h & """}]}"
        Assert.Equal("true", m_f.Query("BeginTransaction", "SA"))
        Dim r As String = m_f.Query("BatchProcess", "SA", """insert_"":[" & rec(42, "batch.insert") & "],""modify_"":[" & rec(40, "batch.modified") & "],""delete_"":[" & rec(41, "") & "]")
        ' This batch returns an empty JSON array.
        Assert.Equal("[]", r)
        Assert.Equal("true", m_f.Query("CommitTransaction", "SA"))
        Assert.Equal(1, Rows("SELECT COUNT(*) FROM [Xpress Hosts] WHERE [ID]=42 AND [Host]='batch.insert'"))
        Assert.Equal(1, Rows("SELECT COUNT(*) FROM [Xpress Hosts] WHERE [ID]=40 AND [Host]='batch.modified'"))
        Assert.Equal(0, Rows("SELECT COUNT(*) FROM [Xpress Hosts] WHERE [ID]=41"))
    End Sub

    <Fact>
    Public Sub ChangeLogRowsForTrackedTable()
        m_f.Insert("Xpress Change Log Setup|Table Name=Xpress Hosts|Track All Fields=true|Track Insert=true|Track Modify=true|Track Delete=true")
        ' A fresh login after the setup insert, because Login reads the change-log setup into the
        ' session. The cached session would still hold the old setup.
        Dim sid As String = m_f.Site.Run(AddressOf Installed.Login, "SA")
        Assert.Equal("ok", m_f.Site.Run(AddressOf LoggedWrites, sid))
        ' The test expects exactly two insert rows whose Record ID contains 50.
        Assert.Equal(2, Rows("SELECT COUNT(*) FROM [Xpress Change Log] WHERE [Table Name]='Xpress Hosts' AND [Action]='INS' AND [Record ID] LIKE '%50%'"))
        Assert.True(Rows("SELECT COUNT(*) FROM [Xpress Change Log] WHERE [Table Name]='Xpress Hosts' AND [Action]='MOD' AND [New Value]='logged.modified'") >= 1)
        Assert.True(Rows("SELECT COUNT(*) FROM [Xpress Change Log] WHERE [Table Name]='Xpress Hosts' AND [Action]='DEL'") >= 1)
    End Sub

    Private Shared Function LoggedWrites(ByVal sid As String) As String
        Dim a As AuthInfo = Soap(sid)
        Dim s As New Service()
        s.BeginTransaction(a)
        s.RecordInsert(a, Host(s, a, 50, "logged.example"), False)
        Dim rs As RecordInfo = s.RecordSet(a, "Xpress Hosts", "WHERE(ID=CONST(50))", False)(0)
        Dim m As New RecordSetInfo("Xpress Hosts") With {.Record = rs, .xRecord = s.RecordSet(a, "Xpress Hosts", "WHERE(ID=CONST(50))", False)(0)}
        m.SetValue("Host", "logged.modified")
        s.RecordModify(a, m)
        Dim d As New RecordSetInfo("Xpress Hosts") With {.Record = s.RecordSet(a, "Xpress Hosts", "WHERE(ID=CONST(50))", False)(0)}
        d.xRecord = d.Record
        s.RecordDelete(a, d)
        s.Commit(a)
        Return "ok"
    End Function

End Class

''' <summary>
''' Joins PermissionTests and RecordTests in one collection that shares a single Installed, created
''' once and disposed after all their tests.
''' </summary>
<CollectionDefinition("Installed")>
Public Class InstalledCollection
    Implements ICollectionFixture(Of Installed)
End Class
