''' <summary>
''' Checks the transaction helpers against a fresh Note table for each test. NewNoteDb builds a new
''' database from NewName with an integer key No and a 50-character Text column, and rows are
''' counted afterwards through the connection string alone. The first test runs three steps on one
''' database: a commit, a commit with the rollback flag, and ClearTransaction. Each expected count
''' of 2 depends on the steps before it. The second test rolls back to T2 inside an open session and
''' then commits what is left.
''' </summary>
Public Class TransactionTests
    Implements IClassFixture(Of StandIn)

    Private ReadOnly m_db As StandIn

    Public Sub New(ByVal db_ As StandIn)
        m_db = db_
        LoadLanguage()
    End Sub

    Private Function NewNoteDb() As String
        Dim cs As String = m_db.ConnectionString(NewName())
        Create(cs, Table("Note", "No", Col("No", "Integer"), Col("Text", "Text", 50)))
        Return cs
    End Function

    <Fact>
    Public Sub CommitPersistsWhileRollbackAndClearDiscard()
        Dim cs As String = NewNoteDb()
        Dim s As New Session(cs)
        Insert(s, "Note", "No", 1)
        DataHelper.NewTransaction(s.Trans)
        Insert(s, "Note", "No", 2)
        DataHelper.CommitTransaction(s.Trans, s.Conn, False)
        Assert.Null(s.Conn)
        Assert.Equal(2, CountRows(cs, "Note"))

        ' No T2 save point here: the rollback falls back to rolling back the whole transaction.
        s = New Session(cs, False)
        Insert(s, "Note", "No", 3)
        DataHelper.CommitTransaction(s.Trans, s.Conn, True)
        Assert.Null(s.Trans)
        Assert.Equal(2, CountRows(cs, "Note"))

        s = New Session(cs)
        Insert(s, "Note", "No", 4)
        DataHelper.ClearTransaction(s.Conn, s.Trans)
        Assert.Equal(2, CountRows(cs, "Note"))
    End Sub

    <Fact>
    Public Sub RollbackToT2KeepsTheEarlierWork()
        Dim cs As String = NewNoteDb()
        Using s As New Session(cs)
            Insert(s, "Note", "No", 1)
            DataHelper.NewTransaction(s.Trans)
            Insert(s, "Note", "No", 2)
            s.Trans.Rollback("T2")
            Assert.Equal("1", Find(s, "Note", "SORTING(No)"))
            Insert(s, "Note", "No", 3)
            s.Commit()
        End Using
        Assert.Equal(2, CountRows(cs, "Note"))
    End Sub

End Class
