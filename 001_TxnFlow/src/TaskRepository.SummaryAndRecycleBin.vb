' Reports task counts, lists soft-deleted tasks, restores one of them and permanently removes old
' deletions. The summary and the deleted list both filter rows through VisibilitySql on the
' identity that AddIdentity adds to the command. A restore runs in one transaction: it loads and
' checks the deleted row, clears deleted_at, recalculates the reminder, logs the action and
' commits.
Option Strict On
Option Explicit On
Imports System.Text
Imports TxnFlow.Data

Partial Public NotInheritable Class TaskRepository

    Public Async Function GetSummaryAsync() As Task(Of TaskSummary)
        Dim summary As New TaskSummary
        ' In MySQL a comparison gives 1 or 0, so each SUM counts matching rows; COALESCE turns the
        ' NULL sum over zero rows into 0. Overdue leaves out tasks that are still deferred.
        Dim sql = "SELECT COALESCE(SUM(t.status = 'todo'), 0), " &
              "COALESCE(SUM(t.status = 'doing'), 0), " &
              "COALESCE(SUM(t.status = 'done'), 0), " &
              "COALESCE(SUM(t.status <> 'done' AND t.due_at IS NOT NULL AND t.due_at < NOW() AND (t.deferred_until IS NULL OR t.deferred_until <= NOW())), 0), " &
              "COALESCE(SUM(t.status <> 'done' AND t.deferred_until > NOW()), 0) " &
              $"FROM tasks t WHERE t.deleted_at IS NULL AND {VisibilitySql("t")}"
        Using conn = Await OpenAsync(), cmd = New MySqlCommand(sql, conn, Nothing)
            AddIdentity(cmd)
            Using r = Await cmd.ExecuteReaderAsync()
                ' With no row, every count keeps its default value.
                If Await r.ReadAsync() Then
                    summary.Todo = Convert.ToInt32(r.GetValue(0))
                    summary.Doing = Convert.ToInt32(r.GetValue(1))
                    summary.Done = Convert.ToInt32(r.GetValue(2))
                    summary.Overdue = Convert.ToInt32(r.GetValue(3))
                    summary.Deferred = Convert.ToInt32(r.GetValue(4))
                End If
            End Using
        End Using
        Return summary
    End Function

    Public Async Function ListDeletedTasksAsync() As Task(Of List(Of TaskItem))
        Dim sql As New StringBuilder($"SELECT {TaskColumns}{TaskFrom}WHERE t.deleted_at IS NOT NULL")
        ' Super admins see every deleted task; other users see only visible tasks or tasks they
        ' own.
        If Not _session.IsSuperAdmin Then sql.Append(" AND (").Append(VisibilitySql("t")).Append(" OR t.owner_id = @me)")
        ' Newest deletions come first, and id breaks ties.
        sql.Append(" ORDER BY t.deleted_at DESC, t.id DESC")
        Dim list As New List(Of TaskItem)
        Using conn = Await OpenAsync(),
          cmd = New MySqlCommand(sql.ToString(), conn, Nothing)
            AddIdentity(cmd)
            Using reader = Await cmd.ExecuteReaderAsync()
                While Await reader.ReadAsync()
                    list.Add(MapTask(reader))
                End While
            End Using
        End Using
        Return list
    End Function

    Public Async Function RestoreTaskAsync(id As Long) As Task
        EnsureSessionWritable()
        Using conn = Await OpenAsync(),
          tx = conn.BeginTransaction()
            Dim existing = Await GetDeletedTaskForUpdateAsync(conn, tx, id)
            ' Nothing means no deleted row was returned for this id, so the transaction is rolled
            ' back before the error is thrown.
            If existing Is Nothing Then
                tx.Rollback()
                Throw New InvalidOperationException("已删除事务不存在或无权访问。")
            End If
            ' Only the owner or an admin may restore a task.
            If existing.OwnerId <> _me AndAlso Not _session.IsAdmin Then
                tx.Rollback()
                Throw New InvalidOperationException("只有创建人或管理员可以恢复该事务。")
            End If
            ' Example: due 10:00 with 30 minutes' notice gives 9:30 when it is now 9:00, and 9:45
            ' when it is now 9:45. The deleted_at check skips rows that were already restored.
            Using cmd As New MySqlCommand("UPDATE tasks SET deleted_at = NULL, updated_at = NOW(), " &
                                           "next_remind_at = CASE " &
                                           "WHEN status = 'done' THEN NULL " &
                                           "  WHEN due_at IS NULL THEN NULL " &
                                           "  WHEN due_at < NOW() THEN NOW() " &
                                           "  ELSE GREATEST(DATE_SUB(due_at, INTERVAL remind_before_minutes MINUTE), NOW()) END " &
                                           "WHERE id = @id AND deleted_at IS NOT NULL",
                                          conn, tx)
                cmd.Parameters.AddWithValue("@id", id)
                Await cmd.ExecuteNonQueryAsync()
            End Using
            ' Restoring does not change the status, so the old and new status are the same.
            Await LogAsync(conn, tx, id, _me, "restore", existing.Status, existing.Status, "恢复事务")
            tx.Commit()
        End Using
    End Function

    Public Async Function PurgeExpiredDeletedAsync() As Task(Of Integer)
        Dim affected As Integer
        ' No identity or visibility filter is applied, so this purges deletions older than one
        ' year for all users and returns the number of rows removed.
        Using conn = Await OpenAsync(), cmd = New MySqlCommand("DELETE FROM tasks WHERE deleted_at IS NOT NULL AND deleted_at < DATE_SUB(NOW(), INTERVAL 1 YEAR)", conn, Nothing)
            affected = Await cmd.ExecuteNonQueryAsync()
        End Using
        Return affected
    End Function

End Class
