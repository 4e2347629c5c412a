' Adds AuthService members that update a team_requests row and read organization listings and
' their admins from MySQL. MarkRequestAsync runs on the caller's connection and transaction, so
' its update commits or rolls back with the caller's other statements. The two list methods each
' open their own connection through OpenAsync and return new lists in id order.
' ListOrganizationsAsync checks the caller's rights before querying, while ListOrgAdminsAsync does
' no check of its own.
Option Strict On
Option Explicit On

Imports System.Security.Cryptography
Imports TxnFlow.Data

Partial Public NotInheritable Class AuthService

    ''' <summary>
    ''' Sets the status and responder, and stamps responded_at with the database's NOW() rather than
    ''' the application clock. An id that matches no row changes nothing and raises no error.
    ''' </summary>
    Private Async Function MarkRequestAsync(conn As MySqlConnection, tx As MySqlTransaction, _
                                     requestId As Long, status As String, 
                                     responderId As Long) As Task
        Using cmd As New MySqlCommand(
            "UPDATE team_requests SET " &
            "status = @status, responded_by = @responder, " &
            "responded_at = NOW() WHERE id = @id", conn, tx)
            cmd.Parameters.AddWithValue("@status", status)
            cmd.Parameters.AddWithValue("@responder", responderId)
            cmd.Parameters.AddWithValue("@id", requestId)
            Await cmd.ExecuteNonQueryAsync()
        End Using
    End Function

    Public Async Function ListOrganizationsAsync(callerUserId As Long) _
                As Task(Of List(Of OrganizationInfo))
        ' OrElse short-circuits, so a super admin skips both permission lookups, and org_create is
        ' looked up only when org_lifecycle is absent.
        Dim isSuper = Await IsSuperAdminAsync(callerUserId)
        Dim canView = isSuper OrElse
                      Await HasFunctionalPermissionAsync(callerUserId, "org_lifecycle") OrElse
                      Await HasFunctionalPermissionAsync(callerUserId, "org_create")
        ' The rights check throws before any connection is opened.
        If Not canView Then Throw New AuthException(
            "只有系统管理组织的组织功能团队可以查看全部组织。")

        Dim result As New List(Of OrganizationInfo)
        ' team_count ignores soft-deleted teams, but organizations with deleted_at set are still
        ' listed. The inner JOIN drops any organization whose admin_user_id has no users row.
        Const sql = "SELECT o.id, o.name, o.admin_user_id, " &
                    "u.display_name AS admin_name, o.created_by, " &
                    "o.created_at, o.expires_at, o.max_teams, o.deleted_at, " &
                    "(SELECT COUNT(*) FROM teams t WHERE t.org_id = o.id " &
                    "AND t.deleted_at IS NULL) AS team_count, o.is_system " &
                    "FROM organizations o " &
                    "JOIN users u ON u.id = o.admin_user_id " &
                    "ORDER BY o.id"

        Using conn = Await OpenAsync(), cmd As New MySqlCommand(sql, conn),
              reader = Await cmd.ExecuteReaderAsync()
            While Await reader.ReadAsync()
                ' Columns 0 to 9 are read by position and must keep the SELECT order. NULL expiry
                ' or deletion becomes Nothing, and IsSystem is True only for the value 1.
                result.Add(New OrganizationInfo With {
                    .Id = Convert.ToInt64(reader.GetValue(0)),
                    .Name = Convert.ToString(reader.GetValue(1)),
                    .AdminUserId = Convert.ToInt64(reader.GetValue(2)),
                    .AdminName = Convert.ToString(reader.GetValue(3)),
                    .CreatedBy = Convert.ToInt64(reader.GetValue(4)),
                    .CreatedAt = Convert.ToDateTime(reader.GetValue(5)),
                    .ExpiresAt = If(reader.IsDBNull(6), CType(Nothing, Date?), Convert.ToDateTime(reader.GetValue(6))),
                    .MaxTeams = Convert.ToInt32(reader.GetValue(7)),
                    .DeletedAt = If(reader.IsDBNull(8), CType(Nothing, Date?), Convert.ToDateTime(reader.GetValue(8))),
                    .TeamCount = Convert.ToInt32(reader.GetValue(9)),
                    .IsSystem = Convert.ToInt32(reader.GetValue(reader.GetOrdinal("is_system"))) = 1
                })
            End While
        End Using
        Return result
    End Function

    Public Async Function ListOrgAdminsAsync(orgId As Long) _
                As Task(Of List(Of UserInfo))
        Dim result As New List(Of UserInfo)
        ' Admins are the organization's admin_user_id plus its org_admins rows. A user who is both
        ' appears once, because this is one filter over users.
        Const sql = "SELECT u.id, u.username, u.display_name " &
                    "FROM users u WHERE " &
                    "u.id = (SELECT admin_user_id FROM organizations WHERE id = @org) " &
                    "OR u.id IN (SELECT user_id FROM org_admins WHERE org_id = @org) " &
                    "ORDER BY u.id"

        Using conn = Await OpenAsync(), cmd As New MySqlCommand(sql, conn)
            ' The single @org parameter feeds both subqueries.
            cmd.Parameters.AddWithValue("@org", orgId)
            Using reader = Await cmd.ExecuteReaderAsync()
                While Await reader.ReadAsync()
                    result.Add(New UserInfo With {
                        .Id = Convert.ToInt64(reader.GetValue(0)),
                        .Username = Convert.ToString(reader.GetValue(1)),
                        .DisplayName = Convert.ToString(reader.GetValue(2))
                    })
                End While
            End Using
        End Using
        ' Returns an empty list when the organization is unknown or has no admins.
        Return result
    End Function

End Class
