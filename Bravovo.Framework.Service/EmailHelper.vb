' Builds, queues, sends and logs HTML email using records read and written through the framework
' data layer. GetEmail looks up an email definition by code, loads its template and fills body,
' addresses, subject and five extra fields through DoMerge. SendEmail sends one SMTP message per
' pipe-separated recipient group, configured from the record returned by GetEmailSetup, and logs
' the attempt through LogEmail. QueueEmail stores a Pending log row with a send date and time, and
' ProcessQueue later deletes due rows and passes them to SendEmail. The late-bound service object
' supplies the transaction, license and current user name to every data call.
Imports System.IO
Imports System.Net.Mail
Imports System.Net.Mime
Imports System.Web
Imports Bravovo.Framework.InfoLayer
Imports Bravovo.Framework.DataLayer
Imports Bravovo.Framework.LoggingLayer

Public Class EmailHelper

    ''' <summary>
    ''' The private constructor stops instantiation, since every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Sub SendEmail(ByRef service_ As Object, ByVal html_ As String, ByVal from_ As String, ByVal to_ As String, ByVal subject_ As String, Optional ByVal cc_ As String = "", Optional ByVal bcc_ As String = "", Optional ByVal attachment_ As Byte() = Nothing, Optional ByVal attachmentName_ As String = "", Optional ByVal sendReceipt_ As Boolean = False)

        ' An empty to_ still gives one group, a message with no To recipients.
        Dim toGroups() As String = to_.Split("|"c)
        For Each message In toGroups
            Dim emailMessage As New System.Net.Mail.MailMessage

            emailMessage.To.Clear()
            For Each address In message.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                emailMessage.To.Add(address)
            Next

            If cc_ <> "" Then
                For Each address In cc_.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                    emailMessage.CC.Add(address)
                Next
            End If

            If bcc_ <> "" Then
                For Each address In bcc_.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                    emailMessage.Bcc.Add(address)
                Next
            End If

            emailMessage.IsBodyHtml = True
            emailMessage.Subject = subject_
            emailMessage.Body = html_
            If attachment_ IsNot Nothing Then
                ' The stream goes to the attachment, and disposing the message also disposes its
                ' attachments and their streams.
                Dim msObj As New System.IO.MemoryStream(attachment_)
                Dim attachment As New System.Net.Mail.Attachment(msObj, attachmentName_)
                emailMessage.Attachments.Add(attachment)
            End If

            'Setup delivery notifications
            If sendReceipt_ Then
                ' OR-ing the two flags asks for notification on both delivery and failure.
                emailMessage.DeliveryNotificationOptions = System.Net.Mail.DeliveryNotificationOptions.OnSuccess Or System.Net.Mail.DeliveryNotificationOptions.OnFailure
            Else
                emailMessage.DeliveryNotificationOptions = System.Net.Mail.DeliveryNotificationOptions.Never
            End If

            Dim smtp As System.Net.Mail.SmtpClient = Nothing
            Try
                ' The setup is queried again for every group. With user authentication it carries
                ' the current user's address and decrypted password.
                Dim emailsetup As RecordSetInfo = GetEmailSetup(service_)

                ' With user authentication the sender becomes that user's address. Because from_
                ' is reassigned, later groups and their log rows use it too.
                If emailsetup.GetValue("Use User Auth") = True Then
                    from_ = CStr(emailsetup.GetValue("Username"))
                End If

                emailMessage.From = New System.Net.Mail.MailAddress(from_)

                smtp = New System.Net.Mail.SmtpClient(CStr(emailsetup.GetValue("Email Server")))

                ' A missing Port keeps the SmtpClient default.
                If emailsetup.GetValue("Port") IsNot Nothing Then smtp.Port = CInt(emailsetup.GetValue("Port"))

                ' Explicit credentials are set only when default credentials are off and both
                ' Username and Password are present. Domain may be empty.
                If emailsetup.GetValue("Use Default Credentials") = True Then
                    smtp.UseDefaultCredentials = True
                Else
                    smtp.UseDefaultCredentials = False
                    If emailsetup.GetValue("Username") IsNot Nothing And emailsetup.GetValue("Password") IsNot Nothing Then
                        smtp.Credentials = New System.Net.NetworkCredential(emailsetup.GetValue("Username").ToString(), emailsetup.GetValue("Password").ToString(), CStr(emailsetup.GetValue("Domain")))
                    End If
                End If

                ' When the field exists, its value turns SSL on or off. Either way, the
                ' process-wide protocol is set to TLS 1.2, which affects every later connection in
                ' the process.
                If emailsetup.GetValue("Use TSL") IsNot Nothing Then
                    smtp.EnableSsl = CBool(emailsetup.GetValue("Use TSL"))
                    System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
                End If

                ' 180000 ms is a three-minute send timeout.
                smtp.Timeout = 180000
                ' The log row keeps only this group as its To address, and stores the attachment
                ' name with no bytes.
                smtp.Send(emailMessage)

                'Log
                LogEmail(service_, message, from_, cc_, bcc_, subject_, html_, attachmentName_, Nothing, "Success", Nothing)

            Catch ex As Exception
                'Log
                LogEmail(service_, message, from_, cc_, bcc_, subject_, html_, attachmentName_, Nothing, "Failure", ex.Message)
                ' The failure is logged, both objects are disposed and the exception is raised
                ' again, so later groups are never sent.
                emailMessage.Dispose()
                If smtp IsNot Nothing Then smtp.Dispose()
                Throw ex
            End Try

            ' smtp is non-null here because the Try block completed.
            emailMessage.Dispose()
            smtp.Dispose()
        Next

    End Sub

    ''' <summary>
    ''' Replaces {0}, {1}, … with args_ by position, for example "Hi {0}, order {1}" with
    ''' {"Ann","42"} gives "Hi Ann, order 42". Replacement is sequential, so an earlier arg
    ''' containing "{1}" is itself replaced by the next arg. With no declared return type, the
    ''' result is typed Object.
    ''' </summary>
    Public Shared Function MergeHTML( _
                        ByVal html As String, _
                        ByVal args_() As String _
                        )

        Dim I As Integer = 0

        For Each arg In args_
            html = html.Replace("{" & I.ToString & "}", arg)
            I = I + 1
        Next

        Return html
    End Function

    ''' <summary>
    ''' Returns the array laid out as described below. Element 4 is a five-string array. It throws
    ''' when no email definition matches code_. The template is taken from the definition's Template
    ''' code and merged the same way as the other fields.
    ''' </summary>
    Public Shared Function GetEmail( _
                ByRef service_ As Object, _
                ByVal code_ As String, _
                ByVal rec_ As RecordInfo, _
                ParamArray custom_() As String _
                ) As Object()

        '0=HTML, 1=FromAddress, 2=ToAddress, 3=Subject, 4=Custom Fields
        Dim ms As New RecordSetInfo("Xpress Email")

        ' service_ is late-bound, so it must expose GetTransaction and GetLicense at run time.
        Dim rd As New RecordData(service_.GetTransaction, service_.GetLicense)
        rd.Init(ms)
        ms.Filter("Code", code_)
        rd.FindSet(ms)

        If ms.Count = 0 Then Throw New Exception("Email does not exist: " & code_)

        Dim html = EmailHelper.DoMerge(GetTemplate(service_, CStr(ms.GetValue("Template"))), rec_, custom_)
        Dim toAddress = EmailHelper.DoMerge(CStr(ms.GetValue("To Address")), rec_, custom_)
        Dim fromAddress = EmailHelper.DoMerge(CStr(ms.GetValue("From Address")), rec_, custom_)
        Dim subject = EmailHelper.DoMerge(CStr(ms.GetValue("Subject")), rec_, custom_)

        ' An empty Merge Field becomes "" before merging, so each of the five slots is a string.
        Dim customFields() = {EmailHelper.DoMerge(CStr(InfoHelper.DefaultValue(ms.GetValue("Merge Field 1"), "")), rec_, custom_),
                        EmailHelper.DoMerge(CStr(InfoHelper.DefaultValue(ms.GetValue("Merge Field 2"), "")), rec_, custom_),
                        EmailHelper.DoMerge(CStr(InfoHelper.DefaultValue(ms.GetValue("Merge Field 3"), "")), rec_, custom_),
                        EmailHelper.DoMerge(CStr(InfoHelper.DefaultValue(ms.GetValue("Merge Field 4"), "")), rec_, custom_),
                        EmailHelper.DoMerge(CStr(InfoHelper.DefaultValue(ms.GetValue("Merge Field 5"), "")), rec_, custom_)}

        Return New Object() {html, fromAddress, toAddress, subject, customFields}

    End Function

    ''' <summary>
    ''' Replaces %FieldName% with each record field's value, then %CUSTOM1%, %CUSTOM2%, … with
    ''' custom_ in order. For example "%Name% ref %CUSTOM1%" with Name "Ann" and custom "R7" gives
    ''' "Ann ref R7". Fields go first, so a field value containing %CUSTOM1% is also replaced. A
    ''' Nothing value returns "".
    ''' </summary>
    Private Shared Function DoMerge( _
                ByVal value_ As String, _
                ByVal rec_ As RecordInfo, _
                ParamArray custom_() As String _
                ) As String

        If value_ Is Nothing Then Return ""
        For Each f As RecordFieldInfo In rec_.Fields
            value_ = value_.Replace("%" & f.Name & "%", f.Value)
        Next

        ' With no custom strings, only record fields are merged.
        If custom_.Length = 0 Then Return value_

        For j As Integer = 0 To UBound(custom_)
            value_ = value_.Replace("%CUSTOM" & (j + 1).ToString & "%", custom_(j))
        Next

        Return value_

    End Function

    ''' <summary>
    ''' Returns the HTML of the template whose Code matches. It throws when none exists.
    ''' </summary>
    Private Shared Function GetTemplate(ByRef service_ As Object, ByVal code_ As String) As String

        Dim mt As New RecordSetInfo("Xpress Email Template")

        Dim rd As New RecordData(service_.GetTransaction, service_.GetLicense)
        rd.Init(mt)
        mt.Filter("Code", code_)
        rd.FindSet(mt)

        If mt.Count = 0 Then Throw New Exception("Email Template does not exist: " & code_)

        Return CStr(mt.GetValue("HTML"))

    End Function

    ''' <summary>
    ''' Reads the email setup row and throws if none exists. In user-auth mode it overwrites
    ''' Username with the current user's Email and Password with the decrypted stored password, only
    ''' in the returned set.
    ''' </summary>
    Private Shared Function GetEmailSetup(ByRef service_ As Object) As RecordSetInfo

        Dim es As New RecordSetInfo("Xpress Email Setup")

        Dim rd As New RecordData(service_.GetTransaction, service_.GetLicense)
        rd.Init(es)
        rd.FindSet(es)

        If es.Count = 0 Then Throw New Exception("Email Setup does not exist")

        'Overwrite email setup information in the case a user has entered his own details
        If es.GetValue("Use User Auth") = True Then

            ' Looks up the per-user row by the current service user's name and throws when it is
            ' missing.
            Dim recs = DataHelper.FindSet("Xpress User Email Setup", "WHERE(Username=CONST(" + service_.Auth.Username + "))", service_.GetTransaction, service_.GetLicense, Nothing)
            If recs.Count = 0 Then Throw New Exception("User Email Setup does not exist")

            es.SetValue("Username", recs(0).GetValue("Email"))
            Dim pw As String = InfoHelper.DecryptString(CStr(recs(0).GetValue("Password")), Nothing, Nothing)
            es.SetValue("Password", pw)

        End If

        Return es

    End Function

    ''' <summary>
    ''' Writes one row to the email log. Sent Date and Sent Time both hold the current moment.
    ''' Attachment bytes are stored only if passed in, and SendEmail passes Nothing.
    ''' </summary>
    Private Shared Sub LogEmail( _
            ByRef service_ As Object, _
            ByVal to_ As String, _
            ByVal from_ As String, _
            ByVal cc_ As String, _
            ByVal bcc_ As String, _
            ByVal subject_ As String, _
            ByVal body_ As String, _
            ByVal attachmentName_ As String, _
            ByVal attachment_ As Byte(), _
            ByVal status_ As String, _
            ByVal errorMsg_ As String)

        ' The method opens, commits or rolls back a transaction only when none was already active.
        ' Otherwise it joins the caller's transaction and leaves it alone.
        Dim tr = Not service_.TransactionStarted
        If tr Then service_.BeginTransaction()

        Try
            Dim le As New RecordSetInfo("Xpress Email Log")

            Dim rd As New RecordData(service_.GetTransaction, service_.GetLicense)
            rd.Init(le)

            le.SetValue("To Address", to_)
            le.SetValue("From Address", from_)
            le.SetValue("CC", cc_)
            le.SetValue("BCC", bcc_)
            le.SetValue("Subject", subject_)
            le.SetValue("Body", body_)
            le.SetValue("Attachment Name", attachmentName_)
            le.SetValue("Attachment", attachment_)

            le.SetValue("Sent Date", Now)
            le.SetValue("Sent Time", Now)
            le.SetValue("Sent By", service_.Auth.Username)

            le.SetValue("Status", status_)
            le.SetValue("Error Message", errorMsg_)

            rd.Insert(le, Nothing, False)

            If tr Then service_.CommitTransaction()

        Catch ex As Exception
            If tr Then service_.RollbackTransaction()
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Records the message as a Pending log row to be picked up by ProcessQueue. The row has no
    ''' delivery-receipt setting, and ProcessQueue sends with receipts off.
    ''' </summary>
    Public Shared Sub QueueEmail(ByRef service_ As Object, ByVal date_ As Date, ByVal time_ As Date, ByVal html_ As String, ByVal from_ As String, ByVal to_ As String, ByVal subject_ As String, Optional ByVal cc_ As String = "", Optional ByVal bcc_ As String = "", Optional ByVal attachment_ As Byte() = Nothing, Optional ByVal attachmentName_ As String = "", Optional ByVal sendReceipt_ As Boolean = False)

        ' The caller's active transaction is reused, as in LogEmail.
        Dim tr = Not service_.TransactionStarted
        If tr Then service_.BeginTransaction()

        Try
            Dim le As New RecordSetInfo("Xpress Email Log")

            Dim rd As New RecordData(service_.GetTransaction, service_.GetLicense)
            rd.Init(le)

            le.SetValue("To Address", to_)
            le.SetValue("From Address", from_)
            le.SetValue("CC", cc_)
            le.SetValue("BCC", bcc_)
            le.SetValue("Subject", subject_)
            le.SetValue("Body", html_)
            le.SetValue("Attachment Name", attachmentName_)
            le.SetValue("Attachment", attachment_)

            le.SetValue("Status", "Pending")

            le.SetValue("Sent By", service_.Auth.Username)

            le.SetValue("Date to Send", date_)
            le.SetValue("Time to Send", time_)

            rd.Insert(le, Nothing, False)

            If tr Then service_.CommitTransaction()

        Catch ex As Exception
            If tr Then service_.RollbackTransaction()
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Sends queued rows that are due, inside an outer transaction that is committed at the end or
    ''' rolled back and rethrown on error.
    ''' </summary>
    Public Shared Sub ProcessQueue(ByRef service_ As Object)

        Try

            service_.BeginTransaction()

            Dim le As New RecordSetInfo("Xpress Email Log")

            Dim rd As New RecordData(service_.GetTransaction, service_.GetLicense)

            ' At most 10 pending rows are read per call, the earliest first, so rows not yet
            ' due come after every due one.
            le.View = "TOP(10) SORTING(Date to Send,Time to Send) WHERE(Status=CONST(Pending))"
            ' Body and Attachment are listed before FindSet, and the loop passes both columns to
            ' SendEmail.
            le.CalculatedFields.Add("Body")
            le.CalculatedFields.Add("Attachment")

            Dim recs As List(Of RecordInfo) = rd.FindSet(le)
            For Each r In recs
                Dim sdate As Date = r.GetValue("Date to Send")
                Dim stime As Date = r.GetValue("Time to Send")

                Try
                    ' The date comes from Date to Send and the time of day from Time to Send. If
                    ' the time is 14:30:00 today and Now is 14:00, the row is in the future, so it
                    ' is skipped and stays Pending.
                    If DateTime.Compare(New Date(sdate.Year, sdate.Month, sdate.Day, stime.Hour, stime.Minute, stime.Second), Now) > 0 Then
                        Continue For
                    End If

                    'Delete entry so other server does not pick it up again
                    service_.BeginTransaction()
                    ' The deletion is committed before sending, so a failed send never returns the
                    ' row to the queue. SendEmail's own Failure log row records the outcome.
                    rd = New RecordData(service_.GetTransaction, service_.GetLicense)
                    rd.Delete(New RecordSetInfo("Xpress Email Log") With {.Record = r, .xRecord = r}, Nothing)
                    service_.CommitTransaction()

                    service_.BeginTransaction()
                    ' Send errors are swallowed so one bad message does not stop the rest. The
                    ' commit below keeps the Failure row that LogEmail wrote inside this
                    ' transaction.
                    Try
                        SendEmail(service_, CStr(r.GetValue("Body")), CStr(r.GetValue("From Address")), CStr(r.GetValue("To Address")), CStr(r.GetValue("Subject")),
                            CStr(r.GetValue("CC")), CStr(r.GetValue("BCC")), CType(r.GetValue("Attachment"), Byte()), CStr(r.GetValue("Attachment Name")), False)
                    Catch x As Exception
                    End Try
                    service_.CommitTransaction()

                Catch ex As Exception
                    ' Errors in reading the dates or deleting the row roll back that step, and the
                    ' loop goes on to the next row.
                    service_.RollbackTransaction()
                    Continue For
                End Try
            Next
            ' Commits the outer transaction opened before the query.
            service_.CommitTransaction()

        Catch ex As Exception
            service_.RollbackTransaction()
            Throw ex
        End Try

    End Sub

End Class
