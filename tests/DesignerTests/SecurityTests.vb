Imports System.Data.SqlClient

''' <summary>Issue 7: SyncSecurity (TableData.SyncSecurity through SyncUser, SyncPermissions, GrantPermissionOnTable).</summary>
<Collection("Installed")>
Public Class SecurityTests

    Private ReadOnly m_f As Installed

    Public Sub New(ByVal f As Installed)
        m_f = f
    End Sub

    ''' <summary>
    ''' Reads every role membership in the session database and keeps the member names of the given
    ''' role, filtering in VB rather than in SQL.
    ''' </summary>
    Private Function Members(ByVal role As String) As List(Of String)
        Dim l As New List(Of String)
        Using c As New SqlConnection(m_f.Db.ConnectionString("SessionDb"))
            c.Open()
            Using cmd As New SqlCommand("SELECT r.name AS role_name, m.name AS member_name FROM sys.database_role_members rm INNER JOIN sys.database_principals r ON r.principal_id = rm.role_principal_id INNER JOIN sys.database_principals m ON m.principal_id = rm.member_principal_id", c), r As SqlDataReader = cmd.ExecuteReader()
                While r.Read()
                    If r.GetString(0) = role Then l.Add(r.GetString(1))
                End While
            End Using
        End Using
        Return l
    End Function

    <Fact>
    Public Sub SyncSecurityGrantsTheRolesTablesAndPutsUsersInRoles()
        ' SyncSecurity replies with JSON null on success; running it for CLERK and for SA covers
        ' both an ordinary user and an owner.
        Assert.Equal("null", m_f.Query("SyncSecurity", "SA", """user_"":""CLERK"""))
        Assert.Equal("null", m_f.Query("SyncSecurity", "SA", """user_"":""SA"""))
        Dim role As String = "", pass As String = ""
        ' Fills role by reference with CLERK's role name, which is the grantee checked below; pass
        ' is not used.
        InfoHelper.GetUserRoleDetails("CLERK", role, pass)
        ' Two grants are expected, one on the table and one on its View$ view, each with perms
        ' from SELECT through VIEW DEFINITION; quotes in the role name are doubled for the SQL
        ' literal.
        Assert.Equal(2, CInt(m_f.Scalar("SELECT COUNT(*) FROM __grants WHERE obj IN ('Xpress Hosts','View$Xpress Hosts') AND perms LIKE 'SELECT%VIEW DEFINITION' AND grantee='" & role.Replace("'", "''") & "'")))
        Assert.Contains("CLERK", Members("db_datareader"))
        ' CLERK only reads, while SA ends up in db_owner.
        Assert.DoesNotContain("CLERK", Members("db_owner"))
        Assert.Contains("SA", Members("db_owner"))
    End Sub

End Class
