Imports System.Data.SqlClient

''' <summary>Helpers for the designer tests: virtual records as the client fills them, SQL reads of the stand-in.</summary>
Public Module Designer

    ''' <summary>A record of a virtual or stored table from RecordInit, with its view and values "Col=Val|Col=Val".</summary>
    Public Function Rec(ByVal ws As WebService, ByVal table As String, ByVal view As String, ByVal values As String) As RecordSetInfo
        Dim r As RecordSetInfo = ws.RecordInit(table, view)
        r.View = view
        If values <> "" Then
            For Each kv As String In values.Split("|"c)
                Dim i As Integer = kv.IndexOf("="c)
                r.SetValue(kv.Substring(0, i), kv.Substring(i + 1))
            Next
        End If
        Return r
    End Function

    ''' <summary>A change of a listed record as the client sends it: the whole record with some values changed.</summary>
    Public Function Edit(ByVal ws As WebService, ByVal table As String, ByVal view As String, ByVal r As RecordInfo, ByVal values As String) As RecordSetInfo
        Dim e As RecordSetInfo = Rec(ws, table, view, "")
        e.Record = r
        For Each kv As String In values.Split("|"c)
            Dim i As Integer = kv.IndexOf("="c)
            e.SetValue(kv.Substring(0, i), kv.Substring(i + 1))
        Next
        Return e
    End Function

    ''' <summary>A session as Installed.Login makes it, with a licence whose parts allow no development.</summary>
    Public Function LoginWithoutDeveloper(ByVal user As String) As String
        Dim sid As String = Installed.Login(user)
        Dim lic As LicenseInfo = Installed.TestLicense()
        For Each p As PartInfo In lic.AvailableParts.AvailableParts
            p.Developer = "false"
        Next
        Installed.Service(sid, user).MyLicense = lic
        Return sid
    End Function

    ''' <summary>ws.RecordSet as the JSON surface calls it.</summary>
    Public Function Records(ByVal ws As WebService, ByVal table As String, ByVal view As String) As List(Of RecordInfo)
        Return ws.RecordSet(table, view, False, New ArrayList, New ArrayList, New ArrayList, False)
    End Function

    ''' <summary>Runs a server action of a virtual page for the record.</summary>
    Public Function Run(ByVal ws As WebService, ByVal page As String, ByVal action As String, ByVal r As RecordInfo) As Object
        Return ws.PageRunAction(r, New PageInfo With {.Name = page}, New PageActionInfo With {.Name = action})
    End Function

    ''' <summary>A stored object row as the object designer's New inserts it.</summary>
    Public Sub NewObject(ByVal ws As WebService, ByVal type As String, ByVal name As String, ByVal version As String)
        ws.RecordInsert(Rec(ws, "Xpress Object", "", "Type=" & type & "|Name=" & name & "|Version=" & version), False)
    End Sub

    Public Function ColumnsOf(ByVal f As Installed, ByVal table As String) As String
        Using c As New SqlConnection(f.Db.ConnectionString("SessionDb"))
            c.Open()
            Using cmd As New SqlCommand("SELECT * FROM [" & table & "]", c), r As SqlDataReader = cmd.ExecuteReader()
                Return String.Join(",", Enumerable.Range(0, r.FieldCount).Select(Function(i) r.GetName(i)))
            End Using
        End Using
    End Function

End Module

<CollectionDefinition("Installed")>
Public Class InstalledCollection
    Implements ICollectionFixture(Of Installed)
End Class
