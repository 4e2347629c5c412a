' Records reminders and snoozes on tasks and reads a task's step and progress history. Each writer
' opens a connection and transaction, updates tasks rows, then writes a log entry through LogAsync
' on the same connection and transaction, so the update and its log commit together. Each reader
' runs one query joined to tasks that drops deleted tasks and adds the VisibilitySql filter, calls
' AddIdentity on the command, and returns at most 500 rows, newest first.
Imports TxnFlow.Data

Partial Public NotInheritable Class TaskRepository

    Public Async Function MarkRemindedAsync(task As TaskItem, note As String) As Task
        ' The task's own repeat interval wins. The session default is used only when the task has
        ' none.
        Dim minutes = If(task.RepeatRemindMinutes, _session.RepeatRemindMinutes)
        ' A zero or negative interval becomes 1, so the next reminder always lands in the future.
        minutes = Math.Max(1, minutes)
        Using conn = Await OpenAsync()
            Using tx = conn.BeginTransaction()
                ' A future due time becomes the next reminder; otherwise it is now plus the
                ' interval, e.g. a passed due time with 30 minutes gives now + 30. Assigning
                ' updated_at to itself keeps a reminder from counting as an edit if that column
                ' auto-updates.
                Using cmd As New MySqlCommand("UPDATE tasks SET last_remind_at = NOW(), next_remind_at = CASE WHEN due_at IS NOT NULL AND due_at > NOW() THEN due_at   ELSE DATE_ADD(NOW(), INTERVAL @repeat MINUTE) END, updated_at = updated_at WHERE id = @id AND deleted_at IS NULL AND status <> 'done'", conn, tx)
                    cmd.Parameters.AddWithValue("@id", task.Id)
                    cmd.Parameters.AddWithValue("@repeat", minutes)
                    Await cmd.ExecuteNonQueryAsync()
                End Using
                ' The log is written even when the update matched no row, such as a done or
                ' deleted task. It has no acting user, and a blank note gets a fixed default.
                Await LogAsync(conn, tx, task.Id, Nothing, "remind",
                               Nothing, Nothing, If(String.IsNullOrWhiteSpace(note), "系统自动提醒", note))
                tx.Commit()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Every id shares one transaction, so an exception before Commit leaves the whole batch
    ''' uncommitted.
    ''' </summary>
    Public Async Function SnoozeAsync(ids As IEnumerable(Of Long), minutes As Integer, note As String) As Task
        minutes = Math.Max(1, minutes)
        Using conn = Await OpenAsync()
            Using tx = conn.BeginTransaction()
                For Each id In ids
                    Dim item = Await GetTaskForUpdateAsync(conn, tx, id)
                    ' Ids with no matching task are skipped silently, not treated as errors.
                    If item Is Nothing Then Continue For
                    EnsureWritableTask(item)
                    ' Both the reminder and the deferral end move to the same time, e.g. 15
                    ' minutes at 10:00 gives 10:15 for both.
                    Using cmd As New MySqlCommand("UPDATE tasks SET next_remind_at = DATE_ADD(NOW(), INTERVAL @minutes MINUTE), deferred_until = DATE_ADD(NOW(), INTERVAL @minutes MINUTE), defer_reason = '稍后提醒', deferred_at = NOW(), updated_at = updated_at WHERE id = @id AND deleted_at IS NULL AND status <> 'done'", conn, tx)
                        cmd.Parameters.AddWithValue("@id", id)
                        cmd.Parameters.AddWithValue("@minutes", minutes)
                        Await cmd.ExecuteNonQueryAsync()
                    End Using
                    ' Unlike MarkRemindedAsync, the snooze is logged under the current user.
                    Await LogAsync(conn, tx, id, _me, "snooze", Nothing, Nothing,
                                   If(String.IsNullOrWhiteSpace(note), $"稍后 {minutes} 分钟提醒", note))
                Next
                tx.Commit()
            End Using
        End Using
    End Function

    Public Async Function GetStepsAsync(taskId As Long) As Task(Of List(Of TaskStep))
        Dim result As New List(Of TaskStep)
        ' The inner join on users drops steps whose user row is missing, which keeps display_name
        ' non-null for GetString.
        Dim sql = "SELECT s.id, s.task_id, s.user_id, u.display_name, s.content, s.status_before, s.status_after, s.created_at " &
                  "FROM task_steps s INNER JOIN users u ON u.id = s.user_id INNER JOIN tasks t ON t.id = s.task_id " &
                  $"WHERE s.task_id = @id AND t.deleted_at IS NULL AND {VisibilitySql("t")} " &
                  "ORDER BY s.created_at DESC, s.id DESC LIMIT 500"
        Using conn = Await OpenAsync()
            Using cmd As New MySqlCommand(sql, conn, Nothing)
                cmd.Parameters.AddWithValue("@id", taskId)
                AddIdentity(cmd)
                Using r = Await cmd.ExecuteReaderAsync()
                    While Await r.ReadAsync()
                        result.Add(New TaskStep With {
                            .Id = r.GetInt64(0),
                            .TaskId = r.GetInt64(1),
                            .UserId = r.GetInt64(2),
                            .UserName = r.GetString(3),
                            .Content = r.GetString(4),
                            .StatusBefore = GetNullableString(r, 5),
                            .StatusAfter = GetNullableString(r, 6),
                            .CreatedAt = r.GetDateTime(7)})
                    End While
                End Using
            End Using
        End Using
        ' An empty list comes back when the task is missing, deleted or not visible.
        Return result
    End Function

    Public Async Function GetProgressAsync(taskId As Long) As Task(Of List(Of ProgressEntry))
        Dim result As New List(Of ProgressEntry)
        ' The left join keeps entries with no matching user, so UserId and UserName may be null.
        Dim sql = "SELECT p.id, p.task_id, p.user_id, u.display_name, p.action, p.from_status, p.to_status, p.note, p.created_at " &
                  "FROM task_progress p LEFT JOIN users u ON u.id = p.user_id INNER JOIN tasks t ON t.id = p.task_id " &
                  $"WHERE p.task_id = @id AND t.deleted_at IS NULL AND {VisibilitySql("t")} " &
                  "ORDER BY p.created_at DESC, p.id DESC LIMIT 500"
        Using conn = Await OpenAsync()
            Using cmd As New MySqlCommand(sql, conn, Nothing)
                cmd.Parameters.AddWithValue("@id", taskId)
                AddIdentity(cmd)
                Using r = Await cmd.ExecuteReaderAsync()
                    While Await r.ReadAsync()
                        result.Add(New ProgressEntry With {
                            .Id = r.GetInt64(0),
                            .TaskId = r.GetInt64(1),
                            .UserId = GetNullableLong(r, 2),
                            .UserName = GetNullableString(r, 3),
                            .Action = r.GetString(4),
                            .FromStatus = GetNullableString(r, 5),
                            .ToStatus = GetNullableString(r, 6),
                            .Note = GetNullableString(r, 7),
                            .CreatedAt = r.GetDateTime(8)})
                    End While
                End Using
            End Using
        End Using
        Return result
    End Function

End Class
