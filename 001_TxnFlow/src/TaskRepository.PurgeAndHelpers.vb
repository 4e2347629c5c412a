' Provides the database plumbing for the task repository against MariaDB: permanently deleting
' trashed tasks, reading one task row with a lock, opening connections, describing the server and
' writing audit rows. The locked reads and LogAsync take the caller's open connection and
' transaction, so the caller must begin the transaction first and commit or roll back afterwards.
' Visibility filters depend on session flags and are built by VisibilitySql, while AddIdentity
' binds the identity parameters on each command.
Imports System.Net.WebSockets
Imports TxnFlow.Data

Partial Public NotInheritable Class TaskRepository

    ' ================================================================
    '  删除 / 彻底删除
    ' ================================================================

    ''' <summary>彻底删除事务（仅删除在回收站中的事务）。</summary>
    Public Async Function PurgeDeletedTaskAsync(id As Long) As Task
        ' The role check runs before any connection is opened, so a refused call never touches the
        ' database.
        If Not _session.IsSuperAdmin Then
            Throw New InvalidOperationException("只有超级管理员可以彻底删除事务。")
        End If
        Using conn = Await OpenAsync()
            ' The deleted_at condition limits purging to rows already in the recycle bin; a live
            ' or unknown id deletes nothing and raises no error, because the affected row count is
            ' ignored.
            Using cmd As New MySqlCommand("DELETE FROM tasks WHERE id = @id AND deleted_at IS NOT NULL", conn, Nothing)
                cmd.Parameters.AddWithValue("@id", id)
                Await cmd.ExecuteNonQueryAsync()
            End Using
        End Using
    End Function

    ''' <summary>在事务内获取已删除的事务。</summary>
    Private Async Function GetDeletedTaskForUpdateAsync(conn As MySqlConnection, tx As MySqlTransaction, id As Long) As Task(Of TaskItem)
        ' Non-super-admins may reach a trashed task if it is visible to them or they own it, and
        ' team-only sessions also require a team. No matching row yields Nothing.
        Dim sql = $"SELECT {TaskColumns}{TaskFrom}WHERE t.id = @id AND t.deleted_at IS NOT NULL"
        If _session.IsTeamOnly Then
            sql &= " AND t.team_id IS NOT NULL"
        End If
        If Not _session.IsSuperAdmin Then
            sql &= $" AND ({VisibilitySql("t")} OR t.owner_id = @me)"
        End If
        ' FOR UPDATE locks the matched row inside tx until the transaction ends, so a competing
        ' locked read of the same row waits instead of working on a stale copy.
        sql &= " FOR UPDATE"
        Using cmd As New MySqlCommand(sql, conn, tx)
            cmd.Parameters.AddWithValue("@id", id)
            AddIdentity(cmd)
            Using reader = Await cmd.ExecuteReaderAsync()
                If Await reader.ReadAsync() Then Return MapTask(reader)
            End Using
        End Using
        Return Nothing
    End Function

    ' ================================================================
    '  日志 / 连接 / 杂项
    ' ================================================================

    ''' <summary>打开数据库连接。</summary>
    Private Async Function OpenAsync() As Task(Of MySqlConnection)
        Dim conn As New MySqlConnection(_connectionString)
        ' On a failed open the connection is disposed before the exception is rethrown; on success
        ' the caller owns the connection and must dispose it.
        Try
            Await conn.OpenAsync()
            Return conn
        Catch
            conn.Dispose()
            Throw
        End Try
    End Function

    ''' <summary>获取服务器信息（版本、库名、用户）。</summary>
    Public Async Function GetServerInfoAsync() As Task(Of String)
        Using conn = Await OpenAsync()
            Using cmd As New MySqlCommand("SELECT VERSION(), DATABASE(), CURRENT_USER(), NOW()", conn, Nothing)
                Using reader = Await cmd.ExecuteReaderAsync()
                    If Await reader.ReadAsync() Then
                        ' Columns are read by position, matching the SELECT order, and the server
                        ' time is formatted down to seconds.
                        Return $"MariaDB {reader.GetString(0)} · 库 {reader.GetString(1)} · 账号 {reader.GetString(2)} · 服务器时间 {reader.GetDateTime(3):yyyy-MM-dd HH:mm:ss}"
                    End If
                End Using
            End Using
        End Using
        Return "未知"
    End Function

    ''' <summary>在事务内获取未删除的事务（用于更新）。</summary>
    Private Async Function GetTaskForUpdateAsync(conn As MySqlConnection, tx As MySqlTransaction, id As Long) As Task(Of TaskItem)
        ' Unlike the trashed-task read, visibility applies even to super admins and there is no
        ' owner exception.
        Dim sql = $"SELECT {TaskColumns}{TaskFrom}WHERE t.id = @id AND t.deleted_at IS NULL AND {VisibilitySql("t")}"
        sql &= If(_session.IsTeamOnly, " AND t.team_id IS NOT NULL", "") & " FOR UPDATE"
        Using cmd As New MySqlCommand(sql, conn, tx)
            cmd.Parameters.AddWithValue("@id", id)
            AddIdentity(cmd)
            Using reader = Await cmd.ExecuteReaderAsync()
                If Await reader.ReadAsync() Then Return MapTask(reader)
            End Using
        End Using
        Return Nothing
    End Function

    ' ================================================================
    '  审计
    ' ================================================================

    Private Async Function LogAsync(conn As MySqlConnection, tx As MySqlTransaction,
        taskId As Long, userId As Long?, action As String,
        fromStatus As String, toStatus As String, note As String) As Task
        Using cmd As New MySqlCommand("INSERT INTO task_progress (task_id, user_id, action, from_status, to_status, note) VALUES (@task_id, @user_id, @action, @from_status, @to_status, @note)", conn, tx)
            cmd.Parameters.AddWithValue("@task_id", taskId)
            ' A missing user id is stored as NULL through DBNull rather than as a number.
            cmd.Parameters.AddWithValue("@user_id", If(userId.HasValue, CType(userId.Value, Object), DBNull.Value))
            cmd.Parameters.AddWithValue("@action", action)
            cmd.Parameters.AddWithValue("@from_status", ToDbValue(fromStatus))
            cmd.Parameters.AddWithValue("@to_status", ToDbValue(toStatus))
            cmd.Parameters.AddWithValue("@note", ToDbValue(note))
            Await cmd.ExecuteNonQueryAsync()
        End Using
    End Function

End Class
