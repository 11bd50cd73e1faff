Imports System.Data.SqlClient

''' <summary>Setup: Exec (SQL on a session's own transaction) and AddPage inside Run.</summary>
Public Class Sql

    ''' <summary>arg: sid#sql#p0#p1…; the values go in as @p0, @p1….</summary>
    Public Shared Function Exec(ByVal arg As String) As String
        Dim a As String() = arg.Split("#"c)
        Dim ws As WebService = Installed.Service(a(0), "SA")
        ws.BeginTransaction()
        Dim t As SqlTransaction = ws.GetTransaction()
        Using cmd As New SqlCommand(a(1), t.Connection, t)
            For i As Integer = 2 To a.Length - 1
                cmd.Parameters.AddWithValue("@p" & (i - 2), a(i))
            Next
            cmd.ExecuteNonQuery()
        End Using
        ws.CommitTransaction()
        Return Nothing
    End Function

    ''' <summary>Stores a page as the designer stores objects (inside Run).</summary>
    Public Shared Sub AddPage(ByVal ws As WebService, ByVal name As String, ByVal icon As String)
        ws.BeginTransaction()
        Dim page As New PageInfo With {.Name = name, .LicensePart = "00002", .Type = "Card", .Icon = icon}
        DataHelper.InsertObjectBLOB(ws.GetTransaction(), New ObjectInfo With {.Type = "PAGE", .Name = name, .Modified = Now, .MetaData = CompilationHelper.CompilePageInfo(page, ws.MyLicense)}, "00002", "")
        ws.CommitTransaction()
    End Sub

End Class

<CollectionDefinition("Installed")>
Public Class InstalledCollection
    Implements ICollectionFixture(Of Installed)
End Class
