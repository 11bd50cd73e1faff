' Stand-in for SMO's Server, Database, collections, logins, roles and permissions: only what
' TableData uses. Changes are T-SQL sent at once on the server's connection; the schema is read
' through the catalog queries agreed with stubs/SqlServer. It knows only the schema dbo, makes no
' database users and keeps no state beyond what it re-reads.
Imports System.Collections.Specialized
Imports Microsoft.SqlServer.Management.Common

Namespace Microsoft.SqlServer.Management.Smo

    Friend Module Catalog
        Public Const Tables As String = "SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_TYPE = 'BASE TABLE'"
        Public Const Views As String = "SELECT TABLE_NAME FROM INFORMATION_SCHEMA.VIEWS"
        Public Const Columns As String = "SELECT TABLE_NAME, COLUMN_NAME, DATA_TYPE, CHARACTER_MAXIMUM_LENGTH, NUMERIC_PRECISION, NUMERIC_SCALE, IS_NULLABLE FROM INFORMATION_SCHEMA.COLUMNS ORDER BY TABLE_NAME, ORDINAL_POSITION"
        Public Const Identities As String = "SELECT OBJECT_NAME(object_id) AS table_name, name, seed_value, increment_value FROM sys.identity_columns"
        Public Const Computed As String = "SELECT OBJECT_NAME(object_id) AS table_name, name, definition FROM sys.computed_columns"
        Public Const Indexes As String = "SELECT OBJECT_NAME(i.object_id) AS table_name, i.name, i.is_primary_key, i.is_unique, i.filter_definition, COL_NAME(ic.object_id, ic.column_id) AS column_name, ic.is_descending_key, ic.is_included_column FROM sys.indexes i INNER JOIN sys.index_columns ic ON ic.object_id = i.object_id AND ic.index_id = i.index_id ORDER BY i.object_id, i.index_id, ic.key_ordinal"
        Public Const Logins As String = "SELECT name FROM sys.sql_logins"
        Public Const RoleMembers As String = "SELECT r.name AS role_name, m.name AS member_name FROM sys.database_role_members rm INNER JOIN sys.database_principals r ON r.principal_id = rm.role_principal_id INNER JOIN sys.database_principals m ON m.principal_id = rm.member_principal_id"
        Public Const ForeignKeys As String = "SELECT OBJECT_NAME(fk.parent_object_id) AS table_name, fk.name, OBJECT_NAME(fk.referenced_object_id) AS referenced_table, COL_NAME(fkc.parent_object_id, fkc.parent_column_id) AS column_name, COL_NAME(fkc.referenced_object_id, fkc.referenced_column_id) AS referenced_column FROM sys.foreign_keys fk INNER JOIN sys.foreign_key_columns fkc ON fkc.constraint_object_id = fk.object_id"
        Public ReadOnly FixedRoles As String() = {"public", "db_owner", "db_accessadmin", "db_securityadmin", "db_ddladmin", "db_backupoperator", "db_datareader", "db_datawriter", "db_denydatareader", "db_denydatawriter"}
    End Module

    Public MustInherit Class NamedSmoObject
        Public Property Name As String

        Friend Shared Function Q(name_ As String) As String
            Return "[" & name_.Replace("]", "]]") & "]"
        End Function

        Friend Shared Function Lit(text_ As String) As String
            Return "N'" & text_.Replace("'", "''") & "'"
        End Function

        Friend Shared Function Same(value_ As Object, name_ As String) As Boolean
            Return String.Equals(value_.ToString(), name_, StringComparison.OrdinalIgnoreCase)
        End Function

        Friend Shared Function N(value_ As Object) As Long
            If value_ Is Nothing OrElse IsDBNull(value_) Then Return 0
            Return CLng(value_)
        End Function
    End Class

    ''' <summary>
    ''' Items by name (case-insensitive, Nothing when absent) or position; loaded on first use and
    ''' again after Refresh. Lookups by name with retry_ re-read once on a miss.
    ''' </summary>
    Public Class SmoCollection(Of T As NamedSmoObject)
        Implements IEnumerable

        Private m_items As List(Of T)
        Private ReadOnly m_load As Func(Of List(Of T))
        Private ReadOnly m_retry As Boolean

        Friend Sub New(load_ As Func(Of List(Of T)), Optional retry_ As Boolean = False)
            m_load = load_
            m_retry = retry_
        End Sub

        Friend ReadOnly Property Items As List(Of T)
            Get
                If m_items Is Nothing Then m_items = If(m_load Is Nothing, New List(Of T), m_load())
                Return m_items
            End Get
        End Property

        Default Public ReadOnly Property Item(name_ As String) As T
            Get
                Dim l_loaded As Boolean = m_items IsNot Nothing
                Dim l_item As T = Find(name_)
                If l_item Is Nothing AndAlso m_retry AndAlso l_loaded Then
                    Refresh()
                    l_item = Find(name_)
                End If
                Return l_item
            End Get
        End Property

        Default Public ReadOnly Property Item(index_ As Integer) As T
            Get
                Return Items(index_)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Public Function Contains(name_ As String) As Boolean
            Return Item(name_) IsNot Nothing
        End Function

        Public Sub Add(item_ As T)
            Items.Add(item_)
        End Sub

        Public Sub Refresh()
            m_items = Nothing
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.ToArray().GetEnumerator()
        End Function

        Private Function Find(name_ As String) As T
            Return Items.Find(Function(o) String.Equals(o.Name, name_, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    Public Class Server
        Inherits NamedSmoObject

        Public ReadOnly Property ConnectionContext As New ServerConnection
        Public ReadOnly Property Databases As SmoCollection(Of Database)
        Public ReadOnly Property Logins As SmoCollection(Of Login)

        Public Sub New(name_ As String)
            Name = name_
            ' Holds only the database the connection is currently using, named after it, unlike
            ' SMO, whose Server.Databases lists every database on the instance.
            Databases = New SmoCollection(Of Database)(Function() New List(Of Database) From {New Database(Me, ConnectionContext.SqlConnectionObject.Database)})
            ' Reads sys.sql_logins, so only SQL Server authentication logins are listed, whereas
            ' SMO's Server.Logins also holds Windows logins and groups.
            Logins = New SmoCollection(Of Login)(Function() Rows(Catalog.Logins).Select(Function(r) New Login(Me, r(0).ToString())).ToList(), True)
        End Sub

        Friend Function Rows(sql_ As String) As List(Of Object())
            Return ConnectionContext.Rows(sql_)
        End Function

        ''' <summary>
        ''' Runs one statement; a failure comes wrapped twice, as SMO does.
        ''' </summary>
        Friend Sub Execute(sql_ As String, action_ As String, target_ As String)
            Try
                ConnectionContext.Run(sql_)
            Catch ex As Exception
                Throw New Exception(action_ & " failed for " & target_ & ". ", New Exception("An exception occurred while executing a Transact-SQL statement or batch.", ex))
            End Try
        End Sub
    End Class

    Public Class Database
        Inherits NamedSmoObject

        Friend ReadOnly Parent As Server
        Public ReadOnly Property Tables As SmoCollection(Of Table)
        Public ReadOnly Property Views As SmoCollection(Of View)
        Public ReadOnly Property Roles As SmoCollection(Of DatabaseRole)

        Friend Sub New(server_ As Server, name_ As String)
            Parent = server_
            Name = name_
            Tables = New SmoCollection(Of Table)(Function() Parent.Rows(Catalog.Tables).Select(Function(r) New Table(Me, r(0).ToString(), True)).ToList(), True)
            Views = New SmoCollection(Of View)(Function() Parent.Rows(Catalog.Views).Select(Function(r) New View(Me, r(0).ToString())).ToList(), True)
            ' Roles are the fixed role names merged, without regard to case, with every role that
            ' has at least one member; a user-defined role with no members is missing here, unlike
            ' SMO, which lists every database role.
            Roles = New SmoCollection(Of DatabaseRole)(Function() FixedRoles.Union(Parent.Rows(Catalog.RoleMembers).Select(Function(r) r(0).ToString()), StringComparer.OrdinalIgnoreCase).Select(Function(n_) New DatabaseRole(Me, n_)).ToList(), True)
        End Sub
    End Class

    Public Class View
        Inherits NamedSmoObject

        Friend ReadOnly Parent As Database
        Public Property TextHeader As String
        Public Property TextBody As String

        Public Sub New(database_ As Database, name_ As String)
            Parent = database_
            Name = name_
        End Sub

        Private ReadOnly Property Target As String
            Get
                Return "View 'dbo." & Name & "'"
            End Get
        End Property

        Public Sub Create()
            Parent.Parent.Execute(TextHeader & vbNewLine & TextBody, "Create", Target)
            Parent.Views.Refresh()
        End Sub

        Public Sub Alter()
            Parent.Parent.Execute(TextHeader & vbNewLine & TextBody, "Alter", Target)
        End Sub

        Public Sub Drop()
            Parent.Parent.Execute("DROP VIEW [dbo]." & Q(Name), "Drop", Target)
            Parent.Views.Refresh()
        End Sub

        Public Sub Grant(permissions_ As ObjectPermissionSet, grantee_ As String)
            Parent.Parent.Execute("GRANT " & permissions_.Sql & " ON [dbo]." & Q(Name) & " TO " & Q(grantee_), "Grant", Target)
        End Sub
    End Class

    Public Enum LoginType
        SqlLogin = 2
    End Enum

    Public Class Login
        Inherits NamedSmoObject

        Friend ReadOnly Parent As Server
        Public Property LoginType As LoginType
        Public Property PasswordPolicyEnforced As Boolean = True

        Public Sub New(server_ As Server, name_ As String)
            Parent = server_
            Name = name_
        End Sub

        Public Sub Create(password_ As String)
            Parent.Execute("CREATE LOGIN " & Q(Name) & " WITH PASSWORD = " & Lit(password_) & If(PasswordPolicyEnforced, "", ", CHECK_POLICY = OFF"), "Create", "Login '" & Name & "'")
            Parent.Logins.Refresh()
        End Sub

        Public Sub ChangePassword(password_ As String)
            Parent.Execute("ALTER LOGIN " & Q(Name) & " WITH PASSWORD = " & Lit(password_), "Change password", "Login '" & Name & "'")
        End Sub

        ''' <summary>
        ''' Nothing is pending here: ChangePassword is sent at once.
        ''' </summary>
        Public Sub Alter()
        End Sub
    End Class

    Public Class DatabaseRole
        Inherits NamedSmoObject

        Friend ReadOnly Parent As Database

        Friend Sub New(database_ As Database, name_ As String)
            Parent = database_
            Name = name_
        End Sub

        Public Function EnumMembers() As StringCollection
            Dim l_members As New StringCollection
            For Each r As Object() In Parent.Parent.Rows(Catalog.RoleMembers)
                If Same(r(0), Name) Then l_members.Add(r(1).ToString())
            Next
            Return l_members
        End Function

        Public Sub AddMember(name_ As String)
            Parent.Parent.Execute("ALTER ROLE " & Q(Name) & " ADD MEMBER " & Q(name_), "Add member", "DatabaseRole '" & Name & "'")
        End Sub

        Public Sub DropMember(name_ As String)
            Parent.Parent.Execute("ALTER ROLE " & Q(Name) & " DROP MEMBER " & Q(name_), "Drop member", "DatabaseRole '" & Name & "'")
        End Sub
    End Class

    ''' <summary>
    ''' Carries only a name, with no Create, Drop or Parent, unlike SMO's ApplicationRole.
    ''' </summary>
    Public Class ApplicationRole
        Inherits NamedSmoObject
    End Class

    Public Class ObjectPermission
        Friend ReadOnly Sql As String

        Private Sub New(sql_ As String)
            Sql = sql_
        End Sub

        Public Shared ReadOnly [Select] As New ObjectPermission("SELECT")
        Public Shared ReadOnly Insert As New ObjectPermission("INSERT")
        Public Shared ReadOnly Update As New ObjectPermission("UPDATE")
        Public Shared ReadOnly Delete As New ObjectPermission("DELETE")
        Public Shared ReadOnly ViewDefinition As New ObjectPermission("VIEW DEFINITION")
    End Class

    Public Class ObjectPermissionSet
        Private ReadOnly m_permissions As New List(Of String)

        Public Sub Add(permission_ As ObjectPermission)
            m_permissions.Add(permission_.Sql)
        End Sub

        Friend ReadOnly Property Sql As String
            Get
                Return String.Join(", ", {"SELECT", "INSERT", "UPDATE", "DELETE", "VIEW DEFINITION"}.Where(Function(p) m_permissions.Contains(p)))
            End Get
        End Property
    End Class

End Namespace
