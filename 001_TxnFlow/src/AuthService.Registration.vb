' Handles password reset by email code, user registration and token revocation against the users
' and auth_tokens tables. Emails are trimmed and lowercased before the code is checked through
' WebSocketRpc, and that check comes before any database work. Both registration paths need at
' least one existing user and leave the insert to InsertRegisteredUserAsync. Password reset and
' revocation both delete every auth_tokens row for the user.
Imports TxnFlow.Data

Partial Public NotInheritable Class AuthService

    ''' <summary>邮箱找回密码（已设好新密码，仅需更新）。</summary>
    Public Async Function ResetPasswordByEmailAsync(email As String, code As String,
                                                    newPassword As String) As Task
        ' A null email becomes empty, so the verification call and the SELECT both get the same
        ' normalized string.
        email = (If(email, "")).Trim().ToLowerInvariant()
        ' This check comes before verification, so a short password fails without any remote or
        ' database call.
        If newPassword Is Nothing OrElse newPassword.Length < 6 Then
            Throw New AuthException("密码至少 6 位。")
        End If
        If Not Await WebSocketRpc.Instance.VerifyEmailCodeAsync(email, code) Then
            Throw New AuthException("验证码错误或已过期。")
        End If
        Using conn = Await OpenAsync()
            Dim uid As Long
            Using cmd As New MySqlCommand(
                "SELECT id FROM users WHERE email = @email AND is_active = 1", conn, Nothing)
                cmd.Parameters.AddWithValue("@email", email)
                Dim v = Await cmd.ExecuteScalarAsync()
                ' A missing row or a row with is_active not equal to 1 gives the same "not bound"
                ' error.
                If v Is Nothing OrElse v Is DBNull.Value Then
                    Throw New AuthException("该邮箱未绑定账号。")
                End If
                uid = Convert.ToInt64(v)
            End Using
            ' The update, the token delete and the log all pass Nothing as the transaction, so a
            ' later failure leaves the earlier steps applied.
            Using cmd As New MySqlCommand(
                "UPDATE users SET password_hash = @hash WHERE id = @id", conn, Nothing)
                cmd.Parameters.AddWithValue("@hash", PasswordHasher.Hash(newPassword))
                cmd.Parameters.AddWithValue("@id", uid)
                Await cmd.ExecuteNonQueryAsync()
            End Using
            Using cmd As New MySqlCommand(
    "DELETE FROM auth_tokens WHERE user_id = @id", conn, Nothing)
                ' Deleting every token for the user ends all existing logins once the password has
                ' changed.
                cmd.Parameters.AddWithValue("@id", uid)
                Await cmd.ExecuteNonQueryAsync()
            End Using
            Await WriteOrgLogAsync(conn, Nothing, Nothing, uid, "system_event",
                                   "邮箱找回密码", Nothing)
        End Using
    End Function

    ''' <summary>注册新用户：系统须已有用户，且需 QQ 邮箱验证码。</summary>
    Public Async Function RegisterAsync(email As String, code As String,
                                        username As String, displayName As String,
                                        password As String) As Task(Of Long)
        If Not Await HasUsersAsync() Then Throw New AuthException("系统尚未初始化，请先创建超级管理员。")
        email = (If(email, "")).Trim().ToLowerInvariant()
        If Not email.EndsWith("@qq.com", StringComparison.OrdinalIgnoreCase) Then
            Throw New AuthException("请填写 QQ 邮箱（@qq.com）。")
        End If
        If Not Await WebSocketRpc.Instance.VerifyEmailCodeAsync(email, code) Then
            Throw New AuthException("邮箱验证码错误或已过期。")
        End If
        Return Await InsertRegisteredUserAsync(email, username, displayName, password)
    End Function

    ''' <summary>测试用注册，无需邮箱验证。</summary>
    Friend Async Function RegisterForTestAsync(username As String, displayName As String,
                                               password As String) As Task(Of Long)
        If Not Await HasUsersAsync() Then Throw New AuthException("系统尚未初始化，请先创建超级管理员。")
        ' Passing Nothing as the email skips both the domain check and code verification.
        Return Await InsertRegisteredUserAsync(Nothing, username, displayName, password)
    End Function

    ''' <summary>使某用户的所有登录令牌失效（用于删号等强制离线场景）。</summary>
    Public Async Function RevokeAllTokensAsync(userId As Long) As Task
        Using conn = Await OpenAsync()
            Using cmd As New MySqlCommand(
                "DELETE FROM auth_tokens WHERE user_id = @id", conn, Nothing)
                ' A user with no tokens deletes zero rows and raises no error.
                cmd.Parameters.AddWithValue("@id", userId)
                Await cmd.ExecuteNonQueryAsync()
            End Using
        End Using
    End Function

End Class
