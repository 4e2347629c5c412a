' Registers self-service accounts, purges long-inactive ordinary users, and records requests to
' create an organization, each over a connection from OpenAsync. Registration validates its input,
' inserts a user flagged as active and self-registered, and logs the new id. The purge reads every
' candidate id first, then runs a fixed sequence of statements for each id on the same connection.
' An application checks the caller's session and any pending request, inserts the request, and
' then writes a system team event and an org log entry.
Imports TxnFlow.Data

Partial Public NotInheritable Class AuthService

    ' ---- 自助注册 / 停用清理 / 管理员申请 ----

    Private Async Function InsertRegisteredUserAsync(email As String, username As String, displayName As String, password As String) As Task(Of Long)
        ' Null inputs become empty strings before trimming, so they fail the length checks instead
        ' of throwing.
        username = If(username, "").Trim()
        displayName = If(displayName, "").Trim()
        If username.Length < 3 Then Throw New AuthException("用户名至少 3 个字符。")
        If displayName.Length = 0 Then Throw New AuthException("请填写姓名。")
        ' The password is checked untrimmed, so spaces count toward the six-character minimum.
        If password Is Nothing OrElse password.Length < 6 Then Throw New AuthException("密码至少 6 位。")

        Using cn = Await OpenAsync()

            Try
                Using ins = New MySqlCommand(
                "INSERT INTO users (username, email, display_name, password_hash, created_by, is_admin, is_super_admin, is_active, is_self_registered) VALUES (@username, @email, @display, @hash, NULL, 0, 0, 1, 1)", cn)
                    ins.Parameters.AddWithValue("@username", username)
                    ' A null or whitespace-only email is stored as SQL NULL rather than an empty
                    ' string.
                    ins.Parameters.AddWithValue("@email", If(Not String.IsNullOrWhiteSpace(email), CObj(email), DBNull.Value))
                    ins.Parameters.AddWithValue("@display", displayName)
                    ins.Parameters.AddWithValue("@hash", PasswordHasher.Hash(password))
                    Await ins.ExecuteNonQueryAsync()
                    ' The id is read before WriteOrgLogAsync runs another command on the same
                    ' connection.
                    Dim newId As Long = ins.LastInsertedId
                    Await WriteOrgLogAsync(cn, Nothing, Nothing, newId, "account_register", $"用户注册：{username}", Nothing)
                    Return newId
                End Using
            Catch ex As MySqlException When ex.Number = 1062
                ' MySQL error 1062 is a duplicate-key violation, and this single message covers a
                ' clash on either username or email.
                Throw New AuthException("用户名或邮箱已被注册。")
            End Try
        End Using
    End Function

    ''' <summary>
    ''' 清理 1 年以上未登录的普通用户（非组织管理员，且未创建过用户或团队），连同其任务、团队及令牌等数据一并删除。
    ''' 返回清理条数。
    ''' </summary>
    Public Async Function PurgeInactiveUsersAsync() As Task(Of Integer)
        ' Ids are fully buffered and the reader is closed before the deletes run, because a MySQL
        ' connection cannot run commands while a reader is open.
        Dim ids As New List(Of Long)
        Using cn = Await OpenAsync()
            ' A user who never logged in falls back to created_at, so an account created thirteen
            ' months ago with no login is selected unless it administers an organization or
            ' created users or teams.
            Using q = New MySqlCommand("SELECT u.id FROM users u WHERE u.is_super_admin = 0 AND COALESCE(u.last_login_at, u.created_at) < DATE_SUB(NOW(), INTERVAL 1 YEAR) AND NOT EXISTS (SELECT 1 FROM organizations o WHERE o.admin_user_id = u.id) AND NOT EXISTS (SELECT 1 FROM users c WHERE c.created_by = u.id) AND NOT EXISTS (SELECT 1 FROM teams t WHERE t.created_by = u.id)", cn)
                Using rdr = Await q.ExecuteReaderAsync()
                    While Await rdr.ReadAsync()
                        ids.Add(Convert.ToInt64(rdr.GetValue(0)))
                    End While
                End Using
            End Using
            For Each uid In ids
                ' 安全阀：超管账号永不清理
                Dim sqls As String() = {
                    "DELETE FROM task_steps WHERE user_id = @id",
                    "UPDATE task_progress SET user_id = NULL WHERE user_id = @id",
                    "UPDATE tasks SET handler_id = NULL WHERE handler_id = @id",
                    "DELETE FROM tasks WHERE owner_id = @id",
                    "DELETE FROM team_requests WHERE user_id = @id OR created_by = @id OR responded_by = @id",
                    "DELETE FROM team_members WHERE user_id = @id",
                    "DELETE FROM team_managers WHERE user_id = @id",
                    "DELETE FROM auth_tokens WHERE user_id = @id",
                    "DELETE FROM users WHERE id = @id AND is_super_admin = 0"}
                ' Dependent rows go before the user row, while task progress and handled tasks
                ' keep their rows with the user reference set to NULL.
                For Each s In sqls
                    Using del = New MySqlCommand(s, cn)
                        del.Parameters.AddWithValue("@id", uid)
                        Await del.ExecuteNonQueryAsync()
                    End Using
                Next
            Next
        End Using
        ' This is the number of candidates found, not the number of user rows the final DELETE
        ' actually removed.
        Return ids.Count
    End Function

    Public Async Function ApplyForAdminAsync(userId As Long, reason As String) As Task
        Dim session = Await GetSessionAsync(userId)
        ' A missing session, meaning an unknown user, or a read-only session cannot apply.
        If session Is Nothing OrElse session.IsReadOnly Then Throw New AuthException("当前账号不能申请。")
        If session.IsAdmin Then Throw New AuthException("你已经是管理员。")
        Using cn = Await OpenAsync()
            Using dup = New MySqlCommand("SELECT COUNT(*) FROM admin_applications WHERE user_id = @id AND status = 'pending'", cn)
                dup.Parameters.AddWithValue("@id", userId)
                Dim pendingCount = Convert.ToInt32(Await dup.ExecuteScalarAsync())
                ' At most one pending application per user is allowed.
                If pendingCount > 0 Then Throw New AuthException("已有待审批的管理员申请。")
            End Using
            Using ins = New MySqlCommand("INSERT INTO admin_applications (user_id, reason) VALUES (@id, @reason)", cn)
                ins.Parameters.AddWithValue("@id", userId)
                ins.Parameters.AddWithValue("@reason", If(reason, "").Trim())
                Await ins.ExecuteNonQueryAsync()
                Dim newId As Long = ins.LastInsertedId
                ' The event is keyed to the new application id, not to the user id.
                Await WriteSystemTeamEventAsync(cn, "approval", "org_create_apply", newId,
                    "创建组织申请", If(reason, ""), userId)
            End Using
            Await WriteOrgLogAsync(cn, Nothing, Nothing, userId, "system_event", "创建组织申请：提交申请", Nothing)
        End Using
    End Function

End Class
