''' <summary>Issue 10: publish, provide, check, update (holding back or overwriting customised objects), toggle, login check (B17, B18).</summary>
<Collection("Solution")>
Public Class SolutionTests

    ''' <summary>
    ''' The shared "Solution" collection fixture, passed in by xUnit.
    ''' </summary>
    Private ReadOnly m_s As Fixture

    Public Sub New(ByVal s As Fixture)
        m_s = s
    End Sub

    'Publishes the solution's objects on sess as a version and serves it (the provider stand-in: the stored JSON and {version, notes}).
    Private Sub Publish(ByVal version As String)
        ' PublishVersion runs between BeginTransaction and CommitTransaction and replies with JSON
        ' null.
        m_s.Query("BeginTransaction", "")
        Assert.Equal("null", m_s.Query("PublishVersion", """solution_"":""MySol"",""version_"":""" & version & """,""notes_"":""n" & version & """"))
        m_s.Query("CommitTransaction", "")
        ' The Objects JSON of the published row is served at /MySol/, under the URL the setup row
        ' gives SolutionUpdate.
        m_s.Serve("/MySol/", CStr(m_s.Scalar("SessionDb", "SELECT [Objects] FROM [Xpress Solution Version] WHERE [Solution]='MySol' AND [Version]='" & version & "' AND [Published]=1")))
        ' The check reply is a JSON array [version, notes], e.g. ["1.0.1","notes 1.0.1"].
        m_s.Serve("/MySol/Check", "[""" & version & """,""notes " & version & """]")
    End Sub

    Private Function Meta() As String
        ' Reads the compiled definition of Sol Item in OtherDb; comparing it before and after an
        ' update shows whether the table was overwritten.
        Return CStr(m_s.Scalar("OtherDb", "SELECT [MetaData] FROM [Xpress Object] WHERE [Type]='TABL' AND [Name]='Sol Item'"))
    End Function

    <Fact>
    Public Sub PublishUpdateCheckToggleAndCustomisedObjects()
        Dim url As String = m_s.Url & "MySol/"
        Dim sid As String = m_s.F.Session("SA")
        m_s.F.Site.Run(AddressOf Fixture.Table, sid & "|sess|Sol Item|Code,Description")
        ' Tagging the object with MySol is what puts it into the published version.
        m_s.Scalar("SessionDb", "UPDATE [Xpress Object] SET [Solution]='MySol' WHERE [Name]='Sol Item'")
        ' The setup row points the solution at the served URL with licence part 00002.
        m_s.F.Insert("Xpress Solution Setup|Name=MySol|URL=" & url & "|License Part=00002")
        Publish("1.0.1")
        ' The checks that follow read OtherDb, where the update is expected to land.
        Dim updated As String = m_s.Query("SolutionUpdate", """url_"":""" & url & """", True)
        Assert.Contains("Updated: 1 Objects", updated)
        Assert.Equal(0, m_s.Scalar("OtherDb", "SELECT COUNT(*) FROM [Sol Item]"))
        ' The expected text keeps the spelling "Sucessfully" because it is matched against the
        ' server's reply as it stands.
        Assert.Contains("Sucessfully updated MySol Solution", updated)
        Dim first As String = Meta()
        Assert.NotEmpty(first)
        Assert.Equal("1.0.1", m_s.Scalar("OtherDb", "SELECT [Version] FROM [Xpress Solution] WHERE [Name]='MySol'"))

        'Version check: a prompt for a newer version only.
        Dim sol As String = """sol_"":{""Fields"":[{""Name"":""URL"",""Type"":""Text"",""Caption"":""URL"",""Value"":""" & url & """},{""Name"":""Name"",""Type"":""Text"",""Caption"":""Name"",""Value"":""MySol""},{""Name"":""Version"",""Type"":""Text"",""Caption"":""Version"",""Value"":""{0}""}]}"
        ' Installed 1.0.0 against served 1.0.1 yields a prompt ending in the served notes; an
        ' equal version yields an empty JSON string.
        Assert.Equal("""A new version of MySol is available. Update? notes 1.0.1""", m_s.Query("SolutionCheckVersion", sol.Replace("{0}", "1.0.0"), True))
        Assert.Equal("""""", m_s.Query("SolutionCheckVersion", sol.Replace("{0}", "1.0.1"), True))

        'A customised object is held back by SolutionUpdate and overwritten by SolutionUpdateForce.
        m_s.F.Site.Run(AddressOf Fixture.Table, sid & "|sess|Sol Item|Code,Description,Extra")
        ' With Extra added on the session database, 1.0.2 carries a changed Sol Item.
        Publish("1.0.2")
        ' Marking the installed object Customized is what makes a plain update hold it back.
        m_s.Scalar("OtherDb", "UPDATE [Xpress Object] SET [Customized]=1 WHERE [Name]='Sol Item'")
        Dim held As String = m_s.Query("SolutionUpdate", """url_"":""" & url & """", True)
        Assert.Contains("Updated: 0 Objects", held)
        Assert.Contains("merged manually", held)
        ' Held back means MetaData stays exactly as after 1.0.1, while the forced update below
        ' changes it.
        Assert.Equal(first, Meta())
        Assert.Contains("Updated: 1 Objects", m_s.Query("SolutionUpdateForce", """url_"":""" & url & """", True))
        Assert.NotEqual(first, Meta())

        'Toggle flips Enabled.
        Dim enabled As Boolean = CBool(m_s.Scalar("OtherDb", "SELECT ISNULL([Enabled],0) FROM [Xpress Solution] WHERE [Name]='MySol'"))
        ' The result is checked against the negation of the value read first, with ISNULL counting
        ' a missing flag as false, so the check holds whichever state Enabled started in.
        m_s.Query("BeginTransaction", "", True)
        Assert.Equal("null", m_s.Query("SolutionToggle", """sol_"":""MySol""", True))
        m_s.Query("CommitTransaction", "", True)
        Assert.Equal(Not enabled, CBool(m_s.Scalar("OtherDb", "SELECT [Enabled] FROM [Xpress Solution] WHERE [Name]='MySol'")))

        'An owner's login with CHECK_UPDATES queues the prompt once in ten minutes.
        m_s.Serve("/MySol/Check", "[""1.0.3"",""notes 1.0.3""]")
        ' "1,0" means the first login check queues one prompt for 1.0.3 and the second, within ten
        ' minutes, queues none.
        Assert.Equal("1,0", m_s.F.Site.Run(AddressOf LoginChecks, m_s.OtherSession()))
    End Sub

    Private Shared Function LoginChecks(ByVal sid As String) As String
        Dim counts As New List(Of Integer)
        ' Finally switches the setting off again so later tests do not run with CHECK_UPDATES on,
        ' even if a check throws.
        Fixture.Setting("CHECK_UPDATES", True)
        Try
            For i As Integer = 1 To 2
                ' Each pass takes the service, sets it to the other instance with GUI allowed,
                ' then calls the private CheckSolutionUpdates through Fixture.Priv.
                Dim ws As WebService = Installed.Service(sid, "SA")
                ws.Auth.Instance = Fixture.Other
                ws.GUIAllowed = True
                Fixture.Priv(ws, "CheckSolutionUpdates")
                ' Each notification is an array whose element 1 holds the message text; only those
                ' naming the MySol prompt are counted.
                counts.Add(ws.GetNotifications().Cast(Of Object()).Count(Function(n) CStr(n(1)).Contains("A new version of MySol")))
            Next
        Finally
            Fixture.Setting("CHECK_UPDATES", False)
        End Try
        Return String.Join(",", counts)
    End Function

End Class
