' Creates and edits task rows for the signed-in user inside a database transaction, and writes a
' log entry in that same transaction so the row change and its history commit together. Both paths
' reduce the requested scope to team, organization or personal, then check the chosen team or
' organization against the session's memberships before any SQL runs. The reminder time from
' ComputeNextRemind goes to SQL, which drops it when there is no due date and moves a past time up
' to NOW(). Creation records the current user as both owner and handler. Editing reloads the
' stored row first and leaves status unchanged.
Imports TxnFlow.Data

Partial Public NotInheritable Class TaskRepository

    Public Async Function CreateTaskAsync(task As TaskItem) As Task(Of Long)
        EnsureSessionWritable()
        ' Any other value, including Nothing or a misspelling, becomes personal. Because the
        ' team-only check below runs after this, an unknown scope is also rejected for team-only
        ' accounts.
        Dim scope As String = If(task.Scope = "team", "team", If(task.Scope = "organization", "organization", "personal"))
        If _session.IsTeamOnly AndAlso scope = "personal" Then
            Throw New InvalidOperationException("该账号只能处理团队事件，不能建立个人事务。")
        End If
        Dim teamId As Long? = Nothing
        Dim orgId As Long? = Nothing
        If scope = "organization" Then
            If Not task.OrgId.HasValue OrElse Not _session.Organizations.Any(Function(c) c.Id = task.OrgId.Value) Then
                Throw New InvalidOperationException("请选择当前账号所属的组织。")
            End If
            orgId = task.OrgId
        End If
        If scope = "team" Then
            If Not task.TeamId.HasValue OrElse Not _session.TeamIds.Contains(task.TeamId.Value) Then
                Throw New InvalidOperationException("请选择当前账号所属的团队。")
            End If
            teamId = task.TeamId
            ' The team must also appear in the session's Teams list. A missing entry is refused in
            ' the same way as an expired team or organization.
            Dim ownerTeam = _session.Teams.FirstOrDefault(Function(c) c.Id = task.TeamId.Value)
            If ownerTeam Is Nothing OrElse ownerTeam.IsExpired OrElse ownerTeam.IsOrgExpired Then
                Throw New InvalidOperationException("该团队所属管理员已过期，只能查看。")
            End If
        End If
        Dim nextRemindAt = ComputeNextRemind(task.DueAt, task.RemindBeforeMinutes)
        ' The CASE clamps a past reminder. If @next is an hour ago, NOW() is stored, so the
        ' reminder is due at once. With no due date, next_remind_at is NULL whatever @next holds.
        Const sql =
            "INSERT INTO tasks (title, detail, priority, status, scope, owner_id, team_id, org_id, handler_id, due_at, remind_before_minutes, repeat_remind_minutes, next_remind_at, completed_at) " &
            "VALUES (@title, @detail, @priority, @status, @scope, @owner, @team, @org, @handler, @due, @before, @repeat, " &
            "CASE WHEN @due IS NULL THEN NULL WHEN @next < NOW() THEN NOW() ELSE @next END, " &
            "CASE WHEN @status = 'done' THEN NOW() ELSE NULL END); " &
            "SELECT LAST_INSERT_ID();"
        Dim newId As Long
        Using connection = Await OpenAsync(),
              tx = connection.BeginTransaction()
            Using cmd As New MySqlCommand(sql, connection, tx)
                cmd.Parameters.AddWithValue("@title", task.Title.Trim())
                cmd.Parameters.AddWithValue("@detail", ToDbValue(task.Detail))
                cmd.Parameters.AddWithValue("@priority", task.Priority)
                cmd.Parameters.AddWithValue("@status", task.Status)
                cmd.Parameters.AddWithValue("@scope", scope)
                ' The creator is stored as both owner and handler.
                cmd.Parameters.AddWithValue("@owner", _me)
                cmd.Parameters.AddWithValue("@team", If(teamId.HasValue, CObj(teamId.Value), DBNull.Value))
                cmd.Parameters.AddWithValue("@org", If(orgId.HasValue, CObj(orgId.Value), DBNull.Value))
                cmd.Parameters.AddWithValue("@handler", _me)
                cmd.Parameters.AddWithValue("@due", ToDbValue(task.DueAt))
                ' A negative lead time is stored as 0; for example, -10 becomes 0.
                cmd.Parameters.AddWithValue("@before", Math.Max(0, task.RemindBeforeMinutes))
                cmd.Parameters.AddWithValue("@repeat", If(task.RepeatRemindMinutes Is Nothing, CObj(DBNull.Value), CObj(task.RepeatRemindMinutes.Value)))
                cmd.Parameters.AddWithValue("@next", ToDbValue(nextRemindAt))
                newId = Convert.ToInt64(Await cmd.ExecuteScalarAsync())
            End Using
            ' The log entry shares the transaction, so if LogAsync throws, Commit is never reached
            ' and no task row is committed.
            Await LogAsync(connection, tx, newId, _me, "create", Nothing, task.Status,
                           If(scope = "team", "新建团队事务", If(scope = "organization", "新建组织事务", "新建个人事务")))
            tx.Commit()
            ' Id is assigned only after Commit, so a failed insert leaves the caller's object
            ' unchanged.
            task.Id = newId
            Return newId
        End Using
    End Function

    ''' <summary>
    ''' reminderChanged = True always recomputes next_remind_at. Otherwise the stored value is kept
    ''' unless both the old and new repeat intervals are set and differ.
    ''' </summary>
    Public Async Function UpdateTaskAsync(task As TaskItem, reminderChanged As Boolean) As Task
        ' This tests the raw Scope string before it is normalized below.
        If _session.IsTeamOnly AndAlso task.Scope = "personal" Then
            Throw New InvalidOperationException("该账号只能处理团队事务，不能修改个人事务。")
        End If
        Dim nextRemindAt = ComputeNextRemind(task.DueAt, task.RemindBeforeMinutes)
        Const sql =
            "UPDATE tasks SET title = @title, detail = @detail, priority = @priority, " &
            "scope = @scope, team_id = @team, org_id = @org, due_at = @due, " &
            "remind_before_minutes = @before, repeat_remind_minutes = @repeat, " &
            "next_remind_at = CASE WHEN @reset = 1 THEN " &
            "  (CASE WHEN @due IS NULL THEN NULL WHEN @next < NOW() THEN NOW() ELSE @next END) " &
            "  ELSE next_remind_at END, " &
            "updated_at = NOW() " &
            "WHERE id = @id AND deleted_at IS NULL"
        Using connection = Await OpenAsync(),
              tx = connection.BeginTransaction()
            ' The stored row is reloaded inside the transaction. A Nothing result is reported as
            ' missing or inaccessible.
            Dim current = Await GetTaskForUpdateAsync(connection, tx, task.Id)
            If current Is Nothing Then
                tx.Rollback()
                Throw New InvalidOperationException("事务不存在或无权访问。")
            End If
            EnsureWritableTask(current)
            ' Non-owners may edit other fields, but any difference in the scope string is refused.
            If current.OwnerId <> _me AndAlso task.Scope <> current.Scope Then
                tx.Rollback()
                Throw New InvalidOperationException("只有创建人可以修改事务的「个人/团队」范围。")
            End If
            Dim scope As String = If(task.Scope = "team", "team", If(task.Scope = "organization", "organization", "personal"))
            ' The ID for a scope not chosen stays Nothing and is written as NULL, so moving a task
            ' from team to personal clears team_id.
            Dim teamId As Long? = Nothing
            If scope = "team" Then
                If Not task.TeamId.HasValue OrElse Not _session.TeamIds.Contains(task.TeamId.Value) Then
                    tx.Rollback()
                    Throw New InvalidOperationException("请选择当前账号所属的团队。")
                End If
                teamId = task.TeamId
            End If
            Dim orgId As Long? = Nothing
            If scope = "organization" Then
                If Not task.OrgId.HasValue OrElse Not _session.Organizations.Any(Function(c) c.Id = task.OrgId.Value) Then
                    tx.Rollback()
                    Throw New InvalidOperationException("请选择当前账号所属的组织。")
                End If
                orgId = task.OrgId
            End If
            ' Examples: with reminderChanged False, stored repeat 30 and new 60 gives True, so
            ' @reset is 1. Stored 30 and new Nothing gives Nothing, which becomes 0 below, so the
            ' old next_remind_at is kept.
            Dim reset As Boolean? = If(reminderChanged,
                                       CType(True, Boolean?),
                                       If(current.RepeatRemindMinutes Is Nothing OrElse task.RepeatRemindMinutes Is Nothing,
                                          CType(Nothing, Boolean?),
                                          CType(current.RepeatRemindMinutes <> task.RepeatRemindMinutes, Boolean?)))
            Using cmd As New MySqlCommand(sql, connection, tx)
                cmd.Parameters.AddWithValue("@id", task.Id)
                cmd.Parameters.AddWithValue("@title", task.Title.Trim())
                cmd.Parameters.AddWithValue("@detail", ToDbValue(task.Detail))
                cmd.Parameters.AddWithValue("@priority", task.Priority)
                cmd.Parameters.AddWithValue("@scope", scope)
                cmd.Parameters.AddWithValue("@team", If(teamId.HasValue, CObj(teamId.Value), DBNull.Value))
                cmd.Parameters.AddWithValue("@org", If(orgId.HasValue, CObj(orgId.Value), DBNull.Value))
                cmd.Parameters.AddWithValue("@due", ToDbValue(task.DueAt))
                cmd.Parameters.AddWithValue("@before", Math.Max(0, task.RemindBeforeMinutes))
                cmd.Parameters.AddWithValue("@repeat", If(task.RepeatRemindMinutes Is Nothing, CObj(DBNull.Value), CObj(task.RepeatRemindMinutes.Value)))
                ' GetValueOrDefault turns Nothing into False, so an undecided reset keeps the
                ' current reminder.
                cmd.Parameters.AddWithValue("@reset", If(reset.GetValueOrDefault(), 1, 0))
                cmd.Parameters.AddWithValue("@next", ToDbValue(nextRemindAt))
                ' The affected-row count is not checked. A row soft-deleted after the reload
                ' matches nothing, and the method still logs and commits.
                Await cmd.ExecuteNonQueryAsync()
            End Using
            ' This UPDATE never touches status, so the stored status is logged as both the old and
            ' the new value.
            Await LogAsync(connection, tx, task.Id, _me, "update", current.Status, current.Status, "编辑事务")
            tx.Commit()
        End Using
    End Function

End Class
