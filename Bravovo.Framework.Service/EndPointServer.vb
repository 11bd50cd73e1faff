Imports System.Data.SqlClient
Imports Bravovo.Framework.InfoLayer

Namespace EndPoint.Server

    ''' <summary>
    ''' The program's own endpoint q/?e=Server that URLHandler calls for profile images and external access links.
    ''' LoadExtensions registers this assembly under the name EndPoint.Server.dll.
    ''' </summary>
    Public Class Main

        Public Sub New(ByVal session_ As Object(), ByVal settings_ As Object)
        End Sub

        'The first row of a query on the instance's database, the value given as @v.
        Private Shared Function Row(ByVal instance_ As String, ByVal sql_ As String, ByVal value_ As String) As Object()
            Dim inst_ As InstanceInfo = ApplicationHelper.LoadInstance(instance_)
            If inst_ Is Nothing Then Throw New Exception("Instance " & instance_ & " was not found.")
            Using conn_ As New SqlConnection(inst_.ConnectionString), cmd_ As New SqlCommand(sql_, conn_)
                cmd_.Parameters.AddWithValue("@v", value_)
                conn_.Open()
                Using rdr_ As SqlDataReader = cmd_.ExecuteReader()
                    If Not rdr_.Read() Then Throw New Exception("Not found: " & value_)
                    Dim values_(rdr_.FieldCount - 1) As Object
                    rdr_.GetValues(values_)
                    Return values_
                End Using
            End Using
        End Function

        'The user's image from Xpress User: {base64, mime type}.
        Public Function ProfileImage(ByVal instance_ As String, ByVal user_ As String) As String()
            Dim values_ As Object() = Row(instance_, "SELECT [User Image], [User Image Type] FROM [Xpress User] WHERE [Username] = @v", user_)
            If IsDBNull(values_(0)) Then Throw New Exception("Image not found")
            Return New String() {Convert.ToBase64String(CType(values_(0), Byte())), CStr(values_(1))}
        End Function

        'An external access link of Xpress External Access: {page id, one-time login token of its user}.
        Public Function ExternalAccess(ByVal instance_ As String, ByVal id_ As String) As String()
            Dim values_ As Object() = Row(instance_, "SELECT [Page ID], [Username] FROM [Xpress External Access] WHERE [ID] = @v", id_)
            Return New String() {CStr(values_(0)), TokenHelper.CreateToken(CStr(values_(1)))}
        End Function

    End Class

End Namespace
