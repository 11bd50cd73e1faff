' Lists the files held in the web session's downloads collection as the virtual table VT$FileInfo.
' Only TableFetch, RecordInit and RecordSet are handled, so these records are read-only. RecordSet
' returns one record per collection entry, taking the ApplicationFileInfo from the first element
' of each entry's object array.
Option Strict Off
Imports Bravovo.Framework.DataLayer
Imports Bravovo.Framework.InfoLayer
Imports Microsoft.VisualBasic


Namespace Virtual.Tables
Public Class FileInfo
    Private m_auth As AuthInfo
    Private m_service As New WebService
    Public Sub New(ByVal auth_ As AuthInfo)
        m_auth = auth_
        m_service.Auth = auth_
    End Sub
    ''' <summary>
    ''' There is no insert, modify or delete, and any other method name returns Nothing.
    ''' </summary>
    Public Function HandleRequest(ByVal method_ As String, Optional ByRef arg1_ As Object = Nothing, Optional ByRef arg2_ As Object = Nothing, Optional ByRef arg3_ As Object = Nothing) As Object
        Select Case method_
            Case "TableFetch"
                Return TableFetch()
            Case "RecordInit"
                Return RecordInit()
            Case "RecordSet"
                Return RecordSet(arg1_)
        End Select
    End Function
    Private Function TableFetch() As TableInfo
        TableFetch = New TableInfo
        With TableFetch
            .Name = "VT$FileInfo"
            .LicensePart = "00002"
            .TableKeys.Add(New TableKeyInfo("Name"))

            BuiltinHelper.AddTextField(TableFetch, "Name", "Name")
            BuiltinHelper.AddIntegerField(TableFetch, "Size", "Size")
            BuiltinHelper.AddDateTimeField(TableFetch, "Expires", "Expires")
            BuiltinHelper.AddTextField(TableFetch, "Type", "Type")
        End With
    End Function
    Private Function RecordInit() As RecordSetInfo
        RecordInit = BuiltinHelper.RecordInit(Me.TableFetch())
    End Function
    Private Function RecordSet(ByRef arg1_ As Object) As List(Of RecordInfo)
        'Filtri
        Dim filter_ As String = arg1_

        'Creo la collection x il set record
        Dim records As New List(Of RecordInfo)

        'Fetch Obj (Rec)
        Dim tbl As TableInfo = Me.TableFetch

        ' Each entry must be an Object array with the ApplicationFileInfo in slot 0. Any further
        ' elements are not read.
        Dim files As Collection = Globals.GlobalWebSession(G_OBJECTS.DOWNLOADS)
        For Each item As Object() In files
            Dim appFile As ApplicationFileInfo = item(0)
            Dim rec As New RecordInfo("VT$FileInfo: " & appFile.Name)
            rec.NewRecord = False
            BuiltinHelper.AddValue(rec, tbl, "Name", appFile.Name)
            ' Size takes the file's Length and Type takes its MimeType, so schema field names
            ' differ from the source properties.
            BuiltinHelper.AddValue(rec, tbl, "Size", appFile.Length)
            BuiltinHelper.AddValue(rec, tbl, "Expires", appFile.Expires)
            BuiltinHelper.AddValue(rec, tbl, "Type", appFile.MimeType)
            records.Add(rec)
        Next
        Return records
    End Function
End Class
End Namespace
