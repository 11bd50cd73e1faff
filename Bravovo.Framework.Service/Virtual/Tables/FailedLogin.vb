' Exposes the failed-login entries kept in the web session as a virtual table, VT$FailedLogin,
' with one row per username showing its failure count and lock expiry. HandleRequest maps method
' names to the definition, an empty record set, the row list or a delete, and any other name
' returns Nothing. Deleting a row removes that username from the shared session collection, so the
' entry is gone for every reader of that collection.
Imports System.Data.SqlClient
Imports Bravovo.Framework.InfoLayer
Imports Bravovo.Framework.LoggingLayer
Namespace Virtual.Tables
Public Class FailedLogin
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
                Return Me.RecordSet()
            Case "RecordDelete"
                Return Me.RecordDelete(arg1_)
        End Select

        Return Nothing
    End Function
    Private Function TableFetch() As TableInfo
        Dim ret_ As New TableInfo
        ret_.Name = "VT$FailedLogin"
        ret_.LicensePart = "00002"
        ret_.TableKeys.Add(New TableKeyInfo("Username"))
        ret_.AddTextField("Username", "Username").PrimaryKey = True
        ret_.AddIntegerField("FailedCount", "Failed Count")
        ret_.AddTimeField("LockedUntil", "Locked Until")
        Return ret_
    End Function
    Private Function RecordInit() As RecordSetInfo
        Return BuiltinHelper.RecordInit(Me.TableFetch)
    End Function
    Private Function RecordSet() As List(Of RecordInfo)
        Dim ret_ As New List(Of RecordInfo)
        Dim full_ = Me.TableFetch
        Dim list_ As Collection = Globals.GlobalWebSession(G_OBJECTS.FAILEDLOGIN)
        For Each failed_ As FailedLoginInfo In list_
            Dim r_ As New RecordInfo("VT$FailedLogin: " & failed_.Username)
            r_.NewRecord = False
            BuiltinHelper.AddValue(r_, full_, "Username", failed_.Username)
            BuiltinHelper.AddValue(r_, full_, "FailedCount", failed_.Count)
            ' A default LockedUntil value means no lock is set, so the column gets an empty string
            ' instead of that default value.
            If failed_.LockedUntil = Nothing Then
                BuiltinHelper.AddValue(r_, full_, "LockedUntil", "")
            Else
                BuiltinHelper.AddValue(r_, full_, "LockedUntil", failed_.LockedUntil)

            End If
            ret_.Add(r_)
        Next
        Return ret_
    End Function
    Private Function RecordDelete(ByVal arg1_ As Object) As Boolean
        Dim changes_ As RecordSetInfo = CType(arg1_, RecordSetInfo)
        Dim username_ As String = changes_.GetValue("Username")
        Dim list_ As Collection = Globals.GlobalWebSession(G_OBJECTS.FAILEDLOGIN)
        ' Collection.Contains tests keys, so the username must be the key the entry was stored
        ' under. A username that is not found is ignored, and the call still returns True.
        If list_.Contains(username_) Then
            list_.Remove(username_)
        End If
        Return True
    End Function
End Class
End Namespace
