' Stand-in for Microsoft SQL Server, not the product: a small TDS 7.4 listener on 127.0.0.1 that keeps each database in
' a SQLite file (Microsoft.Data.Sqlite) and translates the T-SQL subset the project sends. What it does NOT do:
' - no TLS, no RPC requests but sp_executesql, no MARS, no stored procedures but sp_rename, sp_msdependencies, sp_refreshview;
' - permissions: GRANT and role members are stored, never enforced; every login may open every database (made empty on first use);
' - isolation: every TDS transaction is a SAVEPOINT on the one SQLite connection of its database, so all sessions share one
'   transaction scope (a commit or rollback of one session can carry writes of another); identity values are reused after a rollback;
' - foreign keys, DEFAULT constraints, triggers, length checks other than on literals, SQL Server's accent sensitivity;
' - a view's SELECT * is expanded at each use, not frozen when the view is made.
Imports System.Net
Imports System.Threading

Module Program
    Sub Main(args As String())
        Dim port = 0, data = "", login = "", pw = ""
        For i = 0 To args.Length - 2
            Select Case args(i)
                Case "--port" : port = CInt(args(i + 1))
                Case "--data" : data = args(i + 1)
                Case "--login" : login = args(i + 1)
                Case "--password" : pw = args(i + 1)
            End Select
        Next
        If port = 0 OrElse data = "" OrElse login = "" Then
            Console.Error.WriteLine("usage: --port <n> --data <folder> --login <admin login> --password <admin password>")
            Environment.Exit(2)
        End If
        Server.Init(data, login, pw)
        Dim l = New TcpListener(IPAddress.Loopback, port)
        l.Start()
        Console.WriteLine("SqlServer stand-in listening on 127.0.0.1:" & port)
        Do
            Dim c = l.AcceptTcpClient()
            Dim s = New Session(c)
            Dim t = New Thread(AddressOf s.Run) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub
End Module
