Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Starts the SQL Server stand-in (stubs/SqlServer) on a free loopback port with a fresh data folder,
''' for the tests of one class; each test opens connections to a database of its own name.
''' </summary>
Public Class StandIn
    Implements IDisposable

    ''' <summary>
    ''' Given to the server process at start and used as the default login for ConnectionString.
    ''' </summary>
    Public Const Login As String = "sa"
    Public Const Password As String = "Stand-in.Pass1"
    Public ReadOnly Port As Integer
    Private ReadOnly m_process As Process
    Private ReadOnly m_data As String

    Public Sub New()
        ' Port 0 lets the OS choose a free port; the listener stops at once so the server process
        ' can bind that port.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        ' A new temp folder for each fixture, deleted in Dispose.
        m_data = Path.Combine(Path.GetTempPath(), "standin-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(m_data)
        Dim dll As String = Path.Combine(RepositoryRoot, "stubs", "SqlServer", "bin", "Debug", "net10.0", "SqlServer.dll")
        Dim info As New ProcessStartInfo("dotnet", String.Format("""{0}"" --port {1} --data ""{2}"" --login {3} --password {4}", dll, Port, m_data, Login, Password))
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        m_process = Process.Start(info)
        ' Blocks until the process writes its first line, which must contain listening before any
        ' test connects.
        Dim line As String = m_process.StandardOutput.ReadLine()
        If line Is Nothing OrElse Not line.Contains("listening") Then Throw New Exception("The SQL Server stand-in did not start: " & line)
    End Sub

    Public Shared ReadOnly Property RepositoryRoot As String
        Get
            Dim dir As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
            ' Walks up from the test binaries to the folder holding the solution file.
            Do Until File.Exists(Path.Combine(dir.FullName, "Bravovo.Framework.slnx"))
                dir = dir.Parent
            Loop
            Return dir.FullName
        End Get
    End Property

    ''' <summary>The connection string the instances use (SolutionHelper's template), for a database.</summary>
    Public Function ConnectionString(ByVal database_ As String, Optional ByVal user_ As String = Login, Optional ByVal password_ As String = Password) As String
        ' Pooling is off, so each opened SqlConnection is its own TCP connection, which
        ' OpenConnections can count.
        Return String.Format("User Id={0};password={1};data source=127.0.0.1,{2};initial catalog={3};persist security info=True;Application Name=Bravovo;Connect Timeout=20;pooling='false';Max Pool Size=200", user_, password_, Port, database_)
    End Function

    ''' <summary>Connections this process holds open to the stand-in.</summary>
    Public Function OpenConnections() As Integer
        ' Counts every established TCP connection on the machine whose remote port is the server's
        ' port.
        Return NetworkInformation.IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpConnections().Count(Function(c) c.RemoteEndPoint.Port = Port AndAlso c.State = NetworkInformation.TcpState.Established)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kills the process only if it still runs and waits up to 5 seconds; a failed folder
        ' delete is ignored.
        If Not m_process.HasExited Then m_process.Kill()
        m_process.WaitForExit(5000)
        Try
            Directory.Delete(m_data, True)
        Catch
        End Try
    End Sub

End Class
