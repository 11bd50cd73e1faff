''' <summary>Issue 9: EmailPDF and the e-mail API behind the licence check, against an SMTP listener on loopback.</summary>
<Collection("Installed")>
Public Class EmailTests

    Private ReadOnly m_f As Installed

    Public Sub New(ByVal f As Installed)
        m_f = f
    End Sub

    Private Sub UseServer(ByVal port As Integer)
        ' Points the e-mail setup at loopback on the given port, with TLS, default credentials and
        ' user authentication all off. The single setup row is deleted and inserted again each
        ' time, and the port follows the SQL after "#" to fill @p0.
        m_f.Site.Run(AddressOf Sql.Exec, m_f.Session("SA") & "#DELETE FROM [Xpress Email Setup]; INSERT INTO [Xpress Email Setup] ([Primary Key],[Email Server],[Port],[Use Default Credentials],[Use TSL],[Use User Auth]) VALUES (1,'127.0.0.1',@p0,0,0,0)#" & port)
    End Sub

    Private Function EmailPDF(ByVal to_ As String, ByVal subject As String) As String
        ' Sends fixed HTML as r.pdf in landscape, with no cc, bcc or receipt. The tests vary only
        ' the recipients and the subject.
        Return m_f.Query("EmailPDF", "SA", """html_"":""<h1>Report</h1>"",""name_"":""r.pdf"",""subject_"":""" & subject & """,""body_"":""<p>See attached</p>"",""to_"":""" & to_ & """,""from_"":""b@x.test"",""cc_"":"""",""bcc_"":"""",""landscape_"":true,""receipt_"":false")
    End Function

    Private Function Logged(ByVal status As String, ByVal subject As String) As Integer
        ' Counts the log rows with this status and subject. Each test uses its own subject so that
        ' counts from other tests do not mix in.
        Return CInt(m_f.Scalar("SELECT COUNT(*) FROM [Xpress Email Log] WHERE [Status]=@p0 AND [Subject]=@p1", status, subject))
    End Function

    <Fact>
    Public Sub EmailPDFSendsThePageAsPdfAndLogsSuccess()
        Using smtp As New Smtp()
            UseServer(smtp.Port)
            Assert.Equal("null", EmailPDF("a@x.test", "One"))
            Assert.Equal(1, smtp.Messages.Count)
            Assert.Equal("a@x.test", smtp.Messages(0)(0))
            Dim data As String = smtp.Messages(0)(1)
            Assert.Contains("Subject: One", data)
            ' Takes the base64 text after the r.pdf filename header and decodes it. The test then
            ' checks for a PDF header and a page width of 842 points, the long side of A4, which
            ' matches landscape_ set to true.
            Dim att As String = Text.RegularExpressions.Regex.Match(data, "filename=r\.pdf\s+([A-Za-z0-9+/=\s]+)").Groups(1).Value
            Dim pdf As String = Text.Encoding.ASCII.GetString(Convert.FromBase64String(att))
            Assert.StartsWith("%PDF-", pdf)
            Assert.Contains("/MediaBox [0 0 842", pdf)
        End Using
        Assert.Equal(1, Logged("Success", "One"))
    End Sub

    <Fact>
    Public Sub EachBarGroupIsOneMessage()
        Using smtp As New Smtp()
            UseServer(smtp.Port)
            ' A bar splits the recipients into separate messages, while the semicolons inside a
            ' group stay in one message. The test expects two sends and two success rows.
            Assert.Equal("null", EmailPDF("a@x.test;b@x.test|c@x.test", "Groups"))
            Assert.Equal({"a@x.test;b@x.test", "c@x.test"}, smtp.Messages.Select(Function(m) m(0)).ToArray())
        End Using
        Assert.Equal(2, Logged("Success", "Groups"))
    End Sub

    <Fact>
    Public Sub EmptyAddressesOfALoneOrDoubledSemicolonAreSkipped()
        Using smtp As New Smtp()
            UseServer(smtp.Port)
            Assert.Equal("null", EmailPDF("a@x.test;;b@x.test;", "Semicolons"))
            Assert.Equal({"a@x.test;b@x.test"}, smtp.Messages.Select(Function(m) m(0)).ToArray())
        End Using
        Assert.Equal(1, Logged("Success", "Semicolons"))
    End Sub

    <Fact>
    Public Sub UnreachableServerLogsFailureAndAnswersTheError()
        ' Nothing listens on this port, so sending fails.
        UseServer(Smtp.ClosedPort())
        Dim r As String = EmailPDF("a@x.test|c@x.test", "Down")
        Assert.StartsWith("{""Message"":", r)
        Dim err As String = CStr(m_f.Scalar("SELECT [Error Message] FROM [Xpress Email Log] WHERE [Status]='Failure' AND [Subject]=@p0", "Down"))
        ' The error answered to the client includes the text saved in the log. Only one Failure
        ' row is expected, although the address list has two bar groups.
        Assert.Contains(err, r)
        Assert.Equal(1, Logged("Failure", "Down"))
    End Sub

    <Fact>
    Public Sub GetEmailMergesTemplateRecordAndCustomValues()
        m_f.Insert("Xpress Email Template|Code=T1|HTML=<p>%Host% for %CUSTOM1%</p>;" &
            "Xpress Email|Code=HELLO|Template=T1|To Address=%CUSTOM2%@x.test|From Address=admin@x.test|Subject=Host %ID%|Merge Field 1=%Host%")
        Assert.Equal("<p>localhost for Ann</p>|admin@x.test|Bob@x.test|Host 1|localhost,,,,", m_f.Site.Run(AddressOf Merge, m_f.Session("SA")))
    End Sub

    Private Shared Function Merge(ByVal sid As String) As String
        Dim ws As WebService = Installed.Service(sid, "SA")
        Dim rec As RecordInfo = ws.RecordSet("Xpress Hosts", "WHERE(ID=CONST(1))", False, New ArrayList, New ArrayList, New ArrayList, False)(0)
        Dim m As Object() = EmailHelper.GetEmail(ws, "HELLO", rec, "Ann", "Bob")
        ' Joins the parts of the message array, with the merge field array joined by commas.
        Return String.Join("|", m(0), m(1), m(2), m(3), String.Join(",", CType(m(4), Object())))
    End Function

    <Fact>
    Public Sub QueueKeepsPendingAndProcessQueueSendsTheDueOnes()
        Using smtp As New Smtp()
            UseServer(smtp.Port)
            m_f.Site.Run(AddressOf Queue, m_f.Session("SA"))
            ' Queuing only writes Pending log rows. Nothing is sent until ProcessQueue runs.
            Assert.Equal(2, CInt(m_f.Scalar("SELECT COUNT(*) FROM [Xpress Email Log] WHERE [Status]='Pending' AND [Subject] LIKE 'Queued%'")))
            m_f.Site.Run(AddressOf Process, m_f.Session("SA"))
            ' Only the e-mail dated yesterday is sent, while the one dated tomorrow stays Pending.
            Assert.Equal({"due@x.test"}, smtp.Messages.Select(Function(m) m(0)).ToArray())
        End Using
        Assert.Equal(1, Logged("Success", "Queued due"))
        Assert.Equal(0, Logged("Pending", "Queued due"))
        Assert.Equal(1, Logged("Pending", "Queued later"))
    End Sub

    <Fact>
    Public Sub ProcessQueueEndsItsTransactionAndSendsADueEmailBehindTenLaterOnes()
        Using smtp As New Smtp()
            UseServer(smtp.Port)
            ' "False" means a ProcessQueue run with nothing due left no transaction open. The only
            ' message sent must be the due one that was queued after ten later e-mails.
            Assert.Equal("False", m_f.Site.Run(AddressOf QueueBehind, m_f.Session("SA")))
            Assert.Equal({"behind@x.test"}, smtp.Messages.Select(Function(m) m(0)).ToArray())
        End Using
    End Sub

    'Ten later emails, a run with nothing due (gives whether it left its transaction open), then a due email and a run.
    Private Shared Function QueueBehind(ByVal sid As String) As String
        Dim ws As WebService = Installed.Service(sid, "SA")
        For i As Integer = 1 To 10
            EmailHelper.QueueEmail(ws, Today.AddDays(1), Now, "<p>later</p>", "b@x.test", "ahead@x.test", "Ahead " & i)
        Next
        EmailHelper.ProcessQueue(ws)
        Dim open As Boolean = ws.TransactionStarted
        EmailHelper.QueueEmail(ws, Today.AddDays(-1), Now, "<p>due</p>", "b@x.test", "behind@x.test", "Behind")
        EmailHelper.ProcessQueue(ws)
        Return open.ToString()
    End Function

    Private Shared Function Queue(ByVal sid As String) As String
        Dim ws As WebService = Installed.Service(sid, "SA")
        EmailHelper.QueueEmail(ws, Today.AddDays(-1), Now, "<p>due</p>", "b@x.test", "due@x.test", "Queued due")
        EmailHelper.QueueEmail(ws, Today.AddDays(1), Now, "<p>later</p>", "b@x.test", "later@x.test", "Queued later")
        Return Nothing
    End Function

    Private Shared Function Process(ByVal sid As String) As String
        EmailHelper.ProcessQueue(Installed.Service(sid, "SA"))
        Return Nothing
    End Function

End Class
