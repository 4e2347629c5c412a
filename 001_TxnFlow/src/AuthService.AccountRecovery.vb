' Resets an ordinary account's password on behalf of a super admin, reactivates the account and
' ends its sessions. The steps run in order on one open connection: the permission check, a lookup
' by trimmed username, refusal for super-admin targets, the password update, token deletion and
' then an org log entry. Each failed check throws AuthException before anything is written.
Imports TxnFlow.Data

Partial Public NotInheritable Class AuthService

    Public Async Function ForceRecoverAccountAsync(superUserId As Long, username As String,
                                                   newPassword As String, clearExpiry As Boolean) As Task(Of String)
        Await EnsureSuperAdminAsync(superUserId)
        ' A null username becomes empty and surrounding spaces are dropped, so " alice " is
        ' matched and logged as "alice".
        username = If(username, "").Trim()
        If newPassword Is Nothing OrElse newPassword.Length < 6 Then Throw New AuthException("新密码至少 6 位。")

        Using conn = Await OpenAsync()
            Dim userId As Long, displayName As String, targetSuper As Boolean
            Using cmd As New MySqlCommand(
                "SELECT id, display_name, is_super_admin FROM users WHERE username = @name", conn, Nothing)
                cmd.Parameters.AddWithValue("@name", username)
                Using r = Await cmd.ExecuteReaderAsync()
                    If Not Await r.ReadAsync() Then Throw New AuthException("账号不存在。")
                    userId = Convert.ToInt64(r.GetValue(0))
                    displayName = Convert.ToString(r.GetValue(1))
                    ' The target counts as a super admin only when is_super_admin equals exactly
                    ' 1.
                    targetSuper = Convert.ToInt32(r.GetValue(2)) = 1
                End Using
            End Using
            If targetSuper Then Throw New AuthException("超级管理员账号不能通过此功能找回，请使用原密码登录。")

            ' The CASE clears admin_expires_at only when clearExpiry is set and otherwise writes
            ' back its current value. is_active becomes 1 either way, so a disabled account is
            ' re-enabled.
            Using cmd As New MySqlCommand(
                "UPDATE users SET password_hash = @hash, is_active = 1, " &
                "admin_expires_at = CASE WHEN @clear = 1 THEN NULL ELSE admin_expires_at END WHERE id = @id", conn, Nothing)
                cmd.Parameters.AddWithValue("@hash", PasswordHasher.Hash(newPassword))
                cmd.Parameters.AddWithValue("@clear", If(clearExpiry, 1, 0))
                cmd.Parameters.AddWithValue("@id", userId)
                Await cmd.ExecuteNonQueryAsync()
            End Using
            ' Removing every stored token row for the user drops sessions issued before the reset,
            ' leaving the new password as the way back in.
            Using cmd As New MySqlCommand("DELETE FROM auth_tokens WHERE user_id = @id", conn, Nothing)
                cmd.Parameters.AddWithValue("@id", userId)
                Await cmd.ExecuteNonQueryAsync()
            End Using
            Await WriteOrgLogAsync(conn, Nothing, Nothing, superUserId,
                "account_force_recover", $"强制找回账号：{username}", Nothing)
            Return displayName
        End Using
    End Function

End Class
