' Loads user records, builds sessions, and lets one named owner account enable or disable a
' flagged test account. SetTestSuperActiveAsync does every step on a single connection: it checks
' the caller's username, finds the test account's id, sets its active flag, deletes its tokens
' when disabling, and then writes an org log entry. GetSessionAsync loads a user by id and passes
' the record to BuildSessionAsync. The lookups share UserColumns and MapUserInfo, so they return
' the same shape, and FindUserAsync also returns the password hash.
Imports TxnFlow.Data

Partial Public NotInheritable Class AuthService

    ' ============================================================
    '   SetTestSuperActiveAsync — 仅系统所有者账号可调用，启用/禁用 TestSuper
    ' ============================================================
    Public Async Function SetTestSuperActiveAsync(callerUserId As Long, active As Boolean) As Task
        Using conn = Await OpenAsync()
            Using cmd As New MySqlCommand("SELECT username FROM users WHERE id = @id", conn)
                cmd.Parameters.AddWithValue("@id", callerUserId)
                Dim callerName = Await cmd.ExecuteScalarAsync()
                ' The caller is authorized only by comparing its stored username to the literal,
                ' ignoring case. If no user has that id, ExecuteScalarAsync gives Nothing, TryCast
                ' stays Nothing, and the check throws.
                If Not String.Equals(TryCast(callerName, String), "OwnerAdmin", StringComparison.OrdinalIgnoreCase) Then
                    Throw New AuthException("只有 OwnerAdmin 可以管理测试账号。")
                End If
            End Using

            Dim testId As Long

            ' Both the username and the is_test_account flag must match, so an ordinary account
            ' with the same name is never toggled.
            Using cmd As New MySqlCommand("SELECT id FROM users WHERE username = 'TestSuper' AND is_test_account = 1", conn)
                Dim testIdObj = Await cmd.ExecuteScalarAsync()
                If testIdObj Is Nothing OrElse testIdObj Is DBNull.Value Then
                    Throw New AuthException("测试超级管理员不存在。")
                End If
                testId = Convert.ToInt64(testIdObj)
            End Using

            Using cmd As New MySqlCommand("UPDATE users SET is_active = @active WHERE id = @id", conn)
                ' The Boolean is stored as 1 or 0 in the is_active column.
                cmd.Parameters.AddWithValue("@active", If(active, 1, 0))
                cmd.Parameters.AddWithValue("@id", testId)
                Await cmd.ExecuteNonQueryAsync()
            End Using

            If Not active Then
                ' Disabling also removes every auth_tokens row for the test account, so tokens
                ' issued before the switch no longer exist in the table.
                Using cmd As New MySqlCommand("DELETE FROM auth_tokens WHERE user_id = @id", conn)
                    cmd.Parameters.AddWithValue("@id", testId)
                    Await cmd.ExecuteNonQueryAsync()
                End Using
            End If

            ' The log entry is written only after the update and any token purge succeed, because
            ' an earlier exception skips this call.
            Await WriteOrgLogAsync(conn, Nothing, Nothing, callerUserId, "system_event",
                If(active, "启用测试超级管理员", "禁用测试超级管理员"), Nothing)
        End Using
    End Function

    ' ============================================================
    '   Session 构建
    ' ============================================================

    Public Async Function GetSessionAsync(userId As Long) As Task(Of UserSession)
        Dim info = Await GetUserInfoByIdAsync(userId)
        ' An unknown id returns Nothing rather than an empty session.
        If info Is Nothing Then Return Nothing
        Return Await BuildSessionAsync(info)
    End Function

    ' ============================================================
    '   内部查询
    ' ============================================================

    Private Async Function FindUserAsync(username As String) As Task(Of UserRecord)
        Using conn = Await OpenAsync()
            ' The column list is spliced in with String.Format, while the username stays a bound
            ' parameter.
            Using cmd As New MySqlCommand(String.Format("SELECT {0}, u.password_hash FROM users u WHERE u.username = @username", UserColumns), conn)
                cmd.Parameters.AddWithValue("@username", username)
                Using reader = Await cmd.ExecuteReaderAsync()
                    ' Only the first row is read; when there is none, execution falls through and
                    ' returns Nothing.
                    If Await reader.ReadAsync() Then
                        Return New UserRecord With {
                            .Info = MapUserInfo(reader),
                            .PasswordHash = Convert.ToString(reader.GetValue(reader.GetOrdinal("password_hash")))
                        }
                    End If
                End Using
            End Using
        End Using
        Return Nothing
    End Function

    Private Async Function GetUserInfoByIdAsync(userId As Long) As Task(Of UserInfo)
        Using conn = Await OpenAsync()
            ' This wrapper opens its own connection, while GetUserInfoAsync takes a caller's open
            ' connection so that connection can be reused.
            Return Await GetUserInfoAsync(conn, userId)
        End Using
    End Function

    Private Async Function GetUserInfoAsync(conn As MySqlConnection, userId As Long) As Task(Of UserInfo)
        Using cmd As New MySqlCommand(String.Format("SELECT {0} FROM users u WHERE u.id = @id", UserColumns), conn)
            cmd.Parameters.AddWithValue("@id", userId)
            Using reader = Await cmd.ExecuteReaderAsync()
                If Await reader.ReadAsync() Then
                    Return MapUserInfo(reader)
                End If
            End Using
        End Using
        Return Nothing
    End Function

End Class
