''' <summary>Issue 8: the script and style bundles of FileHandler over small client files made in the web root copy.</summary>
<Collection("Installed")>
Public Class BundleTests

    ''' <summary>
    ''' The web root comes from the shared fixture, so the files written by the constructor stay
    ''' there for the other classes in the collection.
    ''' </summary>
    Private ReadOnly m_f As Installed
    ''' <summary>
    ''' These are the core scripts in the order the bundle must give them; the expected strings
    ''' reuse the same text.
    ''' </summary>
    Private Const Core As String = "Scripts/Application.js Scripts/Module.js Scripts/Record.js Scripts/Table.js Scripts/CodeModule.js Scripts/Page.js Scripts/Timer.js Scripts/Batch.js"
    Private Const Desktop As String = "Scripts/CodeMirror.js Scripts/UI/PageViewer.js Scripts/UI/CodeViewer.js Scripts/UI/FilterWindow.js Scripts/UI/OptionsWindow.js Scripts/UI/Window.js Scripts/UI/Control.js"

    Public Sub New(ByVal f As Installed)
        m_f = f
        Dim files As New List(Of String)(("jQuery/JQuery.js jQuery/LZString.js jQuery/LocalForage.js jQuery/Plugins/Desktop/D1.js jQuery/Plugins/P1.js " &
            "jQuery/Plugins/UI/U1.js jQuery/Plugins/UI/U2.js jQuery/JQGrid.js Modules/A.js Modules/Custom/C1.js UI/CustomControls/CC.js codemirror.js " & Core.Replace("Scripts/", "") & " " & Desktop.Replace("Scripts/", "")).Split(" "c))
        For Each c As String In {"FilterToolbar", "Grid", "Textbox", "DatePicker", "Combobox", "Spinner", "Checkbox", "TimePicker", "DateTimePicker"}
            files.Add("UI/Controls/" & c & ".js")
        Next
        ' Each file written holds a comment with its path and a window.f assignment of it, so
        ' Marks can read the bundle's file order back.
        Handlers.Write(m_f.Site, files.Select(Function(x) "Scripts/" & x).ToArray())
        For Each s As String() In {({"S1", ".s1{}"}), ({"S2", ".s2{}"}), ({"Desktop/D", ".desk{}"}), ({"Mobile/M", ".mob{}"}), ({"Custom/C", ".cust{}"})}
            ' The directory is created for nested names such as Desktop/D and Custom/C.
            Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(m_f.Site.Root, "Styles", s(0))))
            File.WriteAllText(Path.Combine(m_f.Site.Root, "Styles", s(0) & ".css"), s(1))
        Next
    End Sub

    Private Function Bundle(ByVal file As String, ByVal query As String, Optional ByVal gzip As String = "") As String()
        ' The split stops at 6 parts, so any "|" in the body stays in part 5; parts 0 to 4 are
        ' status, Location, X-Frame-Options, Content-Disposition and Content-Encoding, and gzip is
        ' sent as Accept-Encoding.
        Return m_f.Site.Run(AddressOf Handlers.Handle, "f/" & file & "|" & query & "|" & gzip).Split({"|"c}, 6)
    End Function

    <Fact>
    Public Sub ScriptBundleInTheCodesOrderMinifiedAndZipped()
        ' With min=false the file comments are kept; custom files, C1 and lowercase codemirror.js
        ' are left out, and Modules come last.
        Dim r As String() = Bundle("Bravovo.js", "t=js&min=false")
        Assert.Equal("200", r(0))
        Assert.Equal("Scripts/jQuery/JQuery.js Scripts/jQuery/LZString.js Scripts/jQuery/LocalForage.js Scripts/jQuery/Plugins/Desktop/D1.js Scripts/jQuery/Plugins/P1.js " &
                     "Scripts/jQuery/Plugins/UI/U1.js Scripts/jQuery/Plugins/UI/U2.js Scripts/jQuery/JQGrid.js " & Core & " " & Desktop & " " &
                     "Scripts/UI/Controls/FilterToolbar.js Scripts/UI/Controls/Grid.js Scripts/UI/Controls/Textbox.js Scripts/UI/Controls/DatePicker.js Scripts/UI/Controls/Combobox.js " &
                     "Scripts/UI/Controls/Spinner.js Scripts/UI/Controls/Checkbox.js Scripts/UI/Controls/TimePicker.js Scripts/UI/Controls/DateTimePicker.js Scripts/Modules/A.js", Handlers.Marks(r(5)))
        Assert.Contains("/* Scripts/Application.js */", r(5))
        r = Bundle("Bravovo.js", "t=js")
        ' Minified, the comments are gone and the spaces around "=" are removed, so the body
        ' starts with the first file's assignment.
        Assert.StartsWith("window.f=""Scripts/jQuery/JQuery.js""", r(5))
        Assert.DoesNotContain("/* Scripts/Application.js */", r(5))
        ' The CodeMirror.js comment still appears in the minified bundle.
        Assert.Contains("/* Scripts/CodeMirror.js */", r(5))
        Assert.Equal("", r(4))
        Assert.Equal("gzip", Bundle("Bravovo.js", "t=js", "gzip, deflate")(4))
        ' Without Accept-Encoding there is no Content-Encoding; gzip is used when asked, unless
        ' zip=false.
        Assert.Equal("", Bundle("Bravovo.js", "t=js&zip=false", "gzip")(4))
    End Sub

    <Fact>
    Public Sub CustomAndPluginsNarrowTheScriptBundle()
        ' custom=true gives only the custom files, with CustomControls before Modules/Custom.
        Assert.Equal("Scripts/UI/CustomControls/CC.js Scripts/Modules/Custom/C1.js", Handlers.Marks(Bundle("Bravovo.js", "t=js&custom=true")(5)))
        ' With ui=false, D1, U1, JQGrid, Desktop and the controls drop out; plugins keeps only U2
        ' plus codemirror, and the "../../../Table" entry adds nothing beyond Core's own Table.js.
        Assert.Equal("Scripts/jQuery/JQuery.js Scripts/jQuery/LZString.js Scripts/jQuery/LocalForage.js Scripts/jQuery/Plugins/P1.js Scripts/jQuery/Plugins/UI/U2.js Scripts/codemirror.js " &
                     Core & " Scripts/Modules/A.js", Handlers.Marks(Bundle("Bravovo.js", "t=js&ui=false&plugins=U2,../../../Table,codemirror")(5)))
        ' includecustom appends the custom files after the modules instead of replacing the
        ' bundle.
        Assert.EndsWith("Scripts/Modules/A.js Scripts/UI/CustomControls/CC.js Scripts/Modules/Custom/C1.js", Handlers.Marks(Bundle("Bravovo.js", "t=js&includecustom=true")(5)))
    End Sub

    ''' <summary>
    ''' Saves an instance with its own header colour and a bracketed font name; it returns Nothing
    ''' only because Site.Run takes a function.
    ''' </summary>
    Private Shared Function Theme(ByVal name As String) As String
        Dim i As InstanceInfo = ApplicationHelper.LoadInstance(name)
        i.HeaderColor = "#123456"
        i.Font = "[My Font], Arial"
        ApplicationHelper.SaveInstance(name, i)
        Return Nothing
    End Function

    <Fact>
    Public Sub StyleBundleSkinFirstThenStylesThenFont()
        m_f.Site.Run(AddressOf Theme, Installed.Instance)
        Dim css As String = Bundle("Bravovo.css", "t=css&instance=" & Installed.Instance)(5)
        ' The skin comes first, with the instance's header colour filled in.
        Assert.StartsWith(".ui-widget-header {background: #123456; color: #000000; border-color: #2694e8;}", css)
        ' The brackets of the font name become quotes in the app-label rule, which follows S1, S2
        ' and the Desktop styles.
        Assert.Matches("\.s1\{\}\s*\.s2\{\}\s*\.desk\{\}\s*\.app-label\{font-family: ""My Font"", Arial;\}", css)
        Assert.EndsWith("body,input,select,textarea,button,.ui-btn{font-family: ""My Font"", Arial;}", css)
        Assert.DoesNotContain(".mob{}", css)
        ' mobile=true without an instance gives the default colour, then S1, S2 and the Mobile
        ' styles, and no font rules.
        Assert.Matches("^\.ui-widget-header \{background: #deedf7;.*\s*\.s1\{\}\s*\.s2\{\}\s*\.mob\{\}\s*$", Bundle("Bravovo.css", "t=css&mobile=true")(5))
        ' The plugins list narrows the bundle to S2; the skin path entry adds nothing, and so do
        ' the instance's font and colour.
        Assert.Equal(".s2{}", Bundle("Bravovo.css", "t=css&plugins=S2,../Skins/classic/skin&instance=" & Installed.Instance)(5).Trim())
        Assert.Equal(".cust{}", Bundle("Bravovo.css", "t=css&custom=true")(5).Trim())
        Assert.Equal("404", Bundle("Bravovo.css", "t=xyz")(0))
    End Sub

    <Fact>
    Public Sub AnUnknownInstanceStillGetsBothBundles()
        ' An unknown instance still gets status 200, with the modules last.
        Dim js As String() = Bundle("Bravovo.js", "t=js&min=false&instance=nosuch")
        Assert.Equal("200", js(0))
        Assert.EndsWith("Scripts/Modules/A.js", Handlers.Marks(js(5)))
        Dim css As String() = Bundle("Bravovo.css", "t=css&instance=nosuch")
        Assert.Equal("200", css(0))
        Assert.Contains(".desk{}", css(5))
    End Sub

End Class
