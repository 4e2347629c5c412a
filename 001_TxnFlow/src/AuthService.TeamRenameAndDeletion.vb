' Renames, soft-deletes and restores teams, and issues auto-login tokens. Each team method first
' checks the caller's rights with EnsureTeamManagerOrOrgAdminAsync. It then runs one conditional
' UPDATE and uses the affected-row count to tell success from a missing or wrong-state team. On
' success it writes an org log entry on the same connection. Token creation stores only a SHA-256
' hash and returns the raw value.
Imports TxnFlow.Data
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Serialization

Partial Public NotInheritable Class AuthService

    ' ══════════════════════════════════════════════════════════════════
    '  团队
    ' ══════════════════════════════════════════════════════════════════

    Public Async Function RenameTeamAsync(adminUserId As Long, teamId As Long, newName As String) As Task
        Await EnsureTeamManagerOrOrgAdminAsync(adminUserId, teamId)
        ' A null name becomes empty, and a name of only spaces trims to empty, so both are
        ' rejected before any database work.
        newName = (If(newName, "")).Trim()
        If newName.Length = 0 Then Throw New AuthException("团队名称不能为空。")
        Using conn = Await OpenAsync()
            Try
                Using cmd As New MySqlCommand("UPDATE teams SET name = @name WHERE id = @id AND deleted_at IS NULL", conn)
                    cmd.Parameters.AddWithValue("@name", newName)
                    cmd.Parameters.AddWithValue("@id", teamId)
                    ' Zero rows affected means the id does not exist or the team is soft-deleted,
                    ' since the WHERE clause skips rows with deleted_at set.
                    If Await cmd.ExecuteNonQueryAsync() = 0 Then Throw New AuthException("团队不存在或已停用。")
                End Using
            Catch ex As TxnFlow.Data.MySqlException When ex.Number = 1062
                Throw New AuthException("团队名称已存在。")
            End Try
            ' This is reached only after the update succeeds, because every failure above throws
            ' first.
            Await WriteOrgLogAsync(conn, Nothing, teamId, adminUserId, "team_rename", $"团队改名：{newName}", Nothing)
        End Using
    End Function

    ' ══════════════════════════════════════════════════════════════════
    '  Auto-login tokens
    ' ══════════════════════════════════════════════════════════════════

    ''' <summary>Create a new auto-login token for userId, store its hash in DB, return raw token.</summary>
    Public Async Function CreateAutoLoginTokenAsync(userId As Long, Optional permanent As Boolean = False) As Task(Of String)
        ' 32 random bytes become a 64-character lowercase hex token.
        Dim bytes(31) As Byte
        Using rng = System.Security.Cryptography.RandomNumberGenerator.Create()
            rng.GetBytes(bytes)
        End Using
        Dim rawToken = BitConverter.ToString(bytes).Replace("-", "").ToLowerInvariant()
        ' Only the hash of the hex string is stored, so the raw token cannot be recovered from the
        ' table once returned.
        Dim tokenHash = BitConverter.ToString(System.Security.Cryptography.SHA256.Create().ComputeHash(
            System.Text.Encoding.UTF8.GetBytes(rawToken))).Replace("-", "").ToLowerInvariant()
        Using conn = Await OpenAsync()
            ' Permanent tokens get a NULL expires_at; others expire 30 days from the database
            ' clock.
            Using cmd As New MySqlCommand(
                "INSERT INTO auth_tokens (user_id, token_hash, expires_at) VALUES (@user_id, @hash, " &
                If(permanent, "NULL", "DATE_ADD(NOW(), INTERVAL 30 DAY)") & ")", conn)
                cmd.Parameters.AddWithValue("@user_id", userId)
                cmd.Parameters.AddWithValue("@hash", tokenHash)
                Await cmd.ExecuteNonQueryAsync()
            End Using
            ' Expired rows are purged on each creation; NULL expiry never satisfies "<= NOW()", so
            ' permanent tokens are kept.
            Using del As New MySqlCommand("DELETE FROM auth_tokens WHERE expires_at <= NOW()", conn)
                Await del.ExecuteNonQueryAsync()
            End Using
        End Using
        Return rawToken
    End Function

    Public Async Function RestoreTeamAsync(adminUserId As Long, teamId As Long) As Task
        Await EnsureTeamManagerOrOrgAdminAsync(adminUserId, teamId)
        Using conn = Await OpenAsync()
            Using cmd As New MySqlCommand(
                "UPDATE teams SET deleted_at = NULL WHERE id = @id AND deleted_at IS NOT NULL", conn)
                cmd.Parameters.AddWithValue("@id", teamId)
                If Await cmd.ExecuteNonQueryAsync() = 0 Then Throw New AuthException("团队不存在或未删除。")
            End Using
            Await WriteOrgLogAsync(conn, Nothing, teamId, adminUserId, "team_restore", "恢复团队", Nothing)
        End Using
    End Function
    Public Async Function DeleteTeamAsync(adminUserId As Long, teamId As Long) As Task
        Await EnsureTeamManagerOrOrgAdminAsync(adminUserId, teamId)
        Using conn = Await OpenAsync()
            ' 检查是否为系统团队

            Using chk As New MySqlCommand(
        "SELECT COUNT(*) FROM teams t JOIN organizations o ON o.id = t.org_id WHERE t.id = @id AND o.is_system = 1", conn)
                chk.Parameters.AddWithValue("@id", teamId)
                If Convert.ToInt32(Await chk.ExecuteScalarAsync()) > 0 Then Throw New AuthException("系统管理组织的功能团队不能删除。")
            End Using
            ' 检查是否为系统团队 END

            Using cmd As New MySqlCommand("UPDATE teams SET deleted_at = NOW() WHERE id = @id AND deleted_at IS NULL", conn)
                cmd.Parameters.AddWithValue("@id", teamId)
                If Await cmd.ExecuteNonQueryAsync() = 0 Then Throw New AuthException("团队不存在或已删除。")
            End Using
            Await WriteOrgLogAsync(conn, Nothing, teamId, adminUserId, "team_delete", "删除团队", Nothing)
        End Using
    End Function

End Class
