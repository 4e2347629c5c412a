' Deletes a user account after checking the caller's rights over it, and lists and saves a user's
' recurring notifications, using MySQL commands on connections from OpenAsync. Deletion reads the
' target row to decide whether it may be removed. It then clears or detaches every row tied to the
' target inside one transaction and logs the action before committing. Recurring events are listed
' per user in id order, with database nulls turned into defaults. They are saved by insert or
' update, with next_at recomputed at save time.
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports TxnFlow.Data

Partial Public NotInheritable Class AuthService

#Region "管理操作 (admin only)"

    ''' <summary>
    ''' 删除用户。
    ''' <para>admin：创建者=该admin的用户可删；</para>
    ''' <para>super_admin：可删所有用户（超级管理员除外）。</para>
    ''' <para>级联清除关联记录（步骤/任务/步骤进度/团队/自己创建的任务等）。</para>
    ''' </summary>
    Public Async Function DeleteUserAsync(adminUserId As Long, targetUserId As Long) As Task
        Await EnsureAdminWritableAsync(adminUserId)
        ' Self-deletion is refused for every caller, because this check comes before any role
        ' test.
        If targetUserId = adminUserId Then
            Throw New AuthException("不能删除自己。")
        End If

        Using conn As MySqlConnection = Await OpenAsync()

            ' 校验目标用户存在，不能删自助注册账号
            Dim isSuper As Boolean, creator As Long?, isSelfReg As Boolean
            Using cmd As New MySqlCommand(
                "SELECT created_by, is_super_admin, is_self_registered FROM users WHERE id = @id", conn, Nothing)

                cmd.Parameters.AddWithValue("@id", targetUserId)
                Using dr As MySqlDataReader = Await cmd.ExecuteReaderAsync()
                    If Not Await dr.ReadAsync() Then
                        Throw New AuthException("账号不存在。")
                    End If
                    ' A NULL created_by leaves creator empty, and a non-super admin can never
                    ' match that below, so only a super admin can delete such an account.
                    creator = If(dr.IsDBNull(0), CType(Nothing, Long?), Convert.ToInt64(dr.GetValue(0)))
                    isSuper = Convert.ToInt32(dr.GetValue(1)) = 1
                    isSelfReg = Convert.ToInt32(dr.GetValue(2)) = 1

                    If isSelfReg AndAlso Not Await IsSuperAdminAsync(adminUserId) Then Throw New AuthException("不能删除自助注册账号。")
                End Using
            End Using

            ' 超管账号不能被删
            If isSuper Then Throw New AuthException("不能删除超级管理员。")

            '创建者必须是自己
            If Not Await IsSuperAdminAsync(adminUserId) Then
                ' Non-super admins pass only when created_by equals their own id. For example,
                ' admin 7 may delete a user with created_by 7, but not one with created_by 8 or
                ' NULL.
                If Not creator.HasValue OrElse creator.Value <> adminUserId Then Throw New AuthException("只能删除自己创建的用户。")
            End If

            ' Step rows and owned tasks are deleted, while progress and handler references are set
            ' to NULL so other users' records survive. Team links and tokens are removed next, and
            ' the users row goes last, after every other listed table has been cleared of the id.
            Dim delStmts As String() = {
                 "DELETE FROM task_steps WHERE user_id = @id",
                 "UPDATE task_progress SET user_id = NULL WHERE user_id = @id",
                 "UPDATE tasks SET handler_id = NULL WHERE handler_id = @id",
                 "DELETE FROM tasks WHERE owner_id = @id",
                 "DELETE FROM team_requests WHERE user_id = @id OR created_by = @id OR responded_by = @id",
                 "DELETE FROM team_members WHERE user_id = @id",
                 "DELETE FROM team_managers WHERE user_id = @id",
                 "DELETE FROM auth_tokens WHERE user_id = @id",
                 "DELETE FROM users WHERE id = @id"
             }

            ' All statements share one transaction. If any of them throws, Commit is never reached
            ' and the uncommitted transaction is disposed without applying the earlier changes.
            Using trx = conn.BeginTransaction()
                For Each sql As String In delStmts
                    Using cmd As New MySqlCommand(sql, conn, trx)
                        cmd.Parameters.AddWithValue("@id", targetUserId)
                        Await cmd.ExecuteNonQueryAsync()
                    End Using
                Next

                ' The log entry is written before Commit, so a logging failure also leaves the
                ' deletions uncommitted.
                Await WriteOrgLogAsync(conn, Nothing, Nothing, adminUserId, "user_delete",
                        $"删除用户：{targetUserId}", Nothing)
                trx.Commit()
            End Using

        End Using
    End Function

#End Region

#Region "定期通知 (recurring events)"

    ''' <summary>列出用户的所有定期通知。</summary>
    Public Async Function ListRecurringEventsAsync(userId As Long) As Task(Of List(Of RecurringEventInfo))
        ' The list stays empty when the user has no events, and rows are appended in ascending id
        ' order.
        Dim list As New List(Of RecurringEventInfo)()
        Using conn As MySqlConnection = Await OpenAsync()
            Using cmd As New MySqlCommand(
                "SELECT id, user_id, title, content, frequency, time_of_day, weekday, day_of_month, month_of_year, " &
                "next_at, is_active, created_at FROM recurring_events " &
                "WHERE user_id = @user ORDER BY id", conn, Nothing)
                cmd.Parameters.AddWithValue("@user", userId)

                Using dr As MySqlDataReader = Await cmd.ExecuteReaderAsync()
                    While Await dr.ReadAsync()
                        Dim ev As New RecurringEventInfo()
                        ev.Id = Convert.ToInt64(dr.GetValue(0))
                        ev.UserId = Convert.ToInt64(dr.GetValue(1))
                        ev.Title = Convert.ToString(dr.GetValue(2))
                        ' A NULL content becomes an empty string, so callers never receive Nothing
                        ' for it.
                        ev.Content = If(dr.IsDBNull(3), "", Convert.ToString(dr.GetValue(3)))
                        ev.Frequency = Convert.ToString(dr.GetValue(4))
                        ' time_of_day is parsed from its string form, so "08:30:00" gives 8 h 30
                        ' min. A NULL falls back to 09:00.
                        ev.TimeOfDay = If(dr.IsDBNull(5), New TimeSpan(9, 0, 0),
                                                          TimeSpan.Parse(Convert.ToString(dr.GetValue(5))))
                        ' Weekday, day and month stay Nothing when NULL, which keeps "not set"
                        ' distinct from zero.
                        ev.Weekday = If(dr.IsDBNull(6), CType(Nothing, Integer?),
                                                          Convert.ToInt32(dr.GetValue(6)))
                        ev.DayOfMonth = If(dr.IsDBNull(7), CType(Nothing, Integer?),
                                                          Convert.ToInt32(dr.GetValue(7)))
                        ev.MonthOfYear = If(dr.IsDBNull(8), CType(Nothing, Integer?),
                                                          Convert.ToInt32(dr.GetValue(8)))
                        ev.NextAt = If(dr.IsDBNull(9), CType(Nothing, DateTime?),
                                                          Convert.ToDateTime(dr.GetValue(9)))
                        ev.IsActive = Convert.ToInt32(dr.GetValue(10)) = 1
                        ev.CreatedAt = Convert.ToDateTime(dr.GetValue(11))
                        list.Add(ev)
                    End While
                End Using
            End Using
        End Using
        Return list
    End Function

    ''' <summary>保存定期通知（id=0 新增；否则更新）。</summary>
    Public Async Function SaveRecurringEventAsync(ev As RecurringEventInfo) As Task
        ' A title made only of spaces, such as "   ", trims to length zero and is rejected before
        ' any connection is opened.
        If ev.Title Is Nothing OrElse ev.Title.Trim().Length = 0 Then
            Throw New AuthException("通知标题不能为空。")
        End If

        ' 服务端兜底计算 next_at
        Dim nextAt As DateTime = ComputeNextRecurring(ev, DateTime.Now)

        Using conn As MySqlConnection = Await OpenAsync()
            ' Id 0 selects an insert, and any other id updates the existing row.
            If ev.Id = 0 Then
                Using cmd As New MySqlCommand(
                    "INSERT INTO recurring_events (user_id, title, content, frequency, time_of_day, " &
                    "weekday, day_of_month, month_of_year, next_at, is_active) " &
                    "VALUES (@user, @title, @content, @freq, @time, @weekday, @day, @month, @next, 1)", conn, Nothing)
                    AddRecurringParams(cmd, ev)
                    ' @next comes from the value computed above rather than from ev, so the stored
                    ' next_at always reflects the time of saving.
                    cmd.Parameters.AddWithValue("@next", nextAt)
                    Await cmd.ExecuteNonQueryAsync()
                End Using
            Else
                ' The update always sets is_active to 1 and matches on both id and user_id. A
                ' missing id, or a row with a different user_id, therefore changes nothing and
                ' raises no error.
                Using cmd As New MySqlCommand(
                    "UPDATE recurring_events SET title=@title, content=@content, frequency=@freq, " &
                    "time_of_day=@time, weekday=@weekday, day_of_month=@day, month_of_year=@month, next_at=@next, is_active=1 " &
                    "WHERE id=@id AND user_id=@user", conn, Nothing)
                    AddRecurringParams(cmd, ev)
                    cmd.Parameters.AddWithValue("@next", nextAt)
                    cmd.Parameters.AddWithValue("@id", ev.Id)
                    Await cmd.ExecuteNonQueryAsync()
                End Using
            End If
        End Using
    End Function

#End Region

End Class
