' Resolves team and user keys, given as numeric IDs or names, to database IDs, and records pending
' admin invitations to a team. Each resolver opens its own connection. It tries a numeric key as
' an ID first and falls back to a name lookup. Unknown keys raise AuthException.
' InviteUserToTeamAsync first runs the admin, ownership and assignability checks. It then rejects
' existing members and duplicate pending invites, and finally inserts a team_requests row.
Imports TxnFlow.Data

Partial Public NotInheritable Class AuthService

    Private Async Function ResolveTeamIdAsync(key As String) As Task(Of Long)
        key = (If(key, "")).Trim()
        If key.Length = 0 Then Throw New AuthException("请输入团队 ID 或团队名称。")
        Using c = Await OpenAsync()
            Dim id As Long
            ' A numeric key is tried as an ID first. For example, "42" returns 42 when team 42
            ' exists; otherwise it falls through and is matched against the team name "42".
            If Long.TryParse(key, id) Then
                Using cmd As New MySqlCommand("SELECT COUNT(*) FROM teams WHERE id = @id", c, Nothing)
                    cmd.Parameters.AddWithValue("@id", id)
                    If Convert.ToInt32(Await cmd.ExecuteScalarAsync()) > 0 Then Return id
                End Using
            End If
            Using cmd As New MySqlCommand("SELECT id FROM teams WHERE name = @name", c, Nothing)
                cmd.Parameters.AddWithValue("@name", key)
                ' ExecuteScalar yields the first row's id, so if several teams share a name, one
                ' of them is returned. No matching row gives Nothing or DBNull, which becomes the
                ' not-found error.
                Dim named As Object = Await cmd.ExecuteScalarAsync()
                If named Is Nothing OrElse named Is DBNull.Value Then Throw New AuthException("团队不存在，请检查团队 ID 或名称。")
                Return Convert.ToInt64(named)
            End Using
        End Using
    End Function

    Public Async Function ResolveUsernameAsync(username As String) As Task(Of Long)
        username = (If(username, "")).Trim()
        Using c = Await OpenAsync()
            ' Only active users resolve, so an inactive account raises the same not-found error as
            ' a missing one.
            Using cmd As New MySqlCommand("SELECT id FROM users WHERE username = @name AND is_active = 1", c, Nothing)
                cmd.Parameters.AddWithValue("@name", username)
                Dim userIdValue As Object = Await cmd.ExecuteScalarAsync()
                If userIdValue Is Nothing OrElse userIdValue Is DBNull.Value Then Throw New AuthException("用户不存在。")
                Return Convert.ToInt64(userIdValue)
            End Using
        End Using
    End Function

    Private Async Function ResolveUserIdAsync(adminUserId As Long, key As String) As Task(Of Long)
        key = (If(key, "")).Trim()
        If key.Length = 0 Then Throw New AuthException("请输入用户 ID 或用户名。")
        Using c = Await OpenAsync()
            Dim id As Long
            ' Uses the same ID-then-name fallback as team resolution, but both lookups also
            ' require is_active = 1.
            If Long.TryParse(key, id) Then
                Using cmd As New MySqlCommand("SELECT COUNT(*) FROM users WHERE id = @id AND is_active = 1", c, Nothing)
                    cmd.Parameters.AddWithValue("@id", id)
                    If Convert.ToInt32(Await cmd.ExecuteScalarAsync()) > 0 Then Return id
                End Using
            End If
            Using cmd As New MySqlCommand("SELECT id FROM users WHERE username = @name AND is_active = 1", c, Nothing)
                cmd.Parameters.AddWithValue("@name", key)
                Dim named As Object = Await cmd.ExecuteScalarAsync()
                If named Is Nothing OrElse named Is DBNull.Value Then Throw New AuthException("用户不存在，请检查用户 ID 或用户名。")
                Return Convert.ToInt64(named)
            End Using
        End Using
    End Function

    Public Async Function InviteUserToTeamAsync(adminUserId As Long, teamId As Long, userId As Long) As Task(Of Long)
        ' These checks run before this method opens its connection, so a failed permission check
        ' stops the invite before anything is inserted.
        Await EnsureAdminWritableAsync(adminUserId)
        Await EnsureTeamOwnerAsync(adminUserId, teamId)
        If Not Await IsAssignableUserAsync(adminUserId, userId) Then Throw New AuthException("只能邀请自己创建的用户（或本人）。")
        Using c = Await OpenAsync()
            Dim isMember = Await IsMemberAsync(c, teamId, userId)
            If isMember Then Throw New AuthException("该用户已在团队中。")
            ' Only a pending request in the admin_invite direction blocks a new invite.
            Dim hasPendingInvite As Boolean = Await HasPendingRequestAsync(c, teamId, userId, "admin_invite")
            If hasPendingInvite Then Throw New AuthException("已经邀请过该用户，请等待对方同意。")
            Using cmd As New MySqlCommand("INSERT INTO team_requests (team_id, user_id, direction, status, created_by) VALUES (@team, @user, 'admin_invite', 'pending', @admin)", c, Nothing)
                cmd.Parameters.AddWithValue("@team", teamId)
                cmd.Parameters.AddWithValue("@user", userId)
                cmd.Parameters.AddWithValue("@admin", adminUserId)
                Await cmd.ExecuteNonQueryAsync()
                Return cmd.LastInsertedId
            End Using
        End Using
    End Function

End Class
