' Lets a super admin or an organization's creator grant and revoke organization admin rights. Both
' methods check the caller's session through GetSessionAsync, read the creator of the organization
' if it is not deleted, authorize the caller, change org_admins and then write an org log entry on
' the same connection. Adding also enforces two per-organization and per-user limits and sets
' users.is_admin; removing leaves that flag unchanged.
Imports TxnFlow.Data

Partial Public NotInheritable Class AuthService

    ''' <summary>管理员增加另一个管理员。调用者：super admin 或组织创建者。</summary>
    Public Async Function AddOrgAdminAsync(callerUserId As Long, orgId As Long, userId As Long) As Task
        ' A missing or read-only session is rejected before any database connection is opened.
        Dim caller = Await GetSessionAsync(callerUserId)
        If caller Is Nothing OrElse caller.IsReadOnly Then Throw New AuthException("当前账号不能操作。")
        Using conn = Await OpenAsync()
            Dim creatorId As Long
            Using cmd As New MySqlCommand("SELECT created_by FROM organizations WHERE id = @org AND deleted_at IS NULL", conn)
                cmd.Parameters.AddWithValue("@org", orgId)
                Dim creatorValue = Await cmd.ExecuteScalarAsync()
                ' Only rows with a null deleted_at are found, so a dissolved organization and an
                ' unknown id both end here.
                If creatorValue Is Nothing OrElse creatorValue Is DBNull.Value Then Throw New AuthException("组织不存在或已解散。")
                creatorId = Convert.ToInt64(creatorValue)
            End Using
            If Not caller.IsSuperAdmin AndAlso callerUserId <> creatorId Then Throw New AuthException("只有创建者可以设置组织管理员。")
            If userId = creatorId Then Throw New AuthException("创建者已经是最高权限。")
            Using cmd As New MySqlCommand("SELECT COUNT(*) FROM org_admins WHERE org_id = @org", conn)
                cmd.Parameters.AddWithValue("@org", orgId)
                ' The limit counts existing rows for this organization, so with two admins present
                ' any add fails, even re-adding one of them.
                If Convert.ToInt32(Await cmd.ExecuteScalarAsync()) >= 2 Then Throw New AuthException("组织最多设置 2 个管理员。")
            End Using
            ' Counts the user's admin rows in organizations whose admin_user_id is someone else.
            ' For example, a user listed in three organizations, one of which names them as
            ' admin_user_id, counts 2 and is rejected.
            Using cmd As New MySqlCommand("SELECT COUNT(*) FROM org_admins a JOIN organizations o ON o.id = a.org_id WHERE a.user_id = @user AND o.admin_user_id <> @user", conn)
                cmd.Parameters.AddWithValue("@user", userId)
                If Convert.ToInt32(Await cmd.ExecuteScalarAsync()) >= 2 Then Throw New AuthException("该用户已担任 2 个组织的管理员。")
            End Using
            ' INSERT IGNORE turns a row MySQL would reject, such as a duplicate key, into a silent
            ' no-op.
            Using cmd As New MySqlCommand("INSERT IGNORE INTO org_admins (org_id, user_id, granted_by) VALUES (@org, @user, @caller)", conn)
                cmd.Parameters.AddWithValue("@org", orgId)
                cmd.Parameters.AddWithValue("@user", userId)
                cmd.Parameters.AddWithValue("@caller", callerUserId)
                Await cmd.ExecuteNonQueryAsync()
            End Using
            ' The flag is set whether or not the insert added a row.
            Using cmd As New MySqlCommand("UPDATE users SET is_admin = 1 WHERE id = @id", conn)
                cmd.Parameters.AddWithValue("@id", userId)
                Await cmd.ExecuteNonQueryAsync()
            End Using
            Await WriteOrgLogAsync(conn, orgId, Nothing, callerUserId, "org_admin_add", $"设置组织管理员：{userId}", Nothing)
        End Using
    End Function

    ''' <summary>管理员移除另一个管理员（只删除 org_admins 记录，不动 users.is_admin）。</summary>
    Public Async Function RemoveOrgAdminAsync(callerUserId As Long, orgId As Long, userId As Long) As Task
        Dim caller = Await GetSessionAsync(callerUserId)
        If caller Is Nothing OrElse caller.IsReadOnly Then Throw New AuthException("当前账号不能操作。")
        Using conn = Await OpenAsync()
            Dim creatorId As Long
            Using cmd As New MySqlCommand("SELECT created_by FROM organizations WHERE id = @org AND deleted_at IS NULL", conn)
                cmd.Parameters.AddWithValue("@org", orgId)
                Dim creatorValue = Await cmd.ExecuteScalarAsync()
                If creatorValue Is Nothing OrElse creatorValue Is DBNull.Value Then Throw New AuthException("组织不存在。")
                creatorId = Convert.ToInt64(creatorValue)
            End Using
            If Not caller.IsSuperAdmin AndAlso callerUserId <> creatorId Then Throw New AuthException("只有创建者可以移除组织管理员。")
            ' Removing a user who is not an admin deletes zero rows but is still logged.
            Using cmd As New MySqlCommand("DELETE FROM org_admins WHERE org_id = @org AND user_id = @user", conn)
                cmd.Parameters.AddWithValue("@org", orgId)
                cmd.Parameters.AddWithValue("@user", userId)
                Await cmd.ExecuteNonQueryAsync()
            End Using
            Await WriteOrgLogAsync(conn, orgId, Nothing, callerUserId, "org_admin_remove", $"移除组织管理员：{userId}", Nothing)
        End Using
    End Function

End Class
