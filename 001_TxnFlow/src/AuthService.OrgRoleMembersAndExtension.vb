' Organization administration on AuthService: adding a user to an org role, finding a role id by
' name within an org, and filing an organization extension request. Each method opens its own
' connection through OpenAsync. The mutating methods run every permission and existence check
' first, throwing AuthException with a user-facing message on the first failure, and only then
' write. After writing they record an org log entry on the same connection. An extension request
' also emits a system team event keyed by the new request's id.
Imports System.Security.Cryptography
Imports TxnFlow.Data

Partial Public NotInheritable Class AuthService

    Public Async Function AddOrgRoleMemberAsync(callerUserId As Long, roleId As Long, userId As Long) As Task
        Using conn = Await OpenAsync()
            ' Get org_id for the role.
            Dim orgId As Long
            ' The role is looked up first because permission is judged against the org that owns
            ' the role; an unknown role id throws before any permission check.
            Using rcmd As New MySqlCommand("SELECT org_id FROM org_roles WHERE id = @id", conn)
                rcmd.Parameters.AddWithValue("@id", roleId)
                Dim v = Await rcmd.ExecuteScalarAsync()
                If v Is Nothing OrElse v Is DBNull.Value Then Throw New AuthException("角色不存在。")
                orgId = Convert.ToInt64(v)
            End Using
            ' Because the org comes from the role itself, a caller who administers one org cannot
            ' add members to another org's roles.
            If Not Await IsOrgAdminAsync(callerUserId, orgId) Then
                Throw New AuthException("没有权限。")
            End If
            ' INSERT IGNORE keeps a repeated add of the same pair from raising a duplicate-key
            ' error. The log entry below is still written on every call.
            Using cmd As New MySqlCommand("INSERT IGNORE INTO org_role_members (role_id, user_id) VALUES (@role, @user)", conn)
                cmd.Parameters.AddWithValue("@role", roleId)
                cmd.Parameters.AddWithValue("@user", userId)
                Await cmd.ExecuteNonQueryAsync()
            End Using
            Await WriteOrgLogAsync(conn, orgId, Nothing, callerUserId, "org_role_member", $"角色成员：{userId}", Nothing)
        End Using
    End Function

    Public Async Function ResolveOrgRoleIdAsync(orgId As Long, name As String) As Task(Of Long)
        ' A null name is treated as empty, and surrounding spaces are trimmed, so " admin " looks
        ' up "admin".
        name = If(name, "").Trim()
        Using conn = Await OpenAsync()
            Using cmd As New MySqlCommand("SELECT id FROM org_roles WHERE org_id = @org AND name = @name", conn)
                cmd.Parameters.AddWithValue("@org", orgId)
                cmd.Parameters.AddWithValue("@name", name)
                Dim v = Await cmd.ExecuteScalarAsync()
                If v Is Nothing OrElse v Is DBNull.Value Then Throw New AuthException("角色不存在。")
                Return Convert.ToInt64(v)
            End Using
        End Using
    End Function

    Public Async Function ApplyOrganizationExtensionAsync(adminUserId As Long, orgId As Long, days As Integer,
                                                          reason As String,
                                                          Optional assignRoleId As Long? = Nothing,
                                                          Optional notifyUserId As Long? = Nothing) As Task
        Dim session = Await GetSessionAsync(adminUserId)
        ' The session must exist, be writable and carry the admin flag; this is checked before any
        ' connection is opened.
        If session Is Nothing OrElse session.IsReadOnly OrElse Not session.IsAdmin Then
            Throw New AuthException("没有申请权限。")
        End If
        ' Both bounds are inclusive: 1 and 3650 pass, while 0 and 3651 are rejected.
        If days < 1 OrElse days > 3650 Then Throw New AuthException("延期天数应在 1 到 3650 之间。")
        Using conn = Await OpenAsync()
            ' Group admin check (master admin or org admin).
            Using cmd As New MySqlCommand("SELECT COUNT(*) FROM organizations o WHERE o.id = @id AND (o.admin_user_id = @admin OR EXISTS (SELECT 1 FROM org_admins a WHERE a.org_id = o.id AND a.user_id = @admin)) AND o.deleted_at IS NULL", conn)
                cmd.Parameters.AddWithValue("@id", orgId)
                cmd.Parameters.AddWithValue("@admin", adminUserId)
                ' A count of zero covers three cases: a missing org, a soft-deleted org, or a
                ' caller who is neither the org's admin_user_id nor listed in org_admins.
                If Convert.ToInt32(Await cmd.ExecuteScalarAsync()) = 0 Then
                    Throw New AuthException("不是本组织管理员。")
                End If
            End Using
            ' An optional role is accepted only if it belongs to the same org, so a request cannot
            ' carry another org's role.
            If assignRoleId.HasValue Then
                Using cmd As New MySqlCommand("SELECT COUNT(*) FROM org_roles WHERE id = @role AND org_id = @org", conn)
                    cmd.Parameters.AddWithValue("@role", assignRoleId.Value)
                    cmd.Parameters.AddWithValue("@org", orgId)
                    If Convert.ToInt32(Await cmd.ExecuteScalarAsync()) = 0 Then
                        Throw New AuthException("角色不属于本组织。")
                    End If
                End Using
            End If
            If notifyUserId.HasValue Then
                Using cmd As New MySqlCommand("SELECT COUNT(*) FROM users WHERE id = @user AND is_active = 1", conn)
                    cmd.Parameters.AddWithValue("@user", notifyUserId.Value)
                    If Convert.ToInt32(Await cmd.ExecuteScalarAsync()) = 0 Then
                        Throw New AuthException("通知用户不存在。")
                    End If
                End Using
            End If
            ' An org may have only one pending request; a second application is refused until the
            ' first leaves the pending status.
            Using cmd As New MySqlCommand("SELECT COUNT(*) FROM org_extension_requests WHERE org_id = @id AND status = 'pending'", conn)
                cmd.Parameters.AddWithValue("@id", orgId)
                If Convert.ToInt32(Await cmd.ExecuteScalarAsync()) > 0 Then
                    Throw New AuthException("已有待审批的延期申请。")
                End If
            End Using
            Dim reqId As Long
            Using cmd As New MySqlCommand("INSERT INTO org_extension_requests (org_id, requested_by, days, reason, assign_role_id, notify_user_id) VALUES (@org, @user, @days, @reason, @role, @notify)", conn)
                cmd.Parameters.AddWithValue("@org", orgId)
                cmd.Parameters.AddWithValue("@user", adminUserId)
                cmd.Parameters.AddWithValue("@days", days)
                cmd.Parameters.AddWithValue("@reason", If(reason, "").Trim())
                ' Absent optional ids are stored as SQL NULL. The cast to Object gives both
                ' branches of If a common type.
                cmd.Parameters.AddWithValue("@role", If(assignRoleId.HasValue, CType(assignRoleId.Value, Object), DBNull.Value))
                cmd.Parameters.AddWithValue("@notify", If(notifyUserId.HasValue, CType(notifyUserId.Value, Object), DBNull.Value))
                Await cmd.ExecuteNonQueryAsync()
                ' LastInsertedId is read from the same command right after the insert and becomes
                ' the reference id of the system team event.
                reqId = cmd.LastInsertedId
                Await WriteSystemTeamEventAsync(conn, "extension", "org_extension_apply", reqId, "组织延期申请",
                                                $"组织 {orgId} 延期 {days} 天", adminUserId)
            End Using
            Await WriteOrgLogAsync(conn, orgId, Nothing, adminUserId, "system_event", $"组织延期申请：{days} 天", Nothing)
        End Using
    End Function

End Class
