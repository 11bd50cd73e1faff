''' <summary>
''' Shared test helpers: the language texts the DataLayer compares with, a session opened the way the
''' web service opens it, and tables made through TableData.CreateTable with their definitions stored
''' in [Xpress Object] as the table designer stores them.
''' </summary>
Friend Module Db

    Public ReadOnly Lic As New LicenseInfo

    Private ReadOnly Texts As String(,) = {
        {"SYS_DUPLICATEKEY", "Violation of PRIMARY KEY constraint"},
        {"SYS_DUPLICATEINDEX", "Cannot insert duplicate key row"},
        {"ERR_RECORDINSERT", "The record already exists in table {0}."},
        {"ERR_RECORDMODIFY", "Another record with the same key exists in table {0}."},
        {"ERR_RECORDUNIQUE", "A record with the same unique values exists in table {0}."},
        {"ERR_NOTABLE", "Table {0} does not exist."},
        {"ERR_DBNOMETADATA", "No metadata found for {0} {1}."}}

    Public Sub LoadLanguage()
        SyncLock Bravovo.Framework.InfoLayer.Globals.Language
            For i As Integer = 0 To Texts.GetLength(0) - 1
                If Not Bravovo.Framework.InfoLayer.Globals.Language.Contains(Texts(i, 0)) Then
                    Bravovo.Framework.InfoLayer.Globals.Language.Add(New TextConstant With {.ID = Texts(i, 0), .Text = Texts(i, 1)}, Texts(i, 0))
                End If
            Next
        End SyncLock
    End Sub

    Public Function NewName() As String
        Return "t" & Guid.NewGuid.ToString("N").Substring(0, 12)
    End Function

    Public Function Col(ByVal name_ As String, ByVal type_ As String, Optional ByVal size_ As Integer = 0) As ColumnInfo
        Return New ColumnInfo With {.Name = name_, .Type = type_, .Size = size_, .Caption = name_}
    End Function

    ''' <summary>keys_: one key per ';', columns of a key separated by ','.</summary>
    Public Function Table(ByVal name_ As String, ByVal keys_ As String, ByVal ParamArray cols_() As ColumnInfo) As TableInfo
        Dim t As New TableInfo With {.Name = name_, .Columns = cols_}
        For Each k As String In keys_.Split(";"c)
            t.TableKeys.Add(New TableKeyInfo(k))
        Next
        Return t
    End Function

    Public Function ObjectTable(ByVal name_ As String, ByVal keys_ As String, ByVal ParamArray extra_() As ColumnInfo) As TableInfo
        Dim cols As New List(Of ColumnInfo) From {Col("Type", "Text", 10), Col("Name", "Text", 100), Col("Version", "Text", 20), Col("Modified", "DateTime"),
            Col("ID", "Integer"), Col("VersionList", "Text", 250), Col("MetaData", "BigText"), Col("Solution", "Text", 50), Col("Virtual", "Boolean"),
            Col("Protected", "Boolean"), Col("Startup", "Boolean"), Col("Linked", "Boolean"), Col("Customized", "Boolean")}
        cols.AddRange(extra_)
        Return Table(name_, keys_, cols.ToArray)
    End Function

    ''' <summary>Creates [Xpress Object] and the tables, stores each definition as a TABL object, and commits.</summary>
    Public Sub Create(ByVal connString_ As String, ByVal ParamArray tables_() As TableInfo)
        Dim all As New List(Of TableInfo) From {ObjectTable("Xpress Object", "Type,Name")}
        all.AddRange(tables_)
        Using s As New Session(connString_)
            Dim td As New TableData(s.Trans, Lic)
            For Each t As TableInfo In all
                td.CreateTable(t)
                DataHelper.InsertObjectBLOB(s.Trans, New ObjectInfo With {.Type = "TABL", .Name = t.Name, .Modified = Now, .MetaData = CompilationHelper.CompileTableInfo(t, Lic)}, "", "")
            Next
            s.Commit()
        End Using
    End Sub

    ''' <summary>Inserts a record the way pages do: RecordData.Init, SetValue, Insert.</summary>
    Public Function Insert(ByVal s_ As Session, ByVal table_ As String, ByVal ParamArray values_() As Object) As RecordSetInfo
        Dim data As New RecordData(s_.Trans, Lic)
        Dim rset As New RecordSetInfo(table_)
        data.Init(rset)
        For i As Integer = 0 To values_.Length - 1 Step 2
            rset.SetValue(values_(i), values_(i + 1))
        Next
        data.Insert(rset)
        Return rset
    End Function

    ''' <summary>The values of one column of the records a view finds, in the order found.</summary>
    Public Function Find(ByVal s_ As Session, ByVal table_ As String, ByVal view_ As String, Optional ByVal column_ As String = "No") As String
        Dim rset As New RecordSetInfo(table_) With {.View = view_}
        Return String.Join(",", New RecordData(s_.Trans, Lic).FindSet(rset).Select(Function(r) CStr(r.GetValue(column_))))
    End Function

    ''' <summary>Rows of a table as seen by a new connection of its own.</summary>
    Public Function CountRows(ByVal connString_ As String, ByVal table_ As String) As Integer
        Using c As New SqlConnection(connString_)
            c.Open()
            Using cmd As New SqlCommand("SELECT COUNT(*) FROM [" & table_ & "]", c)
                Return CInt(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

End Module

''' <summary>A session transaction as WebService.BeginTransaction makes it: GetTransaction, then NewTransaction.</summary>
Friend Class Session
    Implements IDisposable

    Public Conn As SqlConnection
    Public Trans As SqlTransaction

    Public Sub New(ByVal connString_ As String, Optional ByVal savePoint_ As Boolean = True)
        Dim c As Object = Nothing
        Dim t As Object = Nothing
        DataHelper.GetTransaction(StandIn.Login, c, t, connString_)
        Conn = c
        Trans = t
        If savePoint_ Then DataHelper.NewTransaction(Trans)
    End Sub

    Public Sub Commit()
        DataHelper.CommitTransaction(Trans, Conn, False)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        DataHelper.ClearTransaction(Conn, Trans)
    End Sub

End Class
