' Lets an approval processor list pending admin applications and approve or reject one, and lists
' a user's roles across all orgs. Both review methods first call EnsureApprovalProcessorAsync with
' the reviewer's id, then do all their work on one connection from OpenAsync, passing Nothing as
' the transaction. Reviewing reads the pending application's user, changes its status only while
' it is still pending, adds one org-creation quota on approval, and then writes a log entry.
Imports System.Net.Http
Imports System.Net.WebSockets
Imports System.Security.Cryptography
Imports System.Text.Json
Imports TxnFlow.Data

Partial Public NotInheritable Class AuthService

#Region "AdminApplication"

    ''' <summary>
    ''' 超管查看待审批的管理员申请列表。
    ''' </summary>
    Public Async Function ListAdminApplicationsAsync(reviewerUserId As Long) As Task(Of List(Of AdminApplicationInfo))
        ' The reviewer check runs before any connection is opened.
        Await EnsureApprovalProcessorAsync(reviewerUserId)
        Dim list As New List(Of AdminApplicationInfo)
        Using conn = Await OpenAsync()
            ' Only pending applications are returned, oldest first. The inner JOIN leaves out any
            ' application whose user row is missing.
            Using cmd As New MySqlCommand("SELECT a.id, a.user_id, u.username, u.display_name, a.reason, a.status, a.created_at FROM admin_applications a JOIN users u ON u.id = a.user_id WHERE a.status = 'pending' ORDER BY a.created_at", conn, Nothing)
                Using reader = Await cmd.ExecuteReaderAsync()
                    While Await reader.ReadAsync()
                        list.Add(New AdminApplicationInfo With {
                            .Id = Convert.ToInt64(reader.GetValue(0)),
                            .UserId = Convert.ToInt64(reader.GetValue(1)),
                            .Username = Convert.ToString(reader.GetValue(2)),
                            .DisplayName = Convert.ToString(reader.GetValue(3)),
                            .Reason = If(reader.IsDBNull(4), "", Convert.ToString(reader.GetValue(4))),
                            .Status = Convert.ToString(reader.GetValue(5)),
                            .CreatedAt = Convert.ToDateTime(reader.GetValue(6))
                        })
                    End While
                End Using
            End Using
        End Using
        ' The list is empty when nothing is pending.
        Return list
    End Function

    ''' <summary>
    ''' 超管审批管理员申请。
    ''' </summary>
    Public Async Function ReviewAdminApplicationAsync(reviewerUserId As Long, applicationId As Long, approve As Boolean) As Task
        Await EnsureApprovalProcessorAsync(reviewerUserId)
        Using conn = Await OpenAsync()
            Dim userId As Long
            ' The applicant's user_id is read first because the quota grant below needs it. A
            ' missing or already-reviewed application fails here with the same message as the
            ' update.
            Using cmd As New MySqlCommand("SELECT user_id FROM admin_applications WHERE id = @id AND status = 'pending'", conn, Nothing)
                cmd.Parameters.AddWithValue("@id", applicationId)
                Dim val = Await cmd.ExecuteScalarAsync()
                If val Is Nothing OrElse val Is DBNull.Value Then
                    Throw New AuthException("申请不存在或已处理。")
                End If
                userId = Convert.ToInt64(val)
            End Using
            ' The UPDATE repeats the status = 'pending' guard. If another review finishes between
            ' the SELECT and this UPDATE, zero rows change, the exception is thrown, and the quota
            ' grant below is skipped.
            Using cmd As New MySqlCommand("UPDATE admin_applications SET status = @status, reviewed_by = @super, reviewed_at = NOW() WHERE id = @id AND status = 'pending'", conn, Nothing)
                cmd.Parameters.AddWithValue("@status", If(approve, "approved", "rejected"))
                cmd.Parameters.AddWithValue("@super", reviewerUserId)
                cmd.Parameters.AddWithValue("@id", applicationId)
                If Await cmd.ExecuteNonQueryAsync() = 0 Then Throw New AuthException("申请不存在或已处理。")
            End Using
            If approve Then
                ' Approval raises the applicant's quota by one, so a quota of 0 becomes 1. A
                ' rejection leaves the quota unchanged.
                Using cmd As New MySqlCommand("UPDATE users SET org_create_quota = org_create_quota + 1 WHERE id = @id", conn, Nothing)
                    cmd.Parameters.AddWithValue("@id", userId)
                    Await cmd.ExecuteNonQueryAsync()
                End Using
            End If
            ' Both org arguments are Nothing, so the entry is not tied to an org. The message text
            ' tells approval from rejection.
            Await WriteOrgLogAsync(conn, Nothing, Nothing, reviewerUserId, "system_event",
                                   If(approve, "创建组织申请审批：批准", "创建组织申请审批：拒绝"), Nothing)
        End Using
    End Function

    ''' <summary>
    ''' 列出用户的全部角色（全局）。
    ''' </summary>
    Public Async Function ListMyRolesAsync(userId As Long) As Task(Of List(Of OrgRoleInfo))
        Dim list As New List(Of OrgRoleInfo)
        Using conn = Await OpenAsync()
            ' The correlated subquery counts every member of each role, not just this user, so
            ' MemberCount is the role's total size.
            Using cmd As New MySqlCommand("SELECT r.id, r.org_id, r.name, (SELECT COUNT(*) FROM org_role_members x WHERE x.role_id = r.id) FROM org_roles r JOIN org_role_members m ON m.role_id = r.id WHERE m.user_id = @user ORDER BY r.name", conn, Nothing)
                cmd.Parameters.AddWithValue("@user", userId)
                Using reader = Await cmd.ExecuteReaderAsync()
                    While Await reader.ReadAsync()
                        list.Add(New OrgRoleInfo With {
                            .Id = Convert.ToInt64(reader.GetValue(0)),
                            .OrgId = Convert.ToInt64(reader.GetValue(1)),
                            .Name = Convert.ToString(reader.GetValue(2)),
                            .MemberCount = Convert.ToInt32(reader.GetValue(3))
                        })
                    End While
                End Using
            End Using
        End Using
        ' The list is empty when the user belongs to no role.
        Return list
    End Function

#End Region

End Class
