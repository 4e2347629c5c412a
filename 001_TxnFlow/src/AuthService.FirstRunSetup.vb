Imports TxnFlow.Data

Partial Public NotInheritable Class AuthService

#Region "首次初始化"

    ''' <summary>
    ''' 首次初始化：在一个事务中创建第一个超级管理员账号和一个系统组织（admin_user_id 指向
    ''' 第一个管理员，system=1，到期时间为 NULL）。任何一步失败都完整回滚，绝不出现半成品账号。
    ''' </summary>
    Public Async Function CreateFirstAdminAsync(username As String, displayName As String, password As String) As Task(Of UserSession)
        ' Null names become empty strings so that they fail the length checks below with a
        ' message; leading and trailing spaces are trimmed before the length is counted.
        username = If(username, "").Trim()
        displayName = If(displayName, "").Trim()
        If username.Length < 3 Then Throw New AuthException("用户名至少 3 个字符。")
        If displayName.Length = 0 Then Throw New AuthException("请填写姓名。")
        If password.Length < 6 Then Throw New AuthException("密码至少 6 位。")
        ' The input is validated before the database is asked whether any users exist, so a bad
        ' name or password gets its own message even on a system that is already set up.
        If Await HasUsersAsync() Then Throw New AuthException("系统已经初始化，请直接登录。")
        Dim newId As Long
        Using conn = Await OpenAsync()
            ' Every insert below passes this transaction, so the rollback in either Catch removes
            ' all rows written so far.
            Using trx = conn.BeginTransaction()
                Try
                    Using adminCmd As New MySqlCommand(
                        "INSERT INTO users (username, email, display_name, password_hash, created_by, is_admin, is_super_admin, is_active, is_self_registered) VALUES (@username, 'admin@mail.example', @display_name, @hash, NULL, 1, 1, 1, 0)",
                        conn, trx)
                        adminCmd.Parameters.AddWithValue("@username", username)
                        adminCmd.Parameters.AddWithValue("@display_name", displayName)
                        adminCmd.Parameters.AddWithValue("@hash", PasswordHasher.Hash(password))
                        Await adminCmd.ExecuteNonQueryAsync()
                        ' The new id is read right after the insert because the organization, the
                        ' teams, the memberships and the test account below all reference it.
                        newId = adminCmd.LastInsertedId
                    End Using
                    Dim orgId As Long
                    Using orgCmd As New MySqlCommand(
                        "INSERT INTO organizations (name, admin_user_id, created_by, max_teams, is_system, expires_at) VALUES ('TnxFlow系统管理组织', @user, @user, 0, 1, NULL)",
                        conn, trx)
                        orgCmd.Parameters.AddWithValue("@user", newId)
                        Await orgCmd.ExecuteNonQueryAsync()
                        orgId = orgCmd.LastInsertedId
                    End Using
                    ' Three teams are created, one for each function_type: extension, approval and
                    ' team_limit.
                    Using extensionTeamCmd As New MySqlCommand(
                        "INSERT INTO teams (name, created_by, org_id, function_type) VALUES ('组织延期团队', @user, @org, 'extension')",
                        conn, trx)
                        extensionTeamCmd.Parameters.AddWithValue("@user", newId)
                        extensionTeamCmd.Parameters.AddWithValue("@org", orgId)
                        Await extensionTeamCmd.ExecuteNonQueryAsync()
                    End Using
                    Using approvalTeamCmd As New MySqlCommand(
                        "INSERT INTO teams (name, created_by, org_id, function_type) VALUES ('创建组织审批团队', @user, @org, 'approval')",
                        conn, trx)
                        approvalTeamCmd.Parameters.AddWithValue("@user", newId)
                        approvalTeamCmd.Parameters.AddWithValue("@org", orgId)
                        Await approvalTeamCmd.ExecuteNonQueryAsync()
                    End Using
                    Using teamLimitTeamCmd As New MySqlCommand(
                        "INSERT INTO teams (name, created_by, org_id, function_type) VALUES ('团队数量管理团队', @user, @org, 'team_limit')",
                        conn, trx)
                        teamLimitTeamCmd.Parameters.AddWithValue("@user", newId)
                        teamLimitTeamCmd.Parameters.AddWithValue("@org", orgId)
                        Await teamLimitTeamCmd.ExecuteNonQueryAsync()
                    End Using
                    ' This runs after the three team inserts, so it joins the new admin to exactly
                    ' those three teams; INSERT IGNORE skips any membership row that already
                    ' exists.
                    Using adminJoinCmd As New MySqlCommand(
                        "INSERT IGNORE INTO team_members (team_id, user_id) SELECT id, @user FROM teams WHERE org_id = @org",
                        conn, trx)
                        adminJoinCmd.Parameters.AddWithValue("@user", newId)
                        adminJoinCmd.Parameters.AddWithValue("@org", orgId)
                        Await adminJoinCmd.ExecuteNonQueryAsync()
                    End Using
                    Dim testUserId As Long
                    ' The test account is also flagged as an admin and super admin, and its
                    ' created_by points at the new admin.
                    Using testUserCmd As New MySqlCommand(
                        "INSERT INTO users (username, email, display_name, password_hash, created_by, is_admin, is_super_admin, is_test_account, is_active, is_self_registered) VALUES ('TestSuper', 'test_super@txnflow.local', '测试超级管理员', @hash, @user, 1, 1, 1, 1, 0)",
                        conn, trx)
                        ' The password is hashed from a fresh random GUID that is never returned
                        ' or stored in plain form, so nobody starts out knowing this account's
                        ' password.
                        testUserCmd.Parameters.AddWithValue("@hash", PasswordHasher.Hash(Guid.NewGuid().ToString("N")))
                        testUserCmd.Parameters.AddWithValue("@user", newId)
                        Await testUserCmd.ExecuteNonQueryAsync()
                        testUserId = testUserCmd.LastInsertedId
                    End Using
                    ' This repeats the membership insert for the test account, so both accounts
                    ' end up in all three teams.
                    Using testJoinCmd As New MySqlCommand(
                        "INSERT IGNORE INTO team_members (team_id, user_id) SELECT id, @user FROM teams WHERE org_id = @org",
                        conn, trx)
                        testJoinCmd.Parameters.AddWithValue("@user", testUserId)
                        testJoinCmd.Parameters.AddWithValue("@org", orgId)
                        Await testJoinCmd.ExecuteNonQueryAsync()
                    End Using
                    ' The commit comes only after every step has succeeded; any exception before
                    ' this point leaves no rows behind.
                    trx.Commit()
                Catch ex As MySqlException When ex.Number = 1062
                    trx.Rollback()
                    Throw New AuthException("用户名已存在。")
                Catch
                    ' Any other failure is rolled back and the original exception is rethrown
                    ' unchanged.
                    trx.Rollback()
                    Throw
                End Try
            End Using
        End Using
        ' The session is built after the connection and transaction are disposed, from the user
        ' row read back by its new id.
        Return Await BuildSessionAsync(Await GetUserInfoByIdAsync(newId))
    End Function

#End Region

End Class
