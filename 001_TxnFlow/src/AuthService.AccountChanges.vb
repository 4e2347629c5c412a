' Lets a user change their own password and lets an admin rename another user. Each method opens
' its own connection, reads the target row to check eligibility, and then issues one UPDATE.
' Renaming runs EnsureAdminWritableAsync before any query and writes an org log entry on the same
' connection after the update.
Imports TxnFlow.Data

Partial Public NotInheritable Class AuthService

    Public Async Function ChangeSelfPasswordAsync(userId As Long, currentPassword As String, newPassword As String) As Task
        ' Null, empty and anything shorter than 6 characters are all rejected before any database
        ' work.
        If String.IsNullOrEmpty(newPassword) OrElse newPassword.Length < 6 Then Throw New AuthException("新密码至少 6 位。")
        Using conn = Await OpenAsync()
            Dim hash As String
            ' Inactive or missing accounts return no hash and are rejected below.
            Using cmd As New MySqlCommand("SELECT password_hash FROM users WHERE id = @id AND is_active = 1", conn, Nothing)
                cmd.Parameters.AddWithValue("@id", userId)
                ' TryCast gives Nothing both when no row matches and when the column is DBNull, so
                ' the next check covers both cases.
                hash = TryCast(Await cmd.ExecuteScalarAsync(), String)
                If String.IsNullOrEmpty(hash) Then Throw New AuthException("账号不存在或已停用。")
                ' A null current password is verified as an empty string.
                If Not PasswordHasher.Verify(If(currentPassword, ""), hash) Then Throw New AuthException("当前密码不正确。")
            End Using
            Using cmd As New MySqlCommand("UPDATE users SET password_hash = @hash WHERE id = @id", conn, Nothing)
                cmd.Parameters.AddWithValue("@hash", PasswordHasher.Hash(newPassword))
                cmd.Parameters.AddWithValue("@id", userId)
                Await cmd.ExecuteNonQueryAsync()
            End Using
        End Using
    End Function

    Public Async Function RenameUserAsync(adminUserId As Long, targetUserId As Long,
                                          newDisplayName As String) As Task
        Await EnsureAdminWritableAsync(adminUserId)
        ' Trimming first means a whitespace-only name counts as empty.
        newDisplayName = (If(newDisplayName, "")).Trim()
        If newDisplayName.Length = 0 Then Throw New AuthException("姓名不能为空。")

        Using conn = Await OpenAsync()
            Dim createdBy As Long? = Nothing
            Dim selfReg As Boolean = False
            Using cmd As New MySqlCommand("SELECT created_by, is_self_registered FROM users WHERE id = @id", conn, Nothing)
                cmd.Parameters.AddWithValue("@id", targetUserId)
                Using r = Await cmd.ExecuteReaderAsync()
                    If Not Await r.ReadAsync() Then Throw New AuthException("账号不存在。")
                    ' A NULL creator stays Nothing, so only a super admin can rename such a user.
                    createdBy = If(r.IsDBNull(0), CType(Nothing, Long?), Convert.ToInt64(r.GetValue(0)))
                    selfReg = Convert.ToInt32(r.GetValue(1)) = 1
                End Using
            End Using
            ' Self-registered accounts are refused before the super-admin check, so even super
            ' admins cannot rename them.
            If selfReg Then Throw New AuthException("不能修改自助注册账号。")
            If Not Await IsSuperAdminAsync(adminUserId) Then
                If Not (createdBy.HasValue AndAlso createdBy.Value = adminUserId) Then
                    Throw New AuthException("只能修改自己创建的用户。")
                End If
            End If

            Using cmd As New MySqlCommand("UPDATE users SET display_name = @name WHERE id = @id", conn, Nothing)
                cmd.Parameters.AddWithValue("@name", newDisplayName)
                cmd.Parameters.AddWithValue("@id", targetUserId)
                Await cmd.ExecuteNonQueryAsync()
            End Using
            ' The log is written only after the UPDATE has completed.
            Await WriteOrgLogAsync(conn, Nothing, Nothing, adminUserId, "user_rename",
                String.Format("改名：{0}", targetUserId), Nothing)
        End Using
    End Function

End Class
