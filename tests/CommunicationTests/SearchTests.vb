''' <summary>Issue 9: global search over [Xpress Global Search Setup] behind the licence check.</summary>
<Collection("Installed")>
Public Class SearchTests

    ''' <summary>
    ''' Shared fixture from the "Installed" collection, whose site and sessions the tests below
    ''' query.
    ''' </summary>
    Private ReadOnly m_f As Installed

    Public Sub New(ByVal f As Installed)
        m_f = f
        ' Runs AddSearch on the site under the SA session at construction; because of the early
        ' return in AddSearch, constructing the class again adds no second set of rows.
        m_f.Site.Run(AddressOf AddSearch, m_f.Session("SA"))
    End Sub

    'A user, a page to open the results on, and three setup rows: one on a missing table, one on a missing page, one that works.
    Private Shared Function AddSearch(ByVal sid As String) As String
        Dim ws As WebService = Installed.Service(sid, "SA")
        ' Any existing setup row means an earlier construction has already inserted everything
        ' below.
        If ws.RecordSet("Xpress Global Search Setup", "", False, New ArrayList, New ArrayList, New ArrayList, False).Count > 0 Then Return Nothing
        Sql.AddPage(ws, "Users Page", "page-icon")
        ' Setup rows sorted 1 and 2 name a missing table and a missing page, and the asserted
        ' results hold only rows built from the sort 3 row.
        Return Installed.InsertAs(sid & "#Xpress User|Username=ZED|Full Name=Quentin|Enabled=true|Login Type=Login|Password=x;Xpress Global Search Setup|Solution=S|Sort=1|Table Name=No Such Table|Page Name=Users Page|Fields to Search=Username|Merge Field 1=Username|Caption=broken {0};" &
            "Xpress Global Search Setup|Solution=S|Sort=2|Table Name=Xpress User|Page Name=No Such Page|Fields to Search=Username|Merge Field 1=Username|Caption=broken {0};" &
            "Xpress Global Search Setup|Solution=S|Sort=3|Table Name=Xpress User|Page Name=Users Page|Fields to Search=Username,Full Name|Merge Field 1=Username|Merge Field 2=Full Name|Caption=User {0} ({1})|On Click=open('{0}')")
    End Function

    Private Function Search(ByVal text As String) As String
        ' Sends the fragment "search_":"text" to the Search query under SA and returns the raw
        ' JSON reply.
        Return m_f.Query("Search", "SA", """search_"":""" & text & """")
    End Function

    <Fact>
    Public Sub SearchGivesCaptionFilterIconPageAndClick()
        Assert.Equal("[[""User CLERK (Clerk)"",""WHERE(Username=CONST(CLERK))"",""page-icon"",""Users Page"",""open(\u0027CLERK\u0027)""]]", Search("cle"))
    End Sub

    <Fact>
    Public Sub MatchIsCaseInsensitiveOnAnySearchFieldAndEmptyTextGivesNothing()
        ' UENT matches Quentin in Full Name, the second search field; splitting on quotes puts the
        ' first caption at index 1.
        Assert.Equal("User ZED (Quentin)", Search("UENT").Split(""""c)(1))
        Assert.Equal("[]", Search("nobody"))
        ' Empty text gives an empty list rather than every record.
        Assert.Equal("[]", Search(""))
    End Sub

End Class
