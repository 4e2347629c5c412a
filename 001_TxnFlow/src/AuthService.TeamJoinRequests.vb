' Handles team join requests and the admin write check for the auth service. The key-based entry
' points resolve a key to an ID and hand off to the ID-based methods. RequestJoinTeamAsync
' validates the session, then runs all its checks and the insert on one connection from OpenAsync.
' A successful request becomes a pending user_request row in team_requests, and the new row ID is
' returned.
Imports TxnFlow.Data

Partial Public NotInheritable Class AuthService
    ''' <summary>
    ''' EnsureAdminAsync runs first. A super admin then passes whatever the expiry, and a NULL
    ''' admin_expires_at never expires. An expiry at or before the local clock time blocks writes.
    ''' </summary>
    Private Async Function EnsureAdminWritableAsync(userId As Long) As Task
        Await EnsureAdminAsync(userId)
        Using conn = Await OpenAsync()
            Using cmd As New MySqlCommand("SELECT is_super_admin, admin_expires_at FROM users WHERE id = @id", conn, Nothing)
                cmd.Parameters.AddWithValue("@id", userId)
                Using r = Await cmd.ExecuteReaderAsync()
                    If Not Await r.ReadAsync() Then Throw New AuthException("账号不存在。")
                    Dim isSuper = Convert.ToInt32(r.GetValue(0)) = 1
                    If isSuper Then Return
                    If Not r.IsDBNull(1) AndAlso Convert.ToDateTime(r.GetValue(1)) <= DateTime.Now Then
                        Throw New AuthException("管理员账号已过期，只能查看。")
                    End If
                End Using
            End Using
        End Using
    End Function

    Public Async Function RequestJoinTeamAsync(userId As Long, teamId As Long) As Task(Of Long)
        Dim session = Await GetSessionAsync(userId)
        ' A missing session is rejected the same way as a read-only one.
        If session Is Nothing OrElse session.IsReadOnly Then Throw New AuthException("当前账号为只读状态，不能申请加入团队。")
        Using conn = Await OpenAsync()
            ' A soft-deleted team, with deleted_at set, counts as not existing.
            Using teamCheck As New MySqlCommand("SELECT COUNT(*) FROM teams WHERE id = @team AND deleted_at IS NULL", conn, Nothing)
                teamCheck.Parameters.AddWithValue("@team", teamId)
                If Convert.ToInt32(Await teamCheck.ExecuteScalarAsync()) = 0 Then Throw New AuthException("团队 ID 不存在。")
            End Using
            ' These checks run in order, so a member who also has a pending request gets the
            ' membership error.
            Await EnsureManagedUserCanJoinTeamAsync(conn, teamId, userId)
            If Await IsMemberAsync(conn, teamId, userId) Then Throw New AuthException("你已经在该团队中。")
            If Await HasPendingRequestAsync(conn, teamId, userId, "user_request") Then Throw New AuthException("你已经提交过申请，请等待管理员审批。")
            ' The requester is also recorded as created_by.
            Using cmd As New MySqlCommand("INSERT INTO team_requests (team_id, user_id, direction, status, created_by) VALUES (@team, @user, 'user_request', 'pending', @user)", conn, Nothing)
                cmd.Parameters.AddWithValue("@team", teamId)
                cmd.Parameters.AddWithValue("@user", userId)
                Await cmd.ExecuteNonQueryAsync()
                Return cmd.LastInsertedId
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The caller owns and must dispose the open connection; any failure to open is rethrown as an
    ''' AuthException with the driver message.
    ''' </summary>
    Private Async Function OpenAsync() As Task(Of MySqlConnection)
        Dim conn As New MySqlConnection(_connectionString)
        Try
            Await conn.OpenAsync()
            Return conn
        Catch ex As Exception
            Throw New AuthException("无法连接数据库：" & ex.Message)
        End Try
    End Function

    Public Async Function RequestJoinTeamByKeyAsync(userId As Long, key As String) As Task(Of Long)
        Dim teamId = Await ResolveTeamIdAsync(key)
        Return Await RequestJoinTeamAsync(userId, teamId)
    End Function

    Public Async Function InviteUserToTeamByKeyAsync(adminUserId As Long, teamId As Long, key As String) As Task(Of Long)
        Dim targetUserId = Await ResolveUserIdAsync(adminUserId, key)
        Return Await InviteUserToTeamAsync(adminUserId, teamId, targetUserId)
    End Function

End Class
