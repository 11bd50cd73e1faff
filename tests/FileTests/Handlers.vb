''' <summary>Issue 8: URLHandler and FileHandler called with a context built in the hosted domain (for headers), small client files in the web root copy.</summary>
Public Class Handlers

    ''' <summary>Inside Run: a GET through the hosted program; arg "path|query|accept-encoding"; gives status, Location, X-Frame-Options, Content-Disposition, Content-Encoding and body, split by '|'.</summary>
    Public Shared Function Handle(ByVal arg As String) As String
        Dim a As String() = (arg & "||").Split("|"c)
        Dim w As New StringWriter()
        Dim wr As New HeaderRequest(a(0), a(1), w, a(2))
        HttpRuntime.ProcessRequest(wr)
        If Not wr.Done.WaitOne(20000) Then Throw New TimeoutException(arg)
        Return String.Join("|", wr.Status, wr.Header("Location"), wr.Header("X-Frame-Options"), wr.Header("Content-Disposition"), wr.Header("Content-Encoding"), w.ToString())
    End Function

    ''' <summary>Inside Run: a request context with the program's physical paths, for helpers that read them.</summary>
    Public Shared Sub Context()
        HttpContext.Current = New HttpContext(New Hosting.SimpleWorkerRequest("", "", TextWriter.Null))
    End Sub

    ''' <summary>Writes small files (relative path → text) into the web root copy.</summary>
    Public Shared Sub Write(ByVal site As Web, ByVal ParamArray files As String())
        For Each f As String In files
            Dim p As String = Path.Combine(site.Root, f)
            Directory.CreateDirectory(Path.GetDirectoryName(p))
            File.WriteAllText(p, "/* " & f & " */" & vbLf & "window.f = """ & f & """;" & vbLf)
        Next
    End Sub

    ''' <summary>The file names marked in a bundle, in their order.</summary>
    Public Shared Function Marks(ByVal bundle As String) As String
        Return String.Join(" ", Text.RegularExpressions.Regex.Matches(bundle, "window\.f ?= ?""([^""]+)""").Cast(Of Text.RegularExpressions.Match).Select(Function(m) m.Groups(1).Value))
    End Function

End Class

Public Class HeaderRequest
    Inherits WorkerRequest

    Private ReadOnly m_sent As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly m_encoding As String

    Public Sub New(ByVal page As String, ByVal query As String, ByVal output As TextWriter, ByVal encoding As String)
        MyBase.New(page, query, output, "GET", Nothing, Nothing, Nothing, Nothing)
        m_encoding = encoding
    End Sub

    Public Function Header(ByVal name As String) As String
        Return If(m_sent.ContainsKey(name), m_sent(name), "")
    End Function

    Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
        If index = HeaderAcceptEncoding AndAlso m_encoding <> "" Then Return m_encoding
        Return MyBase.GetKnownRequestHeader(index)
    End Function

    Public Overrides Sub SendKnownResponseHeader(ByVal index As Integer, ByVal value As String)
        m_sent(GetKnownResponseHeaderName(index)) = value
    End Sub

    Public Overrides Sub SendUnknownResponseHeader(ByVal name As String, ByVal value As String)
        m_sent(name) = value
    End Sub

End Class

<CollectionDefinition("Installed")>
Public Class InstalledCollection
    Implements ICollectionFixture(Of Installed)
End Class
