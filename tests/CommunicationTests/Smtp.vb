Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>An SMTP listener on a loopback port in 32000-32099 that accepts every message; Messages holds {recipients, data} per message.</summary>
Public Class Smtp
    Implements IDisposable

    ''' <summary>
    ''' The first port in 32000–32099 on which Start succeeded.
    ''' </summary>
    Public ReadOnly Port As Integer
    ''' <summary>
    ''' Filled by the background Serve thread, which locks it while adding; readers should lock it
    ''' too.
    ''' </summary>
    Public ReadOnly Messages As New List(Of String())
    Private ReadOnly m_listener As TcpListener

    Public Sub New()
        ' Tries the ports in order and swallows SocketException for any port already taken.
        For p As Integer = 32000 To 32099
            Try
                m_listener = New TcpListener(IPAddress.Loopback, p)
                m_listener.Start()
                Port = p
                Exit For
            Catch ex As SocketException
            End Try
        Next
        ' A background thread, so a listener left running does not keep the test process alive.
        Dim t As New Thread(AddressOf Serve) With {.IsBackground = True}
        t.Start()
    End Sub

    ''' <summary>A port in the range that nothing listens on.</summary>
    Public Shared Function ClosedPort() As Integer
        ' A listener is started and disposed at once, so the port was just free and nothing
        ' listens on it afterwards.
        Using s As New Smtp()
            Return s.Port
        End Using
    End Function

    Private Sub Serve()
        Try
            Do
                ' Serves one client at a time; the next AcceptTcpClient runs only after this
                ' connection ends.
                Using c As TcpClient = m_listener.AcceptTcpClient(), s As NetworkStream = c.GetStream(), r As New StreamReader(s), w As New StreamWriter(s) With {.AutoFlush = True, .NewLine = vbCrLf}
                    c.ReceiveTimeout = 10000
                    w.WriteLine("220 test")
                    Dim rcpt As New List(Of String)
                    Do
                        Dim line As String = r.ReadLine()
                        If line Is Nothing Then Exit Do
                        ' Keeps the text between the angle brackets, so RCPT TO:<x> records x.
                        If line.ToUpper().StartsWith("RCPT TO:") Then rcpt.Add(line.Substring(line.IndexOf("<"c) + 1, line.IndexOf(">"c) - line.IndexOf("<"c) - 1))
                        If line.ToUpper() = "QUIT" Then
                            w.WriteLine("221 bye")
                            Exit Do
                        ElseIf line.ToUpper() = "DATA" Then
                            w.WriteLine("354 go on")
                            Dim data As New StringBuilder()
                            line = r.ReadLine()
                            Do While line IsNot Nothing AndAlso line <> "."
                                data.AppendLine(line)
                                line = r.ReadLine()
                            Loop
                            SyncLock Messages
                                Messages.Add({String.Join(";", rcpt), data.ToString()})
                            End SyncLock
                            ' Cleared after each message, so a second message on the same
                            ' connection lists only its own recipients.
                            rcpt.Clear()
                        End If
                        ' Every command but QUIT, including the end of DATA, is answered with 250.
                        w.WriteLine("250 ok")
                    Loop
                End Using
            Loop
        Catch
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stopping the listener makes AcceptTcpClient throw, and the empty Catch in Serve then
        ' ends the thread.
        m_listener.Stop()
    End Sub

End Class
