' Reads, changes and removes wallpaper task rows in MySQL, always scoped to the creating user.
' Each method opens its own connection, and every statement filters on creator_id, so a caller
' only sees or alters its own tasks. ListAsync turns joined rows into WallpaperTaskDisplay
' objects. UpdateAsync first resolves the chosen team's organisation and then rewrites the task
' with it.
Imports TxnFlow.Data

Public NotInheritable Class WallpaperTaskStore

        Public Shared Async Function ListAsync(creatorId As Long) As Task(Of List(Of WallpaperTaskDisplay))
            Dim list As New List(Of WallpaperTaskDisplay)()
            Using conn As New MySqlConnection(AppConst.ConnectionString)
                Await conn.OpenAsync()
                ' Inner joins drop any task whose target user or wallpaper row is missing. The
                ' left join keeps tasks without a team, and IFNULL gives those a dash as their
                ' team name. Rows come back latest due time first.
                Using cmd As New MySqlCommand("SELECT w.id,w.target_user_id,u.display_name,w.wallpaper_id,wp.name,w.due_at,w.end_at,w.status,IFNULL(t.name,'—'),w.team_id " & "FROM wallpaper_tasks w " & "JOIN users u ON u.id = w.target_user_id " & "JOIN user_wallpapers wp ON wp.id = w.wallpaper_id " & "LEFT JOIN teams t ON t.id = w.team_id " & "WHERE w.creator_id = @me ORDER BY w.due_at DESC", conn, Nothing)
                    cmd.Parameters.AddWithValue("@me", creatorId)
                    Using r = Await cmd.ExecuteReaderAsync()
                        While Await r.ReadAsync()
                            ' The ordinals below must follow the SELECT column order, so any
                            ' change to the query's columns needs matching index changes here.
                            ' Nullable end_at and team_id are checked with IsDBNull, so an absent
                            ' value becomes Nothing instead of failing conversion.
                            list.Add(New WallpaperTaskDisplay() With {
                                .Id = Convert.ToInt64(r.GetValue(0)),
                                .TargetUserId = Convert.ToInt64(r.GetValue(1)),
                                .TargetName = Convert.ToString(r.GetValue(2)),
                                .WallpaperId = Convert.ToInt64(r.GetValue(3)),
                                .WallpaperName = Convert.ToString(r.GetValue(4)),
                                .DueAt = Convert.ToDateTime(r.GetValue(5)),
                                .EndAt = If(r.IsDBNull(6), CType(Nothing, Date?), Convert.ToDateTime(r.GetValue(6))),
                                .Status = Convert.ToString(r.GetValue(7)),
                                .TeamName = Convert.ToString(r.GetValue(8)),
                                .TeamId = If(r.IsDBNull(9), CType(Nothing, Long?), Convert.ToInt64(r.GetValue(9)))
                            })
                        End While
                    End Using
                End Using
            End Using

            Return list
        End Function

        Public Shared Async Function UpdateAsync(callerId As Long, taskId As Long, teamId As Long, targetId As Long, wallpaperId As Long, dueAt As Date, endAt As Date?) As Task
            ' The end must be strictly later than the due time: due 10:00 with end 10:00 throws. A
            ' null end describes an open-ended task and skips this check.
            If endAt.HasValue AndAlso endAt.Value <= dueAt Then Throw New InvalidOperationException("结束时间必须晚于开始时间。")
            Using conn As New MySqlConnection(AppConst.ConnectionString)
                Await conn.OpenAsync()
                Dim orgObj As Object
                ' Only a team without a deleted_at mark is accepted, and its org_id is later
                ' written into the task so the task's organisation follows its team.
                Using orgCmd As New MySqlCommand("SELECT org_id FROM teams WHERE id=@team AND deleted_at IS NULL", conn, Nothing)
                    orgCmd.Parameters.AddWithValue("@team", teamId)
                    orgObj = Await orgCmd.ExecuteScalarAsync()

                    ' An unknown team, a soft-deleted team or a null org_id stops the call here,
                    ' before any row is changed.
                    If orgObj Is Nothing OrElse orgObj Is DBNull.Value Then Throw New InvalidOperationException("团队不存在。")
                    ' Every successful update forces status back to active. The creator_id
                    ' condition means a task owned by someone else matches no row.
                    Using cmd As New MySqlCommand("UPDATE wallpaper_tasks SET team_id=@team,org_id=@org,target_user_id=@target,wallpaper_id=@wall,due_at=@due,end_at=@end,status='active' " & "WHERE id=@id AND creator_id=@me", conn, Nothing)
                        cmd.Parameters.AddWithValue("@team", teamId)
                        cmd.Parameters.AddWithValue("@org", orgObj)
                        cmd.Parameters.AddWithValue("@target", targetId)
                        cmd.Parameters.AddWithValue("@wall", wallpaperId)
                        cmd.Parameters.AddWithValue("@due", dueAt)
                        ' A missing end time is sent as DBNull, so end_at is stored as NULL.
                        cmd.Parameters.AddWithValue("@end", If(endAt.HasValue, CType(endAt.Value, Object), DBNull.Value))
                        cmd.Parameters.AddWithValue("@id", taskId)
                        cmd.Parameters.AddWithValue("@me", callerId)
                        Dim affected = Await cmd.ExecuteNonQueryAsync()
                        ' Zero affected rows covers both an unknown task id and a task of another
                        ' creator, and both are reported with the same message.
                        If affected = 0 Then Throw New InvalidOperationException("壁纸事务不存在或无权修改。")
                    End Using
                End Using
            End Using
        End Function

        Public Shared Async Function DeleteAsync(callerId As Long, taskId As Long) As Task
            Using conn As New MySqlConnection(AppConst.ConnectionString)
                Await conn.OpenAsync()
                ' The creator_id condition limits deletion to the caller's own task. An id that
                ' matches nothing simply deletes no row.
                Using cmd As New MySqlCommand("DELETE FROM wallpaper_tasks WHERE id=@id AND creator_id=@me", conn, Nothing)
                    cmd.Parameters.AddWithValue("@id", taskId)
                    cmd.Parameters.AddWithValue("@me", callerId)
                    Await cmd.ExecuteNonQueryAsync()
                End Using
            End Using
        End Function
    End Class
