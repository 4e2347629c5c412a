' Lets a super administrator create ordinary admin accounts and set or clear when they expire,
' working directly on the MySQL users table. Both public methods first call EnsureSuperAdminAsync,
' which throws an AuthException unless the caller's row exists, is flagged super admin and is
' active. Every method opens its own connection through OpenAsync, so calls share no connection or
' transaction. IsSuperAdminAsync runs a similar check but returns a Boolean instead of throwing.
Option Explicit On
Option Strict On

Imports TxnFlow.Data

Partial Public NotInheritable Class AuthService

    Public Async Function CreateAdminAsync(superUserId As Long, username As String,
                                            displayName As String, password As String,
                                            expiresAt As Date?) As Task(Of Long)
        ' The caller's permission is checked before any input is validated, so a non-super-admin
        ' gets the permission error even when the input is also bad.
        Await EnsureSuperAdminAsync(superUserId)

        username = If(username, "").Trim()
        displayName = If(displayName, "").Trim()
        If username.Length < 3 Then Throw New AuthException("用户名至少 3 个字符。")
        If displayName.Length = 0 Then Throw New AuthException("请填写姓名。")
        If If(password, "").Length < 6 Then Throw New AuthException("密码至少 6 位。")
        ' A null expiry means the admin never expires and is stored as DBNull. A given expiry must
        ' be strictly later than the local clock.
        If expiresAt.HasValue AndAlso expiresAt.Value <= Date.Now Then
            Throw New AuthException("有效期必须晚于当前时间。")
        End If

        Try
            ' The new row is always an active plain admin (is_admin 1, is_super_admin 0), with the
            ' caller recorded as its creator.
            Using conn = Await OpenAsync(), cmd As New MySqlCommand(
                "INSERT INTO users (username, display_name, password_hash, created_by, is_admin, is_super_admin, admin_expires_at, is_active) " &
                "VALUES (@username, @display_name, @hash, @creator, 1, 0, @expires, 1)", conn, Nothing)
                cmd.Parameters.AddWithValue("@username", username)
                cmd.Parameters.AddWithValue("@display_name", displayName)
                cmd.Parameters.AddWithValue("@hash", PasswordHasher.Hash(password))
                cmd.Parameters.AddWithValue("@creator", superUserId)
                cmd.Parameters.AddWithValue("@expires", If(expiresAt.HasValue, CObj(expiresAt.Value), DBNull.Value))
                Await cmd.ExecuteNonQueryAsync()
                Return cmd.LastInsertedId
            End Using
        Catch ex As MySqlException When ex.Number = 1062
            Throw New AuthException("用户名已存在。")
        End Try
    End Function

    Public Async Function SetAdminExpiryAsync(superUserId As Long, adminUserId As Long,
                                               expiresAt As Date?) As Task
        Await EnsureSuperAdminAsync(superUserId)

        Using conn = Await OpenAsync(),
              cmd As New MySqlCommand("UPDATE users SET admin_expires_at = @expires " &
                                      "WHERE id = @id AND is_admin = 1 AND is_super_admin = 0", conn, Nothing)
            cmd.Parameters.AddWithValue("@expires", If(expiresAt.HasValue, CObj(expiresAt.Value), DBNull.Value))
            cmd.Parameters.AddWithValue("@id", adminUserId)
            Dim affected = Await cmd.ExecuteNonQueryAsync()
            ' Zero rows covers both an unknown id and a target that is not a plain admin, such as
            ' a super admin, so both give the same message.
            If affected = 0 Then
                Throw New AuthException("只能设置普通管理员的有效期。")
            End If
        End Using
    End Function

#Region "辅助"

    Private Async Function EnsureSuperAdminAsync(userId As Long) As Task
        Using conn = Await OpenAsync(), cmd As New MySqlCommand(
            "SELECT is_super_admin, is_active FROM users WHERE id = @id", conn, Nothing)
            cmd.Parameters.AddWithValue("@id", userId)
            Using reader = Await cmd.ExecuteReaderAsync()
                If Not Await reader.ReadAsync() Then
                    Throw New AuthException("账号不存在。")
                End If
                ' A NULL flag would make Convert.ToInt32 throw rather than count as 0.
                If Convert.ToInt32(reader.GetValue(0)) <> 1 Then
                    Throw New AuthException("只有超级管理员可以执行该操作。")
                End If
                If Convert.ToInt32(reader.GetValue(1)) <> 1 Then
                    Throw New AuthException("账号已停用。")
                End If
            End Using
        End Using
    End Function

    Private Async Function IsSuperAdminAsync(userId As Long) As Task(Of Boolean)
        Using conn = Await OpenAsync(), cmd As New MySqlCommand(
            "SELECT is_super_admin FROM users WHERE id = @id AND is_active = 1", conn, Nothing)
            cmd.Parameters.AddWithValue("@id", userId)
            Dim result = Await cmd.ExecuteScalarAsync()
            ' A missing or inactive user returns no row, so the result is Nothing and the answer
            ' is False.
            Return result IsNot Nothing AndAlso result IsNot DBNull.Value AndAlso Convert.ToInt32(result) = 1
        End Using
    End Function

#End Region

End Class
