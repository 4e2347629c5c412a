' Test-data helpers for the self-test: they create users with a fixed test password, put users
' into teams, read single values, and remove everything the run created. Each helper opens its own
' connection. New user ids go into the shared _userIds list. CleanupAsync reads that list together
' with _teamIds and _orgIds, deleting dependent rows before the rows they point to.
Imports TxnFlow.Data

Partial Public NotInheritable Class SelfTest

    ' ===== 创建用户辅助 =====
    Private Async Function InsertUserAsync(username As String, displayName As String,
                                             createdBy As Long?, isAdmin As Boolean,
                                             Optional isSuper As Boolean = False) As Task(Of Long)
        Using cn = Await OpenAsync()
            ' The insert and SELECT LAST_INSERT_ID() run as one batch on the same connection, so
            ' ExecuteScalarAsync returns the new user's id.
            Using cmd As New MySqlCommand(
                "INSERT INTO users (username, display_name, password_hash, " &
                "created_by, is_admin, is_super_admin, is_active) " &
                "VALUES (@username, @display, @hash, @creator, @admin, @super, 1); " &
                "SELECT LAST_INSERT_ID();", cn)
                cmd.Parameters.AddWithValue("@username", username)
                cmd.Parameters.AddWithValue("@display", displayName)
                cmd.Parameters.AddWithValue("@hash", PasswordHasher.Hash("Test@12345"))
                ' A missing creator is sent as DBNull so the column is stored as SQL NULL rather
                ' than zero.
                cmd.Parameters.AddWithValue("@creator", If(createdBy.HasValue, CType(createdBy.Value, Object), DBNull.Value))
                cmd.Parameters.AddWithValue("@admin", If(isAdmin, 1, 0))
                cmd.Parameters.AddWithValue("@super", If(isSuper, 1, 0))
                Dim uid = Convert.ToInt64(Await cmd.ExecuteScalarAsync())
                ' The id is recorded so that CleanupAsync can delete this user and its tasks and
                ' tokens later.
                _userIds.Add(uid)
                Return uid
            End Using
        End Using
    End Function

    ' ===== 添加团队成员 =====
    Private Async Function AddMemberAsync(teamId As Long, userId As Long) As Task
        Using cn = Await OpenAsync()
            ' INSERT IGNORE skips a row that would break a key instead of raising an error, so
            ' adding the same member twice is harmless.
            Using cmd As New MySqlCommand(
                "INSERT IGNORE INTO team_members (team_id, user_id) VALUES (@team, @user)", cn)
                cmd.Parameters.AddWithValue("@team", teamId)
                cmd.Parameters.AddWithValue("@user", userId)
                Await cmd.ExecuteNonQueryAsync()
            End Using
        End Using
    End Function

    ' ===== 清理测试数据 =====
    Private Async Function CleanupAsync() As Task
        Try
            If _userIds.Count > 0 Then
                ' The ids 5 and 7 become "5,7", giving IN (5,7). The Count check avoids an empty
                ' IN ().
                Dim uidStr = String.Join(",", _userIds)
                ' Progress rows go before their tasks, and tasks and tokens go before their
                ' owners.
                Await ExecuteAsync($"DELETE p FROM task_progress p INNER JOIN tasks t ON t.id = p.task_id WHERE t.owner_id IN ({uidStr})")
                Await ExecuteAsync($"DELETE FROM tasks WHERE owner_id IN ({uidStr})")
                Await ExecuteAsync($"DELETE FROM auth_tokens WHERE user_id IN ({uidStr})")
            End If
            For Each tid In _teamIds
                Await ExecuteAsync($"DELETE FROM teams WHERE id = {tid}")
            Next
            For Each oid In _orgIds
                ' An organization's teams are removed before the organization itself.
                Await ExecuteAsync($"DELETE FROM teams WHERE org_id = {oid}")
                Await ExecuteAsync($"DELETE FROM organizations WHERE id = {oid}")
            Next
            If _userIds.Count > 0 Then
                Dim uidStr = String.Join(",", _userIds)
                ' Clearing created_by first lets users that created other users be deleted.
                Await ExecuteAsync($"UPDATE users SET created_by = NULL WHERE created_by IN ({uidStr})")
                Await ExecuteAsync("DELETE FROM users WHERE username = 'TestSuper'")
                Await ExecuteAsync($"DELETE FROM users WHERE id IN ({uidStr})")
            End If
        Catch ex As Exception
            ' Any failure is only reported and the remaining deletes are skipped, so the exception
            ' never reaches the caller.
            Say($"[WARN] 清理测试数据失败：{ex.Message}")
        End Try
    End Function

    ' ===== ExecuteScalar =====
    Private Async Function ExecuteScalarAsync(sql As String) As Task(Of Object)
        Using cn = Await OpenAsync()
            Using cmd As New MySqlCommand(sql, cn)
                ' This returns the first column of the first row, or Nothing when the query yields
                ' no rows.
                Return Await cmd.ExecuteScalarAsync()
            End Using
        End Using
    End Function


End Class
