' Helpers on AuthService check team membership and join requests, and add members, in MySQL. The
' membership and pending-request checks run COUNT queries on a connection the caller supplies.
' GetPendingRequestAsync locks one pending request row inside the caller's transaction.
' AddMemberAsync enforces a per-user organization cap, inserts the membership and writes a log
' row, all in that same transaction. Only GetUserCountAsync opens and disposes its own connection
' via OpenAsync; for the other methods, commit or rollback belongs to the caller.
Imports System.Security.Cryptography
Imports TxnFlow.Data

Partial Public NotInheritable Class AuthService

    '' ==================== 组成员/请求 查询 ====================

    Private Async Function IsMemberAsync(conn As Data.MySqlConnection, teamId As Long, userId As Long) As Task(Of Boolean)
        Using cmd As New Data.MySqlCommand("SELECT COUNT(*) FROM team_members WHERE team_id = @team AND user_id = @user", conn)
            cmd.Parameters.AddWithValue("@team", teamId)
            cmd.Parameters.AddWithValue("@user", userId)
            ' COUNT(*) comes back as a boxed number, so it is converted before comparing; any
            ' count above zero counts as membership.
            Return Convert.ToInt32(Await cmd.ExecuteScalarAsync()) > 0
        End Using
    End Function

    Private Async Function HasPendingRequestAsync(conn As Data.MySqlConnection, teamId As Long, userId As Long, direction As String) As Task(Of Boolean)
        ' Only rows still in 'pending' status count; requests in other states for the same team,
        ' user and direction are ignored.
        Using cmd As New Data.MySqlCommand("SELECT COUNT(*) FROM team_requests WHERE team_id = @team AND user_id = @user AND direction = @dir AND status = 'pending'", conn)
            cmd.Parameters.AddWithValue("@team", teamId)
            cmd.Parameters.AddWithValue("@user", userId)
            cmd.Parameters.AddWithValue("@dir", direction)
            Return Convert.ToInt32(Await cmd.ExecuteScalarAsync()) > 0
        End Using
    End Function

    '' ==================== 统计 / 列表 ====================

    Public Async Function GetUserCountAsync() As Task(Of Integer)
        Using conn As MySqlConnection = Await OpenAsync()
            Using cmd As New MySqlCommand("SELECT COUNT(*) FROM users", conn)
                Return Convert.ToInt32(Await cmd.ExecuteScalarAsync())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns Nothing when no row matches: the id does not exist, the request is no longer
    ''' pending, the direction differs, or it belongs to another user when userId is given.
    ''' </summary>
    Private Async Function GetPendingRequestAsync(conn As Data.MySqlConnection, tx As Data.MySqlTransaction, requestId As Long, direction As String, userId As Long?) As Task(Of TeamRequestInfo)
        Dim sql As String =
            "SELECT r.id, r.team_id, t.name, r.user_id, u.display_name, r.direction, r.status, r.created_at, r.note " &
            "FROM team_requests r " &
            "JOIN teams t ON t.id = r.team_id " &
            "JOIN users u ON u.id = r.user_id " &
            "WHERE r.id = @id AND r.direction = @dir AND r.status = 'pending'"
        ' When userId is supplied, the lookup is limited to that user's own request; without it,
        ' any user's pending request with this id matches.
        If userId.HasValue Then
            sql &= " AND r.user_id = @user"
        End If
        ' FOR UPDATE locks the matched row until tx ends, so another transaction locking the same
        ' request waits until this one commits or rolls back; it only works because the command is
        ' bound to tx.
        sql &= " FOR UPDATE"
        Using cmd As New Data.MySqlCommand(sql, conn, tx)
            cmd.Parameters.AddWithValue("@id", requestId)
            cmd.Parameters.AddWithValue("@dir", direction)
            If userId.HasValue Then
                cmd.Parameters.AddWithValue("@user", userId.Value)
            End If
            Using reader As Data.MySqlDataReader = Await cmd.ExecuteReaderAsync()
                If Await reader.ReadAsync() Then
                    Return New TeamRequestInfo With {
                        .Id = Convert.ToInt64(reader.GetValue(0)),
                        .TeamId = Convert.ToInt64(reader.GetValue(1)),
                        .TeamName = Convert.ToString(reader.GetValue(2)),
                        .UserId = Convert.ToInt64(reader.GetValue(3)),
                        .UserName = Convert.ToString(reader.GetValue(4)),
                        .Direction = Convert.ToString(reader.GetValue(5)),
                        .Status = Convert.ToString(reader.GetValue(6)),
                        .CreatedAt = Convert.ToDateTime(reader.GetValue(7))
                    }
                End If
                Return Nothing
            End Using
        End Using
    End Function

    Private Async Function AddMemberAsync(conn As Data.MySqlConnection, tx As Data.MySqlTransaction, teamId As Long, userId As Long) As Task
        ' orgId stays Nothing when the team row is missing or its org_id is NULL; the organization
        ' cap is then skipped and the log row stores NULL.
        Dim orgId As Long? = Nothing
        Using cmdOrg As New Data.MySqlCommand("SELECT org_id FROM teams WHERE id = @team", conn, tx)
            cmdOrg.Parameters.AddWithValue("@team", teamId)
            Dim orgValue As Object = Await cmdOrg.ExecuteScalarAsync()
            If orgValue IsNot Nothing AndAlso orgValue IsNot DBNull.Value Then
                orgId = Convert.ToInt64(orgValue)
            End If
        End Using

        If orgId.HasValue Then
            ' Counts distinct organizations, excluding those with deleted_at set, that the user
            ' reaches through any of their team memberships.
            Using cmdOrgCnt As New Data.MySqlCommand("SELECT COUNT(DISTINCT o.id) FROM team_members m JOIN teams t ON t.id = m.team_id JOIN organizations o ON o.id = t.org_id AND o.deleted_at IS NULL WHERE m.user_id = @user", conn, tx)
                cmdOrgCnt.Parameters.AddWithValue("@user", userId)
                Dim orgTotal As Integer = Convert.ToInt32(Await cmdOrgCnt.ExecuteScalarAsync())
                Dim inSameOrg As Boolean = False
                Using cmdSame As New Data.MySqlCommand("SELECT COUNT(*) FROM team_members m JOIN teams t ON t.id = m.team_id WHERE m.user_id = @user AND t.org_id = @org", conn, tx)
                    cmdSame.Parameters.AddWithValue("@user", userId)
                    cmdSame.Parameters.AddWithValue("@org", orgId.Value)
                    inSameOrg = Convert.ToInt32(Await cmdSame.ExecuteScalarAsync()) > 0
                End Using
                ' Joining another team in an organization the user already belongs to never raises
                ' the count, so it is allowed. For example, with 5 organizations already counted,
                ' a team in one of them passes, but a team in a sixth throws.
                If Not inSameOrg AndAlso orgTotal >= 5 Then
                    Throw New AuthException("一个用户最多加入 5 个组织。")
                End If
            End Using
        End If

        ' With INSERT IGNORE, MySQL skips a row it rejects, such as a duplicate key, instead of
        ' raising an error, so an existing membership does not abort the transaction.
        Using cmd As New Data.MySqlCommand("INSERT IGNORE INTO team_members (team_id, user_id) VALUES (@team, @user)", conn, tx)
            cmd.Parameters.AddWithValue("@team", teamId)
            cmd.Parameters.AddWithValue("@user", userId)
            Await cmd.ExecuteNonQueryAsync()
        End Using

        ' The log row is written even when the insert above was ignored, and it joins the same
        ' transaction so it commits or rolls back with the membership.
        Using cmdLog As New Data.MySqlCommand("INSERT INTO org_team_logs (org_id, team_id, user_id, action, note) VALUES (@org, @team, @user, 'team_member_add', '加入团队')", conn, tx)
            cmdLog.Parameters.AddWithValue("@org", If(orgId.HasValue, CType(orgId.Value, Object), DBNull.Value))
            cmdLog.Parameters.AddWithValue("@team", teamId)
            cmdLog.Parameters.AddWithValue("@user", userId)
            Await cmdLog.ExecuteNonQueryAsync()
        End Using
    End Function

End Class
