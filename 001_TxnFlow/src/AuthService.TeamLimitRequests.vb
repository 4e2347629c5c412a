' Lists pending team-limit requests from organizations and lets an authorised user approve or
' reject one. Both public methods first run the same gate: super admins pass straight through, and
' any other user must belong to at least one non-deleted team whose function_type is 'team_limit'.
' The gate runs on its own connection, which is closed before the main work begins. A review reads
' the pending row, claims it with a conditional status update, sets the organization's max_teams
' on approval, and writes an org log entry for either outcome.
Imports TxnFlow.Data

Partial Public NotInheritable Class AuthService

    '团队数量管理团队：服务端检查当前用户是否至少属于一个 team.function_type='team_limit' 的团队。是，才允许进入申请管理面板。
    Public Async Function ListTeamLimitRequestsAsync(userId As Long) As Task(Of List(Of TeamLimitRequestInfo))
        ' Super admins skip the membership count entirely, so the count query runs only for other
        ' users.
        If Not Await IsSuperAdminAsync(userId) Then
            Using gate = Await OpenAsync()
                Using cmd As New MySqlCommand("SELECT COUNT(*) FROM team_members m JOIN teams t ON t.id = m.team_id WHERE m.user_id = @user AND t.function_type = 'team_limit' AND t.deleted_at IS NULL", gate, Nothing)
                    cmd.Parameters.AddWithValue("@user", userId)
                    ' A count of zero means no qualifying membership, so the exception fires
                    ' before any request data is read.
                    If Convert.ToInt32(Await cmd.ExecuteScalarAsync()) = 0 Then Throw New AuthException("只有团队数量管理团队可以处理。")
                End Using
            End Using
        End If
        Dim list As New List(Of TeamLimitRequestInfo)
        Using conn = Await OpenAsync()
            ' Inner joins drop any request whose organization or requester row is missing, and the
            ' oldest pending requests come first.
            Using cmd As New MySqlCommand("SELECT r.id, r.org_id, o.name, r.requested_by, u.display_name, r.requested_max, r.reason, r.status, r.created_at FROM org_team_limit_requests r JOIN organizations o ON o.id = r.org_id JOIN users u ON u.id = r.requested_by WHERE r.status = 'pending' ORDER BY r.created_at", conn, Nothing)
                Using r = Await cmd.ExecuteReaderAsync()
                    While Await r.ReadAsync()
                        ' Reason is the only column checked for NULL, and a NULL reason becomes an
                        ' empty string.
                        list.Add(New TeamLimitRequestInfo With {.Id = Convert.ToInt64(r.GetValue(0)), .OrgId = Convert.ToInt64(r.GetValue(1)), .OrgName = Convert.ToString(r.GetValue(2)), .RequestedBy = Convert.ToInt64(r.GetValue(3)), .RequesterName = Convert.ToString(r.GetValue(4)), .RequestedMax = Convert.ToInt32(r.GetValue(5)), .Reason = If(r.IsDBNull(6), "", Convert.ToString(r.GetValue(6))), .Status = Convert.ToString(r.GetValue(7)), .CreatedAt = Convert.ToDateTime(r.GetValue(8))})
                    End While
                End Using
            End Using
        End Using
        ' If nothing is pending, the caller gets an empty list rather than Nothing.
        Return list
    End Function

    Public Async Function ReviewTeamLimitRequestAsync(userId As Long, requestId As Long, approve As Boolean) As Task
        ' The gate is repeated here because each method checks authorisation on its own.
        If Not Await IsSuperAdminAsync(userId) Then
            Using gate = Await OpenAsync()
                Using cmd As New MySqlCommand("SELECT COUNT(*) FROM team_members m JOIN teams t ON t.id = m.team_id WHERE m.user_id = @user AND t.function_type = 'team_limit' AND t.deleted_at IS NULL", gate, Nothing)
                    cmd.Parameters.AddWithValue("@user", userId)
                    If Convert.ToInt32(Await cmd.ExecuteScalarAsync()) = 0 Then Throw New AuthException("只有团队数量管理团队可以处理。")
                End Using
            End Using
        End If
        Using conn = Await OpenAsync()
            Dim orgId As Long, newMax As Integer
            ' The org and requested maximum are read up front because both the limit update and
            ' the log entry need them.
            Using cmd As New MySqlCommand("SELECT org_id, requested_max FROM org_team_limit_requests WHERE id = @id AND status = 'pending'", conn, Nothing)
                cmd.Parameters.AddWithValue("@id", requestId)
                Using r = Await cmd.ExecuteReaderAsync()
                    If Not Await r.ReadAsync() Then Throw New AuthException("申请不存在或已处理。")
                    orgId = Convert.ToInt64(r.GetValue(0)) : newMax = Convert.ToInt32(r.GetValue(1))
                End Using
            End Using
            ' Only the reviewer whose update still finds the row pending goes on.
            Using cmd As New MySqlCommand("UPDATE org_team_limit_requests SET status = @status, reviewed_by = @user, reviewed_at = NOW() WHERE id = @id AND status = 'pending'", conn, Nothing)
                cmd.Parameters.AddWithValue("@status", If(approve, "approved", "rejected")) : cmd.Parameters.AddWithValue("@user", userId) : cmd.Parameters.AddWithValue("@id", requestId)
                ' Two reviewers can both pass the earlier read, so this affected-row count is the
                ' check that decides between them.
                If Await cmd.ExecuteNonQueryAsync() = 0 Then Throw New AuthException("申请不存在或已处理。")
            End Using
            If approve Then
                ' The requested value replaces the old limit outright, so a requested_max of 8
                ' sets max_teams to 8 whatever it was before.
                Using cmd As New MySqlCommand("UPDATE organizations SET max_teams = @max WHERE id = @org", conn, Nothing)
                    cmd.Parameters.AddWithValue("@max", newMax) : cmd.Parameters.AddWithValue("@org", orgId)
                    Await cmd.ExecuteNonQueryAsync()
                End Using
            End If
            ' The log entry is written for rejections too; an approval of 8 records "批准团队数量：8".
            Await WriteOrgLogAsync(conn, orgId, Nothing, userId, "system_event", If(approve, $"批准团队数量：{newMax}", "拒绝团队数量申请"), Nothing)
        End Using
    End Function

End Class
