' Answers permission questions about a user by counting matching rows in the team, organization
' and admin tables, and lists an organization's roles with how many members each has. Each method
' opens its own connection through OpenAsync and runs one parameterized query. The command, reader
' and connection are released by Using blocks. The boolean checks turn a COUNT(*) into True when
' it is above zero.
Option Strict On
Option Explicit On

Imports System.Security.Cryptography
Imports TxnFlow.Data

Partial Public NotInheritable Class AuthService
#Region "Functional Permissions"

    ''' <summary>
    ''' A single membership in any matching team whose deleted_at is empty is enough. Teams that
    ''' have been soft-deleted are left out of the count.
    ''' </summary>
    Public Async Function HasFunctionalPermissionAsync(userId As Long, functionType As String) As Task(Of Boolean)
        Using conn = Await OpenAsync()
            Using cmd As New MySqlCommand(
                "SELECT COUNT(*) FROM team_members m " &
                "JOIN teams t ON t.id = m.team_id " &
                "WHERE m.user_id = @user AND t.function_type = @type " &
                "AND t.deleted_at IS NULL", conn, Nothing)
                cmd.Parameters.AddWithValue("@user", userId)
                cmd.Parameters.AddWithValue("@type", functionType)
                ' COUNT(*) comes back as a number, so two matching teams give 2 and True, while
                ' none gives 0 and False.
                Return Convert.ToInt32(Await cmd.ExecuteScalarAsync()) > 0
            End Using
        End Using
    End Function

    ' Returns True if user is a member of any team in the TxnFlow System Organization
    Private Async Function IsSystemOrgMemberAsync(userId As Long) As Task(Of Boolean)
        ' Here only the organization's deleted_at is checked, not the team's. The is_system flag
        ' alone marks which organization counts.
        Using conn = Await OpenAsync()
            Using cmd As New MySqlCommand(
                "SELECT COUNT(*) FROM team_members m " &
                "JOIN teams t ON t.id = m.team_id " &
                "JOIN organizations o ON o.id = t.org_id " &
                "WHERE m.user_id = @user AND o.is_system = 1 " &
                "AND o.deleted_at IS NULL", conn, Nothing)
                cmd.Parameters.AddWithValue("@user", userId)
                Return Convert.ToInt32(Await cmd.ExecuteScalarAsync()) > 0
            End Using
        End Using
    End Function

    ' Returns True if user is an admin of the given org
    Private Async Function IsOrgAdminAsync(userId As Long, orgId As Long) As Task(Of Boolean)
        Using conn = Await OpenAsync()
            ' A user counts as admin when named in admin_user_id or listed in org_admins. Because
            ' rows come only from organizations, extra org_admins entries do not raise the count.
            ' An unknown org id gives 0 and False.
            Using cmd As New MySqlCommand(
                "SELECT COUNT(*) FROM organizations o " &
                "WHERE o.id = @org AND (o.admin_user_id = @user " &
                "OR EXISTS (SELECT 1 FROM org_admins a " &
                "WHERE a.org_id = o.id AND a.user_id = @user))", conn, Nothing)
                cmd.Parameters.AddWithValue("@org", orgId)
                cmd.Parameters.AddWithValue("@user", userId)
                Return Convert.ToInt32(Await cmd.ExecuteScalarAsync()) > 0
            End Using
        End Using
    End Function


    ' ─────────────────────────────────────────────────────────────────────────
    '  Org Role helpers
    ' ─────────────────────────────────────────────────────────────────────────
    Public Async Function ListOrgRolesAsync(orgId As Long) As Task(Of List(Of OrgRoleInfo))
        ' An organization with no roles yields an empty list, not Nothing.
        Dim list As New List(Of OrgRoleInfo)
        Using conn = Await OpenAsync()
            ' The correlated subquery gives a role with no members a count of 0 instead of
            ' dropping it, as an inner join would. Roles come back sorted by name.
            Using cmd As New MySqlCommand(
                "SELECT r.id, r.org_id, r.name, " &
                "(SELECT COUNT(*) FROM org_role_members m WHERE m.role_id = r.id) " &
                "FROM org_roles r WHERE r.org_id = @org ORDER BY r.name", conn, Nothing)
                cmd.Parameters.AddWithValue("@org", orgId)
                Using dr = Await cmd.ExecuteReaderAsync()
                    Do While Await dr.ReadAsync()
                        ' The indexes 0 to 3 follow the SELECT column order, so reordering the
                        ' columns breaks this mapping.
                        list.Add(New OrgRoleInfo() With {
                            .Id = Convert.ToInt64(dr.GetValue(0)),
                            .OrgId = Convert.ToInt64(dr.GetValue(1)),
                            .Name = Convert.ToString(dr.GetValue(2)),
                            .MemberCount = Convert.ToInt32(dr.GetValue(3))
                        })
                    Loop
                End Using
            End Using
        End Using
        Return list
    End Function

#End Region

End Class
