' Handles administrator actions for creating user accounts and for enabling or disabling them.
' Both methods first check the caller with EnsureAdminWritableAsync, then open a connection with
' OpenAsync and run parameterized MySQL commands on it. When a caller who is not a super admin
' creates a user, the new user is placed under that caller's organization and flagged team-only
' and org-managed. When a super admin creates a user, it gets neither flag and no home
' organization. Disabling an account also deletes all of that user's auth tokens.
Imports System.Text.Json
Imports TxnFlow.Data

Partial Public NotInheritable Class AuthService

    ' ── 创建用户（管理员） ────────────────────────────────
    Public Async Function CreateUserAsync(adminUserId As Long, username As String,
                                          displayName As String, password As String,
                                          isAdmin As Boolean) As Task(Of Long)
        Await EnsureAdminWritableAsync(adminUserId)
        ' Null inputs become empty strings and are trimmed before the length checks, so "  ab "
        ' fails the 3-character rule; the password is never trimmed and its raw length is checked.
        username = If(username, "").Trim()
        displayName = If(displayName, "").Trim()
        If username.Length < 3 Then Throw New AuthException("用户名至少 3 个字符。")
        If displayName.Length = 0 Then Throw New AuthException("请填写姓名。")
        If If(password, "").Length < 6 Then Throw New AuthException("密码至少 6 位。")
        Try
            Using conn = Await OpenAsync()
                ' home_org_id：admin 创建者所在的组织（super_admin 跳过组织归属）
                Dim isSuper = Await IsSuperAdminAsync(adminUserId)
                ' homeOrgId stays Nothing, and is stored as NULL, for a super admin or for a
                ' caller who administers no undeleted organization.
                Dim homeOrgId As Long? = Nothing
                If Not isSuper Then
                    ' A caller counts as an organization admin either as its admin_user_id or
                    ' through an org_admins row; LIMIT 1 keeps a single match when the caller
                    ' administers several organizations.
                    Using orgCmd As New MySqlCommand(
                        "SELECT id FROM organizations o WHERE o.deleted_at IS NULL " &
                        "AND (o.admin_user_id = @user OR EXISTS " &
                        "(SELECT 1 FROM org_admins a WHERE a.org_id = o.id AND a.user_id = @user)) " &
                        "LIMIT 1", conn)
                        orgCmd.Parameters.AddWithValue("@user", adminUserId)
                        Dim v = Await orgCmd.ExecuteScalarAsync()
                        ' ExecuteScalarAsync returns Nothing when no row matches, so both Nothing
                        ' and DBNull leave homeOrgId empty.
                        If v IsNot Nothing AndAlso v IsNot DBNull.Value Then
                            homeOrgId = Convert.ToInt64(v)
                        End If
                    End Using
                End If
                Using cmd As New MySqlCommand(
                    "INSERT INTO users (username, display_name, password_hash, created_by, " &
                    "is_admin, is_active, is_team_only, is_org_managed, home_org_id) " &
                    "VALUES (@username, @display_name, @hash, @creator, @admin, 1, @team_only, @org_managed, @home_org)", conn)
                    cmd.Parameters.AddWithValue("@username", username)
                    cmd.Parameters.AddWithValue("@display_name", displayName)
                    cmd.Parameters.AddWithValue("@hash", PasswordHasher.Hash(password))
                    cmd.Parameters.AddWithValue("@creator", adminUserId)
                    cmd.Parameters.AddWithValue("@admin", If(isAdmin, 1, 0))
                    ' team_only and org_managed both come from isSuper: 1 for an org admin's user,
                    ' 0 for a super admin's; is_active is always 1 on creation.
                    cmd.Parameters.AddWithValue("@team_only", If(isSuper, 0, 1))
                    cmd.Parameters.AddWithValue("@org_managed", If(isSuper, 0, 1))
                    cmd.Parameters.AddWithValue("@home_org",
                        If(homeOrgId.HasValue, CType(homeOrgId.Value, Object), DBNull.Value))
                    Await cmd.ExecuteNonQueryAsync()
                    ' LastInsertedId is the auto-increment id of the row just inserted and is
                    ' returned as the new user's id.
                    Return cmd.LastInsertedId
                End Using
            End Using
        Catch ex As MySqlException When ex.Number = 1062
            ' MySQL error 1062 is a duplicate-key violation, reported here as a taken username;
            ' other database errors propagate unchanged.
            Throw New AuthException("用户名已存在。")
        End Try
    End Function

    ' ── 启用/停用账号 ─────────────────────────────────────
    Public Async Function SetUserActiveAsync(adminUserId As Long, targetUserId As Long,
                                             active As Boolean) As Task
        Await EnsureAdminWritableAsync(adminUserId)
        ' A caller can never disable their own account, but may re-enable it.
        If adminUserId = targetUserId AndAlso Not active Then
            Throw New AuthException("不能停用当前登录的账号。")
        End If
        Using conn = Await OpenAsync()
            ' The LEFT JOIN puts the caller's username in the same row as the target's flags, so a
            ' single query serves the gate.
            Using gate As New MySqlCommand(
                "SELECT u.is_super_admin, u.is_test_account, c.username FROM users u " &
                "LEFT JOIN users c ON c.id = @caller WHERE u.id = @id", conn)
                gate.Parameters.AddWithValue("@id", targetUserId)
                gate.Parameters.AddWithValue("@caller", adminUserId)
                Using rd = Await gate.ExecuteReaderAsync()
                    Dim found = Await rd.ReadAsync()
                    ' For a target id with no row, found is False, the gate passes, and the UPDATE
                    ' below matches no rows.
                    Dim isSuper = found AndAlso Convert.ToInt32(rd.GetValue(0)) = 1
                    If isSuper AndAlso Not active Then
                        Dim isTest = Convert.ToInt32(rd.GetValue(1)) = 1
                        Dim callerName = If(rd.IsDBNull(2), "", Convert.ToString(rd.GetValue(2)))
                        ' A super admin can be disabled only when it is a test account and the
                        ' caller's username equals test_operator, ignoring case; any other
                        ' combination throws.
                        If Not isTest OrElse Not String.Equals(callerName, "test_operator", StringComparison.OrdinalIgnoreCase) Then
                            Throw New AuthException("超级管理员账号不能停用。")
                        End If
                    End If
                End Using
            End Using
            ' The gate reader is disposed before this point, because a MySQL connection cannot run
            ' another command while a reader is still open on it.
            Using cmd As New MySqlCommand(
                "UPDATE users SET is_active = @active WHERE id = @id", conn)
                cmd.Parameters.AddWithValue("@active", If(active, 1, 0))
                cmd.Parameters.AddWithValue("@id", targetUserId)
                Await cmd.ExecuteNonQueryAsync()
            End Using
            ' Tokens are deleted only on deactivation, so a re-enabled user must log in again.
            If Not active Then
                ' 停用 = 人工强制踢出：吊销该用户所有 token
                Using cmd As New MySqlCommand("DELETE FROM auth_tokens WHERE user_id = @id", conn)
                    cmd.Parameters.AddWithValue("@id", targetUserId)
                    Await cmd.ExecuteNonQueryAsync()
                End Using
            End If
        End Using
    End Function

End Class
