''' <summary>Issue 7: the user report builder (VP$UserReports' New, VT$Page, VP$ReportDesigner "Save Report") under part 00050.</summary>
<Collection("Installed")>
Public Class ReportTests

    Private ReadOnly m_f As Installed

    Public Sub New(ByVal f As Installed)
        m_f = f
    End Sub

    <Fact>
    Public Sub NewReportNeedsPart00050AndIsSavedAsReport()
        ' SA logs in with the plain test licence, so the first attempt has no part 00050.
        Dim sid As String = m_f.Site.Run(AddressOf Installed.Login, "SA")
        Assert.Equal("You are not authorized to develop this solution.", m_f.Site.Run(AddressOf NewReport, sid))
        Assert.Equal("saved", m_f.Site.Run(AddressOf DesignReport, sid))
        Assert.Equal(1, CInt(m_f.Scalar("SELECT COUNT(*) FROM [Xpress Object] WHERE [Type]='PAGE' AND [Name]='Hosts Report' AND [Version]='00050'")))
        Dim meta As String = CStr(m_f.Scalar("SELECT [MetaData] FROM [Xpress Object] WHERE [Type]='PAGE' AND [Name]='Hosts Report'"))
        Assert.Contains("<CustomControl>Report</CustomControl>", meta)
        Assert.Contains("<View>SORTING(Host)</View>", meta)
        Assert.Contains("<Options>totalstype:Count</Options>", meta)
    End Sub

    ''' <summary>
    ''' Tries to create a part 00050 page and returns the refusal message; Finally rolls back on
    ''' every path, so nothing is left behind for DesignReport.
    ''' </summary>
    Private Shared Function NewReport(ByVal sid As String) As String
        Dim ws As WebService = Installed.Service(sid, "SA")
        ws.BeginTransaction()
        Try
            NewObject(ws, "PAGE", "Hosts Report", "00050")
            Return "inserted"
        Catch ex As Exception
            Return ex.Message
        Finally
            ws.RollbackTransaction()
        End Try
    End Function

    Private Shared Function DesignReport(ByVal sid As String) As String
        Dim ws As WebService = Installed.Service(sid, "SA")
        Dim lic As LicenseInfo = Installed.TestLicense()
        ' Appends part 00050 with Developer true to the test licence and sets it as this session's
        ' licence, so the insert below is allowed.
        lic.AvailableParts.AvailableParts = lic.AvailableParts.AvailableParts.Concat({New PartInfo With {.ID = "00050", .Name = "Reports", .Amount = "100", .PageAmount = "100", .Expires = "Never", .Developer = "true"}}).ToArray()
        ws.MyLicense = lic
        ws.BeginTransaction()
        NewObject(ws, "PAGE", "Hosts Report", "00050")
        ws.CommitTransaction()
        Const view As String = "WHERE(Name=CONST(Hosts Report))"
        Dim r As RecordInfo = Records(ws, "VT$Page", view)(0)
        ' SortFields=Host becomes the saved View SORTING(Host); the empty group and filter fields
        ' add nothing to it.
        ws.RecordModify(Edit(ws, "VT$Page", view, r, "Caption=Hosts|SourceID=Xpress Hosts|LicensePart=00050|Type=List|SortFields=Host|GroupFields=|FilterFields="))
        ' TotalsType=Count on the field is stored as the Options value totalstype:Count.
        ws.RecordInsert(Rec(ws, "VT$PageFields", "WHERE(PageName=CONST(Hosts Report))", "Name=Host|Caption=Host|Type=Text|TotalsType=Count"), False)
        ws.BeginTransaction()
        ' Save Report runs inside its own transaction and stores the page with CustomControl
        ' Report under Version 00050.
        Run(ws, "VP$ReportDesigner", "Save Report", r)
        ws.CommitTransaction()
        Return "saved"
    End Function

End Class
