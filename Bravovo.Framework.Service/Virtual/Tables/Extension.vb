' Lists the assemblies held in the web session's extension collection as read-only rows of a
' virtual table named VT$Extension. HandleRequest dispatches by method name to the table
' definition, to an empty record set built from that definition, or to the row list. Any other
' name returns Nothing. Each row is keyed on the manifest module's scope name and shows the
' assembly's full name as its path.
Imports System.Data.SqlClient
Imports Bravovo.Framework.InfoLayer
Imports Bravovo.Framework.LoggingLayer
Imports System.Reflection
Imports System.IO
Namespace Virtual.Tables
Public Class Extension
    Private m_auth As AuthInfo
    Private m_service As New WebService
    Public Sub New(ByVal auth_ As AuthInfo)
        Me.m_auth = auth_
        Me.m_service.Auth = auth_
    End Sub
    Public Function HandleRequest(ByVal method_ As String, Optional ByRef arg1_ As Object = Nothing, Optional ByRef arg2_ As Object = Nothing, Optional ByRef arg3_ As Object = Nothing) As Object
        Select Case method_
            Case "TableFetch"
                Return Me.TableFetch()
            Case "RecordInit"
                Return Me.RecordInit()
            Case "RecordSet"
                Return Me.RecordSet(arg1_)
        End Select

        Return Nothing
    End Function
    Private Function TableFetch() As TableInfo
        Dim ret_ As New TableInfo
        ret_.Name = "VT$Extension"
        ret_.LicensePart = "00002"
        ret_.TableKeys.Add(New TableKeyInfo("Name"))
        ret_.AddTextField("Name", "Name")
        ret_.AddTextField("Path", "Details")
        Return ret_
    End Function
    Private Function RecordInit() As RecordSetInfo
        Return BuiltinHelper.RecordInit(Me.TableFetch)
    End Function
    Private Function RecordSet(ByVal arg1_ As Object) As List(Of RecordInfo)
        Dim filter_ As String = arg1_
        Dim ret_ As New List(Of RecordInfo)
        Try
            Dim loaded_list_ As Collection = Globals.GlobalWebSession(S_OBJECTS.G_EXTEND)
            Dim full_ = Me.TableFetch

            ' The session collection is a VB Collection, so its items are numbered from 1 to
            ' Count.
            For i_ As Integer = 1 To loaded_list_.Count
                ' An item that fails, such as one that is not an Assembly, is skipped and the
                ' remaining items are still listed. A failure before the loop returns the list as
                ' built so far, which is empty.
                Try
                    Dim assembly_ As System.Reflection.Assembly = loaded_list_.Item(i_)
                    Dim r_ As New RecordInfo("VT$Extension: " & assembly_.ManifestModule.ScopeName)

                    r_.NewRecord = False
                    BuiltinHelper.AddValue(r_, full_, "Name", assembly_.ManifestModule.ScopeName)
                    BuiltinHelper.AddValue(r_, full_, "Path", assembly_.FullName)
                    ret_.Add(r_)
                Catch ex_ As Exception

                End Try
            Next

        Catch ex_ As Exception

        End Try
        Return ret_
    End Function
End Class
End Namespace
