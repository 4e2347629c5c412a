Imports TxnFlow.Data

Partial Public NotInheritable Class AuthService

    ''' <summary>
    ''' Creates an organization run by the given administrator and returns its new id, recording the
    ''' caller as created_by and starting it with max_teams 0 and no expiry. The administrator is
    ''' then logged and added as a member on the same connection.
    ''' </summary>
    Public Async Function CreateOrganizationAsync(callerUserId As Long, name As String, adminUserId As Long) As Task(Of Long)
        ' Super administrators skip the permission lookup; anyone else needs the "org_create"
        ' functional permission.
        If Not Await IsSuperAdminAsync(callerUserId) AndAlso Not Await HasFunctionalPermissionAsync(callerUserId, "org_create") Then
            Throw New AuthException("只有超级管理员或组织创建团队可以创建组织。")
        End If
        ' A null name becomes empty and surrounding spaces are dropped, so "  Sales " is stored as
        ' "Sales" and an all-space name is refused by the next check.
        name = If(name, "").Trim()
        If name.Length = 0 Then Throw New AuthException("组织名称不能为空。")
        Using conn = Await OpenAsync()
            Using cmd = New MySqlCommand("SELECT is_admin, is_active FROM users WHERE id = @id", conn, Nothing)
                cmd.Parameters.AddWithValue("@id", adminUserId)
                Using reader = Await cmd.ExecuteReaderAsync()
                    If Not Await reader.ReadAsync() Then Throw New AuthException("管理员账号不存在。")
                    ' The chosen administrator must have is_admin = 1 and is_active = 1; any other
                    ' value is refused.
                    If Convert.ToInt32(reader.GetValue(0)) <> 1 Then Throw New AuthException("该账号不是管理员。")
                    If Convert.ToInt32(reader.GetValue(1)) <> 1 Then Throw New AuthException("该账号已停用。")
                End Using
            End Using
            ' The Catch covers the insert and both follow-up writes, so a duplicate-key error from
            ' any of them becomes the same message.
            Try
                Using cmd = New MySqlCommand("INSERT INTO organizations (name, admin_user_id, created_by, max_teams, expires_at) VALUES (@name, @admin, @creator, 0, NULL)", conn, Nothing)
                    cmd.Parameters.AddWithValue("@name", name)
                    cmd.Parameters.AddWithValue("@admin", adminUserId)
                    cmd.Parameters.AddWithValue("@creator", callerUserId)
                    Await cmd.ExecuteNonQueryAsync()
                    ' Read the new id right after the insert, before other commands run on this
                    ' connection.
                    Dim orgId As Long = cmd.LastInsertedId
                    ' Both helpers take the open connection, so the log and membership use the id
                    ' just read.
                    Await WriteOrgLogAsync(conn, orgId, Nothing, callerUserId, "org_create", $"创建组织：{name}", Nothing)
                    Await EnsureOrgMemberAsync(conn, orgId, adminUserId, callerUserId, "创建组织时自动加入")
                    Return orgId
                End Using
            Catch ex As MySqlException When ex.Number = 1062
                ' Error 1062 is MySQL's duplicate-entry code, and it does not say which key
                ' collided, so one message covers both the name and the administrator.
                Throw New AuthException("组织名称已存在，或该管理员已有组织。")
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Grants or revokes is_admin for the user whose username matches exactly. Only super admins
    ''' may call it, and nothing is logged.
    ''' </summary>
    Public Async Function SetAdminPermissionByUsernameAsync(superUserId As Long, username As String, isAdmin As Boolean) As Task
        Await EnsureSuperAdminAsync(superUserId)
        ' A null or blank username falls through to the "user not found" error.
        username = If(username, "").Trim()
        Using conn = Await OpenAsync()
            Using cmd = New MySqlCommand("SELECT id, is_super_admin FROM users WHERE username = @name", conn, Nothing)
                cmd.Parameters.AddWithValue("@name", username)
                Using reader = Await cmd.ExecuteReaderAsync()
                    If Not Await reader.ReadAsync() Then Throw New AuthException("用户不存在。")
                    Dim targetId As Long = Convert.ToInt64(reader.GetValue(0))
                    ' Super administrator rows are never changed here, whether granting or
                    ' revoking.
                    If Convert.ToInt32(reader.GetValue(1)) = 1 Then Throw New AuthException("不能修改超级管理员权限。")
                    ' Only revoking is blocked while the user still administers an organization
                    ' that is not soft-deleted.
                    If Not isAdmin Then
                        ' A user whose only organizations are soft-deleted can still be revoked,
                        ' because those rows are filtered out of the count.
                        Using countCmd = New MySqlCommand("SELECT COUNT(*) FROM organizations WHERE admin_user_id = @id AND deleted_at IS NULL", conn, Nothing)
                            countCmd.Parameters.AddWithValue("@id", targetId)
                            If Convert.ToInt32(Await countCmd.ExecuteScalarAsync()) > 0 Then Throw New AuthException("该用户是组织管理员，请先移交组织。")
                        End Using
                    End If
                    ' The flag is sent as 1 or 0. Granting skips the organization check, and
                    ' setting a value the user already has still runs the update.
                    Using updateCmd = New MySqlCommand("UPDATE users SET is_admin = @admin WHERE id = @id", conn, Nothing)
                        updateCmd.Parameters.AddWithValue("@admin", If(isAdmin, 1, 0))
                        updateCmd.Parameters.AddWithValue("@id", targetId)
                        Await updateCmd.ExecuteNonQueryAsync()
                    End Using
                End Using
            End Using
        End Using
    End Function

End Class
