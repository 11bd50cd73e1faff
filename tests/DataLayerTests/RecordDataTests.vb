''' <summary>
''' Drives RecordData through insert, find, modify and delete on small tables built for each test,
''' all inside one uncommitted Session. Views are written in the view text the asserts use: SORTING,
''' WHERE with CONST or FILTER, ORDER, TOP, OFFSET and FETCH. Db.Insert creates rows, and Db.Find
''' joins one column of the found records with commas; most asserts compare that joined string.
''' Error messages are checked against the texts that LoadLanguage adds in the constructor.
''' </summary>
Public Class RecordDataTests
    Implements IClassFixture(Of StandIn)

    Private ReadOnly m_db As StandIn

    Public Sub New(ByVal db_ As StandIn)
        m_db = db_
        LoadLanguage()
    End Sub

    ''' <summary>
    ''' Item is keyed on No, a Code column, whose values the asserts show come back upper-cased.
    ''' </summary>
    Private Function NewItemDb() As String
        Dim cs As String = m_db.ConnectionString(NewName())
        Create(cs, Table("Item", "No", Col("No", "Code", 20), Col("Description", "Text", 50), Col("Qty", "Integer"), Col("Price", "Decimal"), Col("Blocked", "Boolean")))
        Return cs
    End Function

    <Fact>
    Public Sub InsertFindModifyDelete()
        Using s As New Session(NewItemDb())
            Dim data As New RecordData(s.Trans, Lic)
            Dim rset As RecordSetInfo = Insert(s, "Item", "No", "a1", "Description", "Bolt", "Qty", 3, "Price", 1.5D)
            ' The key was given as a1; as a Code value it is stored as A1.
            Assert.Equal("A1", rset.GetValue("No"))
            Assert.Equal(1.5D, CDec(rset.GetValue("Price")))

            rset.SetValue("Description", "Nut")
            ' Modify works on the record set that Insert returned, which still identifies A1.
            Assert.True(data.Modify(rset))
            Assert.Equal("Nut", Find(s, "Item", "WHERE(No=CONST(A1))", "Description"))

            Assert.True(data.Delete(rset))
            ' After the delete no record is found, so the joined string is empty.
            Assert.Equal("", Find(s, "Item", ""))
        End Using
    End Sub

    <Fact>
    Public Sub FindSetViewsAndDeleteAll()
        Using s As New Session(NewItemDb())
            Insert(s, "Item", "No", "A1", "Description", "Bolt", "Qty", 1, "Blocked", True)
            Insert(s, "Item", "No", "A2", "Description", "Nut", "Qty", 2)
            Insert(s, "Item", "No", "A3", "Description", "Bar", "Qty", 3, "Blocked", False)
            Insert(s, "Item", "No", "A4", "Description", "Box", "Qty", 4)
            Insert(s, "Item", "No", "A5", "Description", "Cap", "Qty", 5, "Blocked", True)

            ' On Qty 1 to 5, >2 keeps A3 to A5; below, 2..4 includes both ends, B* matches a
            ' prefix, | is or, & is and within one field, and two WHERE fields must both match.
            Assert.Equal("A3,A4,A5", Find(s, "Item", "SORTING(No) WHERE(Qty=FILTER(>2))"))
            Assert.Equal("A2,A3,A4", Find(s, "Item", "SORTING(No) WHERE(Qty=FILTER(2..4))"))
            Assert.Equal("A1,A3,A4", Find(s, "Item", "SORTING(No) WHERE(Description=FILTER(B*))"))
            Assert.Equal("A1,A5", Find(s, "Item", "SORTING(No) WHERE(No=FILTER(A1|A5))"))
            Assert.Equal("A3", Find(s, "Item", "SORTING(No) WHERE(Qty=FILTER(>1&<4), Description=FILTER(<>Nut))"))
            ' False also finds records where the field was never set (NULL).
            Assert.Equal("A2,A3,A4", Find(s, "Item", "SORTING(No) WHERE(Blocked=FILTER(false))"))
            ' Sorted by Qty descending and cut to two rows: Qty 5, then 4.
            Assert.Equal("A5,A4", Find(s, "Item", "SORTING(Qty) ORDER(Descending) TOP(2)"))
            ' OFFSET without SORTING pages by the primary key.
            Assert.Equal("A2,A3", Find(s, "Item", "OFFSET(1) FETCH(2)"))

            Dim data As New RecordData(s.Trans, Lic)
            Dim rset As New RecordSetInfo("Item") With {.View = "WHERE(Qty=FILTER(<3))"}
            ' Given the table definition from GetTable and True last, the found records fill rset
            ' itself: A1 and A2, the only rows with Qty under 3, which DeleteAll then removes.
            data.FindSet(rset, DataHelper.GetTable("Item", Lic, s.Trans), Nothing, True)
            Assert.Equal(2, rset.Count)

            Assert.True(data.DeleteAll(rset))
            Assert.Equal("A3,A4,A5", Find(s, "Item", "SORTING(No)"))
        End Using
    End Sub

    <Fact>
    Public Sub DuplicateKeysGiveTheRecordErrorsAndKeepTheTransaction()
        Using s As New Session(NewItemDb())
            Dim data As New RecordData(s.Trans, Lic)
            Insert(s, "Item", "No", "A1", "Qty", 1)
            Insert(s, "Item", "No", "A2", "Qty", 2)

            ' A duplicate primary key surfaces as ERR_RECORDINSERT with the table name, not as the
            ' server's constraint text.
            Dim ex As Exception = Assert.Throws(Of Exception)(Function() Insert(s, "Item", "No", "A1", "Qty", 9))
            Assert.Equal("The record already exists in table Item.", ex.Message)

            Dim again As New RecordSetInfo("Item")
            data.Init(again)
            again.SetValue("No", "A1")
            ' With True as the third argument the duplicate insert raises nothing, and A1 still
            ' holds Qty 1 by the final assert.
            data.Insert(again, Nothing, True)

            Dim a2 As New RecordSetInfo("Item") With {.View = "WHERE(No=CONST(A2))"}
            data.FindSet(a2)
            a2.SetValue("No", "A1")
            ' Changing A2's key to the existing A1 raises ERR_RECORDMODIFY.
            ex = Assert.Throws(Of Exception)(Function() data.Modify(a2))
            Assert.Equal("Another record with the same key exists in table Item.", ex.Message)

            ' After both failures the transaction still answers, and it holds just the two
            ' original rows.
            Assert.Equal("1,2", Find(s, "Item", "SORTING(No)", "Qty"))
        End Using
    End Sub

    <Fact>
    Public Sub ModifyWithoutCheckKeepsAnUnchangedHash()
        Dim cs As String = m_db.ConnectionString(NewName())
        Dim pass As ColumnInfo = Col("Password", "Text", 250)
        ' With Encrypt set, the stored password is HashString of the text, as the last assert
        ' compares.
        pass.Encrypt = True
        Create(cs, Table("Member", "No", Col("No", "Code", 20), pass, Col("Name", "Text", 50)))
        Using s As New Session(cs)
            Insert(s, "Member", "No", "m1", "Password", "secret", "Name", "Ann")
            Dim rset As New RecordSetInfo("Member")
            Dim data As New RecordData(s.Trans, Lic)
            data.FindSet(rset)
            rset.SetValue("Name", "Bob")
            ' With False, the unchanged Password keeps its stored hash instead of being hashed
            ' again.
            Assert.True(data.Modify(rset, False))
            Assert.Equal(SecurityHelper.HashString("secret"), Find(s, "Member", "", "Password"))
        End Using
    End Sub

    <Fact>
    Public Sub FlowFilterSumsOnlyTheFilteredEntries()
        Dim cs As String = m_db.ConnectionString(NewName())
        Dim yearFilter As ColumnInfo = Col("YearFilter", "Integer")
        ' YearFilter takes no stored value here; its filter value is fed into Sold's formula
        ' through FIELD(YearFilter).
        yearFilter.FlowFilter = True
        Dim sold As ColumnInfo = Col("Sold", "Decimal")
        sold.FlowField = "SUM(""Entry"".""Qty"" WHERE(Item=FIELD(No), Year=FIELD(YearFilter)))"
        Dim item As TableInfo = Table("Item", "No", Col("No", "Code", 20), yearFilter, sold)
        Create(cs, Table("Entry", "No", Col("No", "Integer"), Col("Item", "Code", 20), Col("Year", "Integer"), Col("Qty", "Decimal")), item)
        Using s As New Session(cs)
            Insert(s, "Item", "No", "i1")
            Insert(s, "Entry", "No", 1, "Item", "i1", "Year", 2023, "Qty", 5)
            Insert(s, "Entry", "No", 2, "Item", "i1", "Year", 2024, "Qty", 7)
            ' The designer leaves a column's options unset.
            item.Column("No").Options = Nothing
            Dim rset As New RecordSetInfo("Item") With {.View = "WHERE(YearFilter=FILTER(2024))"}
            ' Only the 2024 entry counts: 7, not 5 + 7 = 12, even with the passed definition's No
            ' options cleared.
            Assert.Equal(7D, CDec(New RecordData(s.Trans, Lic).FindSet(rset, item)(0).GetValue("Sold")))
        End Using
    End Sub

End Class
