''' <summary>
''' Checks TableData's schema work: creating, updating, renaming and deleting tables, the View$
''' views built for FlowFields, logins and connection use. Effects are read back through RecordData,
''' Db.Find and raw SQL. Each test gets its own database on the shared StandIn server. Where a later
''' session must see a schema change, the first session commits before the next one opens. Error
''' messages are compared with the texts that LoadLanguage adds in the constructor.
''' </summary>
Public Class TableDataTests
    Implements IClassFixture(Of StandIn)

    Private ReadOnly m_db As StandIn

    Public Sub New(ByVal db_ As StandIn)
        m_db = db_
        LoadLanguage()
    End Sub

    <Fact>
    Public Sub CreateTableBuildsTableAndLookupView()
        Dim cs As String = m_db.ConnectionString(NewName())
        Dim order As TableInfo = Table("Sales Order", "No", Col("No", "Integer"), Col("CustNo", "Code", 20), Col("CustName", "Text", 50))
        ' CustName is a LOOKUP FlowField, read from Customer's Name by CustNo through View$Sales
        ' Order.
        order.Column("CustName").FlowField = "LOOKUP(""Customer"".""Name"" WHERE(No=FIELD(CustNo)))"
        Create(cs, Table("Customer", "No", Col("No", "Code", 20), Col("Name", "Text", 50)), order)

        Using s As New Session(cs)
            Dim td As New TableData(s.Trans, Lic)
            Assert.True(td.TableExists("Sales Order"))
            ' The name exists as a view only, not as a table.
            Assert.True(td.ViewExists("View$Sales Order"))
            Assert.False(td.TableExists("View$Sales Order"))
            Insert(s, "Customer", "No", "c1", "Name", "Acme")
            Insert(s, "Sales Order", "No", 1, "CustNo", "c1")
            Insert(s, "Sales Order", "No", 2, "CustNo", "c9")
            ' Order 2 names customer C9, which does not exist, so its CustName is empty and the
            ' joined string ends in a comma.
            Assert.Equal("Acme,", Find(s, "Sales Order", "SORTING(No)", "CustName"))
            ' The view depends on its own base table and on the table it looks up.
            Dim deps As List(Of String) = td.GetDependencies("View$Sales Order")
            Assert.Contains("Sales Order", deps)
            Assert.Contains("Customer", deps)
        End Using
    End Sub

    <Fact>
    Public Sub CreateTableMakesTheSecondKeyAnIndex()
        Dim cs As String = m_db.ConnectionString(NewName())
        ' Keys split on ';': No is the primary key and Email the second key, which becomes an
        ' index.
        Dim vendor As TableInfo = Table("Vendor", "No;Email", Col("No", "Code", 20), Col("Email", "Text", 80))
        ' Unique makes that index refuse a second equal Email, reported as ERR_RECORDUNIQUE.
        vendor.TableKeys(1).Unique = True
        Create(cs, vendor)
        Using s As New Session(cs)
            Insert(s, "Vendor", "No", "v1", "Email", "a@example.org")
            Dim ex As Exception = Assert.Throws(Of Exception)(Function() Insert(s, "Vendor", "No", "v2", "Email", "a@example.org"))
            Assert.Equal("A record with the same unique values exists in table Vendor.", ex.Message)
        End Using
    End Sub

    <Fact>
    Public Sub UpdateTableRenamesAddsDropsAndRekeysKeepingData()
        Dim cs As String = m_db.ConnectionString(NewName())
        Dim book As TableInfo = Table("Book", "No", Col("No", "Integer"), Col("Name", "Text", 30), Col("Note", "Text", 20), Col("Gone", "Text", 10))
        Using s As New Session(cs)
            ' RowVersions adds a rowversion column, which the column list below expects.
            Dim td As New TableData(s.Trans, Lic) With {.RowVersions = True}
            ' Made without Db.Create, so the definition is passed to Init and Insert directly.
            td.CreateTable(book)
            Dim data As New RecordData(s.Trans, Lic)
            Dim rset As New RecordSetInfo("Book")
            data.Init(rset, book)
            rset.SetValue("No", 1) : rset.SetValue("Name", "Dune") : rset.SetValue("Note", "kept") : rset.SetValue("Gone", "x")
            data.Insert(rset, book)
            ' Committed, so the next session updates a table that already holds data.
            s.Commit()
        End Using

        Dim title As ColumnInfo = Col("Title", "Text", 30)
        ' XName holds the old column name, so Name becomes Title and keeps its values.
        title.XName = "Name"
        ' The new primary key is No plus Title, Added is a second key, and Gone is left out and so
        ' dropped.
        Dim upd As TableInfo = Table("Book", "No,Title;Added", Col("No", "Integer"), title, Col("Note", "Text", 20), Col("Added", "Text", 10))
        upd.TableKeys(1).Unique = True
        Using s As New Session(cs)
            Dim td As New TableData(s.Trans, Lic) With {.RowVersions = True}
            td.UpdateTable(upd)
            Dim names As New List(Of String)
            Using r As SqlDataReader = SqlHelper.ExecuteReader(s.Trans, CommandType.Text, "SELECT * FROM [Book]")
                For i As Integer = 0 To r.FieldCount - 1
                    names.Add(r.GetName(i))
                Next
            End Using
            ' Sorted without regard to case, so the expected order does not depend on how the
            ' server reports names.
            names.Sort(StringComparer.OrdinalIgnoreCase)
            Assert.Equal("Added,No,Note,rowversion,Title", String.Join(",", names))

            Dim data As New RecordData(s.Trans, Lic)
            Dim rset As New RecordSetInfo("Book")
            Dim rows As List(Of RecordInfo) = data.FindSet(rset, upd)
            ' Values in the renamed and kept columns survive: Dune and kept.
            Assert.Equal("Dune|kept", rows(0).GetValue("Title") & "|" & rows(0).GetValue("Note"))

            ' The key is now No,Title: the same No with another title is a new record.
            data.Init(rset, upd)
            rset.SetValue("No", 1) : rset.SetValue("Title", "Emma") : rset.SetValue("Added", "B")
            ' A second row with No 1 is accepted only because the key now includes Title.
            data.Insert(rset, upd)
            ' Added carries a unique index.
            data.Init(rset, upd)
            rset.SetValue("No", 2) : rset.SetValue("Title", "Ulysses") : rset.SetValue("Added", "B")
            ' Same Added value B as the row just inserted.
            Dim ex As Exception = Assert.Throws(Of Exception)(Sub() data.Insert(rset, upd))
            Assert.Equal("A record with the same unique values exists in table Book.", ex.Message)
        End Using
    End Sub

    <Fact>
    Public Sub UpdateTableAddingAFlowFieldKeepsTheStoredColumns()
        Dim cs As String = m_db.ConnectionString(NewName())
        Create(cs, Table("Customer", "No", Col("No", "Code", 20), Col("Name", "Text", 50)), Table("Invoice", "No", Col("No", "Integer"), Col("CustNo", "Code", 20)))
        ' A column added in the designer has no old name yet.
        Dim custName As ColumnInfo = Col("CustName", "Text", 50)
        custName.FlowField = "LOOKUP(""Customer"".""Name"" WHERE(No=FIELD(CustNo)))"
        ' CustName comes before CustNo and has no XName; the stored CustNo values must stay and
        ' the lookup must fill.
        Dim invoice As TableInfo = Table("Invoice", "No", Col("No", "Integer"), custName, Col("CustNo", "Code", 20))
        Using s As New Session(cs)
            Insert(s, "Customer", "No", "c1", "Name", "Acme")
            Insert(s, "Invoice", "No", 1, "CustNo", "c1")
            s.Commit()
        End Using
        Using s As New Session(cs)
            ' Call lets a New expression stand as a statement.
            Call New TableData(s.Trans, Lic).UpdateTable(invoice)
            Dim rows As List(Of RecordInfo) = New RecordData(s.Trans, Lic).FindSet(New RecordSetInfo("Invoice"), invoice)
            ' CustNo reads C1, the upper-cased Code value, and CustName comes from Customer.
            Assert.Equal("C1|Acme", rows(0).GetValue("CustNo") & "|" & rows(0).GetValue("CustName"))
        End Using
    End Sub

    <Fact>
    Public Sub RenameThenDeleteTable()
        Dim cs As String = m_db.ConnectionString(NewName())
        Create(cs, Table("Draft", "No", Col("No", "Integer")))
        Dim final As TableInfo = Table("Final", "No", Col("No", "Integer"))
        Using s As New Session(cs)
            ' RenameTable takes the new definition and the old name.
            Assert.True(New TableData(s.Trans, Lic).RenameTable(final, "Draft"))
            s.Commit()
        End Using

        Using s As New Session(cs)
            Dim td As New TableData(s.Trans, Lic)
            Assert.True(td.TableExists("Final"))
            Assert.False(td.TableExists("Draft"))
            ' After UpdateTable on the renamed table its View$ view exists, as the next check
            ' shows.
            td.UpdateTable(final)
            Assert.True(td.ViewExists("View$Final"))
            td.DeleteTable(final)
            Assert.False(td.TableExists("Final"))
            Assert.False(td.ViewExists("View$Final"))
            ' A second delete raises ERR_NOTABLE with the table name.
            Dim ex As Exception = Assert.Throws(Of Exception)(Function() td.DeleteTable(final))
            Assert.Equal("Table Final does not exist.", ex.Message)
        End Using
    End Sub

    <Fact>
    Public Sub CreateUserMakesALoginThatConnects()
        Dim cs As String = m_db.ConnectionString(NewName())
        ' A u prefix on a new name gives a login that no earlier run has made.
        Dim user As String = "u" & NewName()
        Using s As New Session(cs)
            Dim td As New TableData(s.Trans, Lic)
            ' The login is checked by connecting to master with it.
            td.CreateUser(user, "First.Pass1")
            Using c As New SqlConnection(m_db.ConnectionString("master", user, "First.Pass1"))
                c.Open()
            End Using
            ' Again for an existing login: the password is changed.
            td.CreateUser(user, "Second.Pass2")
            Using c As New SqlConnection(m_db.ConnectionString("master", user, "Second.Pass2"))
                c.Open()
            End Using
            ' After the second call the first password is refused.
            Dim ex As SqlException = Assert.Throws(Of SqlException)(Sub() Call New SqlConnection(m_db.ConnectionString("master", user, "First.Pass1")).Open())
            Assert.Contains("Login failed for user", ex.Message)
        End Using
    End Sub

    <Fact>
    Public Sub UpdateTableAppliesANewLengthAndPrecision()
        Dim cs As String = m_db.ConnectionString(NewName())
        Create(cs, Table("Part", "No", Col("No", "Code", 5), Col("Name", "Text", 5), Col("Price", "Decimal")))
        Dim price As ColumnInfo = Col("Price", "Decimal")
        ' With "12,4" the four-decimal value 1.2345 comes back unrounded, as the assert shows.
        price.DecimalPlaces = "12,4"
        Using s As New Session(cs)
            ' Lengths grow from 5 to 20 and 30, so the longer key and name fit.
            Call New TableData(s.Trans, Lic).UpdateTable(Table("Part", "No", Col("No", "Code", 20), Col("Name", "Text", 30), price))
            Dim part As RecordSetInfo = Insert(s, "Part", "No", "longer-key", "Name", "a longer name", "Price", 1.2345D)
            Assert.Equal("LONGER-KEY|a longer name|1.2345", part.GetValue("No") & "|" & part.GetValue("Name") & "|" & part.GetValue("Price"))
        End Using
    End Sub

    <Fact>
    Public Sub CreateTableLooksUpAFlowFieldThroughItsView()
        Dim cs As String = m_db.ConnectionString(NewName())
        Dim balance As ColumnInfo = Col("Balance", "Decimal")
        ' Balance sums Entry.Amount for each customer; CustBalance on Sales Order then looks up
        ' that computed Balance.
        balance.FlowField = "SUM(""Entry"".""Amount"" WHERE(CustNo=FIELD(No)))"
        Dim custBalance As ColumnInfo = Col("CustBalance", "Decimal")
        custBalance.FlowField = "LOOKUP(""Customer"".""Balance"" WHERE(No=FIELD(CustNo)))"
        Create(cs, Table("Entry", "No", Col("No", "Integer"), Col("CustNo", "Code", 20), Col("Amount", "Decimal")),
               Table("Customer", "No", Col("No", "Code", 20), balance), Table("Sales Order", "No", Col("No", "Integer"), Col("CustNo", "Code", 20), custBalance))
        Using s As New Session(cs)
            Insert(s, "Customer", "No", "c1")
            Insert(s, "Entry", "No", 1, "CustNo", "c1", "Amount", 5)
            Insert(s, "Entry", "No", 2, "CustNo", "c1", "Amount", 7)
            Insert(s, "Sales Order", "No", 1, "CustNo", "c1")
            ' 5 + 7 = 12 reaches Sales Order in two steps: Customer's sum, then the lookup.
            Assert.Equal(12D, CDec(Find(s, "Sales Order", "", "CustBalance")))
        End Using
    End Sub

    <Fact>
    Public Sub SchemaJobsLeaveNoConnectionOpen()
        Dim cs As String = m_db.ConnectionString(NewName())
        Create(cs, Table("Book", "No", Col("No", "Integer"), Col("Name", "Text", 30)), Table("Xpress Views", "Name", Col("Name", "Text", 100)),
               Table("Xpress Foreign Key", "Table,Field,Foreign Table,Foreign Field", Col("Table", "Text", 100), Col("Field", "Text", 100), Col("Foreign Table", "Text", 100), Col("Foreign Field", "Text", 100)))
        ' Baseline taken after Create has closed its session.
        Dim before As Integer = m_db.OpenConnections()
        Using s As New Session(cs)
            Dim td As New TableData(s.Trans, Lic)
            ' A user who is not in the role.
            Assert.False(td.CheckSecurity("nobody", True))
            ' The one extra connection is the session's own, so CheckSecurity left nothing else
            ' open.
            Assert.Equal(before + 1, m_db.OpenConnections())
            ' With a server set by the caller, the caller commits and disconnects it.
            Dim server As Object = td.Connect()
            td.SetServer(server)
            td.GenerateTableMeta(50000, "L1", "Demo")
            td.Disconnect(server, True)
        End Using
        ' Back at the baseline once the session and the server object are both closed.
        Assert.Equal(before, m_db.OpenConnections())
        ' The TABL record that Book already had is rewritten.
        Using s As New Session(cs)
            ' The 50000 passed to GenerateTableMeta is now the ID of Book's TABL record.
            Assert.Equal("50000", Find(s, "Xpress Object", "WHERE(Name=CONST(Book))", "ID"))
        End Using
    End Sub

End Class
