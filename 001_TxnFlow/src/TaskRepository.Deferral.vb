Imports System.Threading
Imports TxnFlow.Data

Partial Public NotInheritable Class TaskRepository

    ''' <summary>把事务延后到指定时间。</summary>
    ''' <param name="extendDue">True = 同时把原截止时间顺延到 until；False = 只暂缓、保留原截止时间。</param>
    Public Async Function DeferTaskAsync(taskId As Long, until As Date, extendDue As Boolean, reason As String) As Task(Of TaskItem)
        ' The deferral target must be strictly later than the local clock, so a value equal to the
        ' current moment is rejected before any connection is opened.
        If until <= Date.Now Then Throw New ArgumentException("延后时间必须晚于当前时间。")
        Dim trimmedReason = If(reason, "").Trim()
        ' The reason is trimmed and capped at 500 characters, and an empty reason is stored as
        ' NULL.
        If trimmedReason.Length > 500 Then trimmedReason = trimmedReason.Substring(0, 500)
        Dim how = If(extendDue, "顺延截止时间", "仅暂缓处理")
        ' The time is formatted to the minute, so seconds in until do not appear in the history
        ' text, and the reason part is appended only when the trimmed reason is non-empty.
        Dim content = $"延后至 {until:yyyy-MM-dd HH:mm}（{how}）" &
                      If(trimmedReason.Length > 0, "；原因：" & trimmedReason, "")
        Using conn = Await OpenAsync()
            Using tx = conn.BeginTransaction()
                ' The task is read through the same connection and transaction as the writes
                ' below, so the status checks and the update work on the same row; a Nothing
                ' result aborts the call.
                Dim t = Await GetTaskForUpdateAsync(conn, tx, taskId)
                If t Is Nothing Then tx.Rollback() : Throw New InvalidOperationException("事务不存在或无权处理。")
                EnsureWritableTask(t)
                ' Completed tasks cannot be deferred, while CancelDeferAsync has no such check.
                If t.Status = "done" Then tx.Rollback() : Throw New InvalidOperationException("已完成的事务不能延后，请先重新打开。")
                ' Without extendDue the existing due time is kept, even when it is null.
                Dim newDue As Date? = t.DueAt
                If extendDue Then newDue = until
                ' next_remind_at is set to until, so the task resurfaces in GetDueRemindersAsync
                ' once the deferral ends; defer_count grows by one on each call, and the caller
                ' becomes the handler.
                Using cmd As New MySqlCommand(
                    "UPDATE tasks SET deferred_until = @until, defer_reason = @reason, " &
                    "deferred_at = NOW(), defer_count = defer_count + 1, handler_id = @handler, " &
                    "last_processed_at = NOW(), due_at = @due, next_remind_at = @until, updated_at = NOW() WHERE id = @id", conn, tx)
                    cmd.Parameters.AddWithValue("@id", taskId)
                    cmd.Parameters.AddWithValue("@until", until)
                    cmd.Parameters.AddWithValue("@reason", If(trimmedReason.Length = 0, DirectCast(DBNull.Value, Object), trimmedReason))
                    cmd.Parameters.AddWithValue("@handler", _me)
                    cmd.Parameters.AddWithValue("@due", ToDbValue(newDue))
                    Await cmd.ExecuteNonQueryAsync()
                End Using
                Using cmd As New MySqlCommand(
                    "INSERT INTO task_steps (task_id, user_id, content, status_before, status_after) " &
                    "VALUES (@task_id, @user_id, @content, @before, @after)", conn, tx)
                    cmd.Parameters.AddWithValue("@task_id", taskId)
                    cmd.Parameters.AddWithValue("@user_id", _me)
                    cmd.Parameters.AddWithValue("@content", content)
                    cmd.Parameters.AddWithValue("@before", t.Status)
                    ' Deferring never changes status, so the before and after values are equal.
                    cmd.Parameters.AddWithValue("@after", t.Status)
                    Await cmd.ExecuteNonQueryAsync()
                End Using
                ' The content can exceed 500 characters because the prefix is added to a reason of
                ' up to 500, so the logged copy is cut to its first 500 characters.
                Await LogAsync(conn, tx, taskId, _me, "defer", t.Status, t.Status,
                               content.Substring(0, Math.Min(500, content.Length)))
                ' Nothing is committed unless the update, the history step and the log all
                ' succeed.
                tx.Commit()
            End Using
        End Using
        ' The task is re-read after commit on a fresh connection, outside the transaction.
        Return Await GetTaskAsync(taskId)
    End Function

    ''' <summary>取消当前延后：任务回到正常提醒轨道。</summary>
    Public Async Function CancelDeferAsync(taskId As Long) As Task(Of TaskItem)
        Using conn = Await OpenAsync()
            Using tx = conn.BeginTransaction()
                Dim t = Await GetTaskForUpdateAsync(conn, tx, taskId)
                If t Is Nothing Then tx.Rollback() : Throw New InvalidOperationException("事务不存在或无权处理。")
                EnsureWritableTask(t)
                ' The reminder is rebuilt from due_at minus remind_before_minutes, but never
                ' earlier than now: a due time of 10:00 with 30 minutes gives 09:30, and if it is
                ' already 09:45 the result is 09:45, so it is due at once. defer_count and
                ' deferred_at are left unchanged.
                Using cmd As New MySqlCommand(
                    "UPDATE tasks SET deferred_until = NULL, defer_reason = NULL, " &
                    "next_remind_at = CASE WHEN status = 'done' THEN NULL " &
                    "  WHEN due_at IS NULL THEN NULL " &
                    "  ELSE GREATEST(DATE_SUB(due_at, INTERVAL remind_before_minutes MINUTE), NOW()) END, " &
                    "updated_at = NOW() WHERE id = @id", conn, tx)
                    cmd.Parameters.AddWithValue("@id", taskId)
                    Await cmd.ExecuteNonQueryAsync()
                End Using
                ' The status is unchanged, so the same value is logged as before and after.
                Await LogAsync(conn, tx, taskId, _me, "defer_cancel", t.Status, t.Status, "取消延后")
                tx.Commit()
            End Using
        End Using
        Return Await GetTaskAsync(taskId)
    End Function

    ''' <summary>取当前用户应催单的任务（下次提醒已到）。</summary>
    Public Async Function GetDueRemindersAsync(limit As Integer) As Task(Of List(Of TaskItem))
        Dim list As New List(Of TaskItem)
        ' A task is returned once its reminder time has passed and any deferral has ended. Rows
        ' whose joined expiry columns have passed are excluded. Personal tasks count only for
        ' their owner. Team tasks must pass VisibilitySql and be handled by the caller, or be
        ' unassigned and owned by the caller.
        Dim sql = $"SELECT {TaskColumns}{TaskFrom}" &
            "WHERE t.deleted_at IS NULL AND t.status <> 'done' " &
            "AND t.next_remind_at IS NOT NULL AND t.next_remind_at <= NOW() " &
            "AND (t.deferred_until IS NULL OR t.deferred_until <= NOW()) " &
            "AND NOT (t.scope = 'team' AND og.expires_at IS NOT NULL AND og.expires_at <= NOW()) " &
            "AND NOT (t.scope = 'team' AND tc.is_super_admin = 0 AND tc.admin_expires_at IS NOT NULL AND tc.admin_expires_at <= NOW()) " &
            "AND NOT ((ow.is_admin = 1 AND ow.is_super_admin = 0 AND ow.admin_expires_at IS NOT NULL AND ow.admin_expires_at <= NOW()) " &
            "  OR (oc.is_admin = 1 AND oc.is_super_admin = 0 AND oc.admin_expires_at IS NOT NULL AND oc.admin_expires_at <= NOW())) " &
            "AND ((t.scope = 'personal' AND t.owner_id = @me) OR " &
            $"     (t.scope = 'team' AND {VisibilitySql("t")} AND " &
            "      (t.handler_id = @me OR (t.handler_id IS NULL AND t.owner_id = @me)))) " &
            "ORDER BY t.next_remind_at LIMIT @limit"
        Using conn = Await OpenAsync()
            ' The query runs without a transaction, as a plain read.
            Using cmd As New MySqlCommand(sql, conn, Nothing)
                AddIdentity(cmd)
                ' A zero or negative limit still returns one row.
                cmd.Parameters.AddWithValue("@limit", Math.Max(1, limit))
                ' Rows arrive oldest reminder first, so the limit keeps the most overdue ones.
                Using r = Await cmd.ExecuteReaderAsync()
                    While Await r.ReadAsync()
                        list.Add(MapTask(r))
                    End While
                End Using
            End Using
        End Using
        Return list
    End Function

End Class
