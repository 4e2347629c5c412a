' Records handling replies on tasks and soft-deletes tasks, each within one database transaction
' that loads the task through GetTaskForUpdateAsync and checks it with EnsureWritableTask before
' writing. AddStepAsync validates the input, enforces status order for non-exempt callers, inserts
' a step row, updates the task's status, handler and reminder schedule, logs, commits, and then
' reloads the task. DeleteTaskAsync allows only the owner or an admin, clears the reminder and
' deferral fields, and logs.
Imports TxnFlow.Data

Partial Public NotInheritable Class TaskRepository

    ''' <summary>发表处理回复；若状态发生变更则推进事务状态。</summary>
    Public Async Function AddStepAsync(taskId As Long, content As String,
                                       newStatus As String) As Task(Of TaskItem)
        ' A null content becomes empty, and trimming runs before the length checks, so
        ' whitespace-only input is rejected; text over 1000 characters is cut rather than refused.
        content = If(content, "").Trim()
        If content.Length = 0 Then Throw New ArgumentException("请填写处理内容。", NameOf(content))
        If content.Length > 1000 Then content = content.Substring(0, 1000)
        ' The status is validated before any connection opens, so bad input costs no database
        ' work.
        If Not TaskStatuses.IsValid(newStatus) Then Throw New ArgumentException("无效的事务状态。", NameOf(newStatus))

        Using con = Await OpenAsync()
            Using tx = con.BeginTransaction()
                Dim t = Await GetTaskForUpdateAsync(con, tx, taskId)
                ' One message covers both a missing task and a task the caller may not handle.
                If t Is Nothing Then
                    tx.Rollback()
                    Throw New InvalidOperationException("事务不存在或无权处理。")
                End If
                EnsureWritableTask(t)
                ' 状态变更校验：超级管理员及所属团队的组织/团队负责人不受顺序限制
                If newStatus <> t.Status Then
                    ' Super admins are exempt outright; other callers become exempt only through
                    ' the team query below, and a task with no TeamId leaves them bound by the
                    ' order rule.
                    Dim exemptFromOrder = _session.IsSuperAdmin
                    If Not exemptFromOrder AndAlso t.TeamId IsNot Nothing Then
                        Using ck As New MySqlCommand(
                            "SELECT COUNT(*) FROM teams t JOIN organizations o ON o.id = t.org_id " &
                            "WHERE t.id = @team AND (o.admin_user_id = @me " &
                            "OR EXISTS (SELECT 1 FROM org_admins a WHERE a.org_id = o.id AND a.user_id = @me) " &
                            "OR EXISTS (SELECT 1 FROM team_managers m WHERE m.team_id = t.id AND m.user_id = @me))",
                            con, tx)
                            ck.Parameters.AddWithValue("@team", t.TeamId.Value)
                            ck.Parameters.AddWithValue("@me", _me)
                            ' The count is positive when the caller is the team's organization
                            ' admin_user_id, is listed in org_admins for that organization, or is
                            ' a manager of the team.
                            exemptFromOrder = Convert.ToInt32(Await ck.ExecuteScalarAsync()) > 0
                        End Using
                    End If
                    ' 其他人禁止“回退”，也不可跳过中间阶段
                    If Not exemptFromOrder Then
                        ' The new rank must be exactly one above the current rank: rank 1 to 2
                        ' passes, while 1 to 3 or 2 to 1 throws. A reply that keeps the status
                        ' skips this check entirely.
                        If StatusRank(newStatus) <> StatusRank(t.Status) + 1 Then
                            Throw New InvalidOperationException(
                                "只能按待处理、进行中、已完成顺序推进，不能回退或跳过。")
                        End If
                    End If
                End If

                Using s As New MySqlCommand(
                    "INSERT INTO task_steps (task_id, user_id, content, status_before, status_after) " &
                    "VALUES (@task_id, @user_id, @content, @before, @after)", con, tx)
                    s.Parameters.AddWithValue("@task_id", taskId)
                    s.Parameters.AddWithValue("@user_id", _me)
                    s.Parameters.AddWithValue("@content", content)
                    ' t was read before the update, so status_before holds the pre-change status.
                    s.Parameters.AddWithValue("@before", t.Status)
                    s.Parameters.AddWithValue("@after", newStatus)
                    Await s.ExecuteNonQueryAsync()
                End Using

                ' 原事务已完成或没有待发提醒时，重新排期提醒
                Dim resetReminder As Integer = If(t.Status <> "done" AndAlso t.NextRemindAt IsNot Nothing, 0, 1)

                ' Every step clears any deferral. completed_at keeps its first completion time on
                ' a done status and is cleared otherwise. When resetReminder is 1, a due time of
                ' 10:00 with 30 reminder minutes gives 09:30, or NOW() if 09:30 has already
                ' passed; when it is 0, the pending reminder is kept.
                Using u As New MySqlCommand(
                    "UPDATE tasks SET status = @status, handler_id = @handler, " &
                    "last_processed_at = NOW(), deferred_until = NULL, defer_reason = NULL, " &
                    "completed_at = CASE WHEN @status = 'done' THEN IFNULL(completed_at, NOW()) ELSE NULL END, " &
                    "next_remind_at = CASE WHEN @status = 'done' THEN NULL " &
                    "  WHEN due_at IS NULL THEN NULL " &
                    "  WHEN @reset = 1 THEN GREATEST(DATE_SUB(due_at, INTERVAL remind_before_minutes MINUTE), NOW()) " &
                    "  ELSE next_remind_at END, " &
                    "updated_at = NOW() WHERE id = @id", con, tx)
                    u.Parameters.AddWithValue("@id", taskId)
                    u.Parameters.AddWithValue("@status", newStatus)
                    u.Parameters.AddWithValue("@handler", _me)
                    u.Parameters.AddWithValue("@reset", resetReminder)
                    Await u.ExecuteNonQueryAsync()
                End Using

                ' The log detail is capped at 500 characters, half of the stored step content.
                Await LogAsync(con, tx, taskId, _me, "step", t.Status, newStatus,
                               content.Substring(0, Math.Min(500, content.Length)))
                tx.Commit()
            End Using
        End Using

        ' The task is reread on a fresh connection after commit, so the result reflects the
        ' committed row.
        Return Await GetTaskAsync(taskId)
    End Function

    ' ========== 删除（仅创建人或管理员；逻辑删除）==========

    Public Async Function DeleteTaskAsync(id As Long) As Task
        Using con = Await OpenAsync()
            Using tx = con.BeginTransaction()
                Dim t = Await GetTaskForUpdateAsync(con, tx, id)
                If t Is Nothing Then
                    tx.Rollback()
                    Throw New InvalidOperationException("事务不存在或无权访问。")
                End If
                EnsureWritableTask(t)
                ' The writability check runs before ownership, and IsAdmin, not IsSuperAdmin,
                ' grants deletion here.
                If t.OwnerId <> _me AndAlso Not _session.IsAdmin Then
                    tx.Rollback()
                    Throw New InvalidOperationException("只有创建人或管理员可以删除该事务。")
                End If

                ' The row is kept and only stamped, and the deleted_at IS NULL guard turns a
                ' repeated delete into a no-op update.
                Using cmd As New MySqlCommand(
                    "UPDATE tasks SET deleted_at = NOW(), next_remind_at = NULL, " &
                    "deferred_until = NULL, updated_at = NOW() " &
                    "WHERE id = @id AND deleted_at IS NULL", con, tx)
                    cmd.Parameters.AddWithValue("@id", id)
                    Await cmd.ExecuteNonQueryAsync()
                End Using

                ' The new status is logged as Nothing because a deleted task has no following
                ' status.
                Await LogAsync(con, tx, id, _me, "delete", t.Status, Nothing, "删除事务")
                tx.Commit()
            End Using
        End Using
    End Function

End Class
