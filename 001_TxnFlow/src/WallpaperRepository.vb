Imports TxnFlow.Data

''' <summary>
''' 壁纸文件库和壁纸事务的数据访问。
''' </summary>
Public NotInheritable Class WallpaperRepository

    ''' <summary>
    ''' Upper limit on the stored array in bytes: 2 * 1024 * 1024 = 2,097,152. A 2,097,152-byte
    ''' array passes, and a 2,097,153-byte array is rejected below.
    ''' </summary>
    Private Const MaxBytes As Integer = 2 * 1024 * 1024

    ''' <summary>上传壁纸（≤2MB，每人保留最新 2 个）。</summary>
    Public Shared Async Function UploadAsync(userId As Long, name As String, data As Byte(), mime As String) As Task
        ' Both checks run before any connection is opened, so bad input fails without touching the
        ' database. The length check below relies on data already being known to be non-null here.
        If data Is Nothing OrElse data.Length = 0 Then Throw New InvalidOperationException("壁纸文件为空。")
        If data.Length > MaxBytes Then Throw New InvalidOperationException("壁纸压缩后不能超过 2MB。")
        Using conn As New MySqlConnection(AppConst.ConnectionString)
            Await conn.OpenAsync()
            ' The insert and the pruning delete share one transaction. If either command throws,
            ' the transaction is disposed without Commit, which rolls back both, so the user's
            ' earlier wallpapers stay as they were.
            Using tx = conn.BeginTransaction()
                Using cInsert As New MySqlCommand(
                    "INSERT INTO user_wallpapers (user_id,name,mime,data,size_bytes) VALUES (@u,@n,@m,@d,@s)", conn, tx)
                    cInsert.Parameters.AddWithValue("@u", userId)
                    ' A null name is stored as "wallpaper", and any other name is trimmed, so "
                    ' sky " becomes "sky".
                    cInsert.Parameters.AddWithValue("@n", If(name, "wallpaper").Trim())
                    ' A null MIME type is stored as image/jpeg; the bytes themselves are never
                    ' inspected to confirm the type.
                    cInsert.Parameters.AddWithValue("@m", If(mime, "image/jpeg"))
                    cInsert.Parameters.AddWithValue("@d", data)
                    ' The length is stored in its own column so that ListAsync can report sizes
                    ' without reading the binary column.
                    cInsert.Parameters.AddWithValue("@s", data.Length)
                    Await cInsert.ExecuteNonQueryAsync()
                End Using
                ' 每人最多保留 2 个（保留最新 2 个，删除其余）
                Using cClean As New MySqlCommand(
                    "DELETE FROM user_wallpapers WHERE user_id = @u AND id NOT IN (" &
                    "SELECT id FROM (SELECT id FROM user_wallpapers WHERE user_id = @u ORDER BY id DESC LIMIT 2) x)", conn, tx)
                    ' The LIMIT query is wrapped in derived table x because MySQL rejects LIMIT
                    ' directly inside IN and rejects selecting from the table being deleted from.
                    ' For example, with existing ids 5 and 9 and the new row 12, only row 5 is
                    ' deleted.
                    cClean.Parameters.AddWithValue("@u", userId)
                    Await cClean.ExecuteNonQueryAsync()
                End Using
                ' Commit runs only after both commands succeed. The highest id counts as newest
                ' because the pruning ranks rows by id.
                tx.Commit()
            End Using
        End Using
    End Function

    ''' <summary>列出某用户的壁纸（不含二进制）。</summary>
    Public Shared Async Function ListAsync(userId As Long) As Task(Of List(Of WallpaperInfo))
        ' Rows come back newest id first, and the data column is never read. A user with no
        ' wallpapers gets an empty list, not Nothing.
        Dim list As New List(Of WallpaperInfo)()
        Using conn As New MySqlConnection(AppConst.ConnectionString)
            Await conn.OpenAsync()
            Using c As New MySqlCommand(
                "SELECT id,name,size_bytes,created_at FROM user_wallpapers WHERE user_id = @u ORDER BY id DESC", conn, Nothing)
                c.Parameters.AddWithValue("@u", userId)
                Using r = Await c.ExecuteReaderAsync()
                    While Await r.ReadAsync()
                        list.Add(New WallpaperInfo() With {
                            .Id = Convert.ToInt64(r.GetValue(0)),
                            .Name = Convert.ToString(r.GetValue(1)),
                            .SizeBytes = Convert.ToInt32(r.GetValue(2)),
                            .CreatedAt = Convert.ToDateTime(r.GetValue(3))})
                    End While
                End Using
            End Using
        End Using
        Return list
    End Function

    ''' <summary>下载壁纸原图二进制。</summary>
    Public Shared Async Function GetDataAsync(id As Long) As Task(Of Byte())
        Using conn As New MySqlConnection(AppConst.ConnectionString)
            Await conn.OpenAsync()
            Using c As New MySqlCommand("SELECT data FROM user_wallpapers WHERE id = @id", conn, Nothing)
                c.Parameters.AddWithValue("@id", id)
                ' ExecuteScalarAsync gives Nothing when no row matches and DBNull when the column
                ' is NULL. Both cases end in the same "not found" exception.
                Dim stored = Await c.ExecuteScalarAsync()
                If stored Is Nothing OrElse stored Is DBNull.Value Then Throw New InvalidOperationException("壁纸不存在。")
                ' A byte array is returned unchanged. Any other stored value is converted to a
                ' string and Base64-decoded, which throws FormatException if the text is not valid
                ' Base64.
                If TypeOf stored Is Byte() Then Return DirectCast(stored, Byte())
                Return Convert.FromBase64String(Convert.ToString(stored))
            End Using
        End Using
    End Function

    ''' <summary>删除壁纸（仅主人）。</summary>
    Public Shared Async Function DeleteAsync(userId As Long, id As Long) As Task
        Using conn As New MySqlConnection(AppConst.ConnectionString)
            Await conn.OpenAsync()
            ' Both id and owner must match. An unknown id or someone else's wallpaper deletes zero
            ' rows and raises no error.
            Using c As New MySqlCommand("DELETE FROM user_wallpapers WHERE id = @id AND user_id = @u", conn, Nothing)
                c.Parameters.AddWithValue("@id", id)
                c.Parameters.AddWithValue("@u", userId)
                Await c.ExecuteNonQueryAsync()
            End Using
        End Using
    End Function

    ''' <summary>管理员新建壁纸事务。</summary>
    Public Shared Async Function CreateTaskAsync(orgId As Long?, teamId As Long?, creatorId As Long,
                                                 targetId As Long, wallpaperId As Long,
                                                 dueAt As DateTime, endAt As DateTime?) As Task
        ' Equal times are rejected too: dueAt 10:00 with endAt 10:00 throws. A null endAt leaves
        ' the task open-ended.
        If endAt.HasValue AndAlso endAt.Value <= dueAt Then Throw New InvalidOperationException("结束时间必须晚于开始时间。")
        Using conn As New MySqlConnection(AppConst.ConnectionString)
            Await conn.OpenAsync()
            ' 仅管理员可建立
            Using cAdmin As New MySqlCommand(
                "SELECT COUNT(*) FROM users WHERE id = @u AND (is_admin = 1 OR is_super_admin = 1) AND is_active = 1", conn, Nothing)
                ' The creator must be active and carry either admin flag. A count of zero throws
                ' before anything is inserted.
                cAdmin.Parameters.AddWithValue("@u", creatorId)
                If Convert.ToInt32(Await cAdmin.ExecuteScalarAsync()) = 0 Then Throw New InvalidOperationException("只有管理员可以创建壁纸事务。")
            End Using
            Using c As New MySqlCommand(
                "INSERT INTO wallpaper_tasks (org_id,team_id,creator_id,target_user_id,wallpaper_id,due_at,end_at) " &
                "VALUES (@org,@team,@creator,@target,@wall,@due,@end)", conn, Nothing)
                ' A missing nullable id is sent as DBNull, so the column receives NULL. CObj gives
                ' both branches of If a common Object type.
                c.Parameters.AddWithValue("@org", If(orgId, CObj(DBNull.Value)))
                c.Parameters.AddWithValue("@team", If(teamId, CObj(DBNull.Value)))
                c.Parameters.AddWithValue("@creator", creatorId)
                c.Parameters.AddWithValue("@target", targetId)
                c.Parameters.AddWithValue("@wall", wallpaperId)
                c.Parameters.AddWithValue("@due", dueAt)
                c.Parameters.AddWithValue("@end", If(endAt, CObj(DBNull.Value)))
                Await c.ExecuteNonQueryAsync()
            End Using
            ' Every successful task insert adds exactly one log row with the fixed action
            ' 'wallpaper_task', using the same possibly-NULL org and team values.
            Using cLog As New MySqlCommand(
                "INSERT INTO org_team_logs (org_id,team_id,user_id,action,note) VALUES (@org,@team,@user,'wallpaper_task','新建壁纸事务')", conn, Nothing)
                cLog.Parameters.AddWithValue("@org", If(orgId, CObj(DBNull.Value)))
                cLog.Parameters.AddWithValue("@team", If(teamId, CObj(DBNull.Value)))
                cLog.Parameters.AddWithValue("@user", creatorId)
                Await cLog.ExecuteNonQueryAsync()
            End Using
        End Using
    End Function

    ''' <summary>列出已到期且未过结束日的有效壁纸事务。</summary>
    Public Shared Async Function ListDueAsync(userId As Long) As Task(Of List(Of WallpaperTaskInfo))
        Dim list As New List(Of WallpaperTaskInfo)()
        Using conn As New MySqlConnection(AppConst.ConnectionString)
            Await conn.OpenAsync()
            ' Times are compared with the database server's NOW(), so the client clock plays no
            ' part. For example, a task with due 09:00 and end 17:00 is listed at 12:00 but not at
            ' 17:00. Because the end_at filter sits here, results do not depend on CleanupAsync
            ' having run.
            Using c As New MySqlCommand(
                "SELECT id,target_user_id,wallpaper_id,due_at,end_at FROM wallpaper_tasks " &
                "WHERE target_user_id = @u AND status = 'active' AND due_at <= NOW() " &
                "AND (end_at IS NULL OR end_at > NOW()) ORDER BY due_at DESC", conn, Nothing)
                c.Parameters.AddWithValue("@u", userId)
                Using r = Await c.ExecuteReaderAsync()
                    ' A NULL end_at is mapped to an empty DateTime? instead of being passed to
                    ' Convert.ToDateTime.
                    While Await r.ReadAsync()
                        list.Add(New WallpaperTaskInfo() With {
                            .Id = Convert.ToInt64(r.GetValue(0)),
                            .TargetUserId = Convert.ToInt64(r.GetValue(1)),
                            .WallpaperId = Convert.ToInt64(r.GetValue(2)),
                            .DueAt = Convert.ToDateTime(r.GetValue(3)),
                            .EndAt = If(r.IsDBNull(4), CType(Nothing, DateTime?), Convert.ToDateTime(r.GetValue(4)))})
                    End While
                End Using
            End Using
        End Using
        Return list
    End Function

    ''' <summary>清理：把过结束日的置为 expired；删除已过期满 2 周的纪录。</summary>
    Public Shared Async Function CleanupAsync() As Task
        ' The update must run before the delete, because only rows already marked expired can be
        ' deleted. Rows with a NULL end_at are never expired by this method. For example, an
        ' active task that ended 20 days ago is expired and then deleted in the same call, while
        ' one that ended 3 days ago is only marked expired.
        Using conn As New MySqlConnection(AppConst.ConnectionString)
            Await conn.OpenAsync()
            Using c As New MySqlCommand(
                "UPDATE wallpaper_tasks SET status = 'expired' WHERE status = 'active' AND end_at IS NOT NULL AND end_at <= NOW()", conn, Nothing)
                Await c.ExecuteNonQueryAsync()
            End Using
            Using c As New MySqlCommand(
                "DELETE FROM wallpaper_tasks WHERE status = 'expired' AND end_at < DATE_SUB(NOW(), INTERVAL 2 WEEK)", conn, Nothing)
                Await c.ExecuteNonQueryAsync()
            End Using
        End Using
    End Function
End Class
