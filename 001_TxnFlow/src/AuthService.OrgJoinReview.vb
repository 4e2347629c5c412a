' Lets an organization admin approve or reject a pending join request, all on one open connection.
' It reads the pending request, checks that the caller may review it, and records the decision. On
' approval it adds the requester to the organization's default team, then logs the review.
Imports TxnFlow.Data

Partial Public NotInheritable Class AuthService

    ''' <summary>审批组织加入申请（组织管理员）。</summary>
    Public Async Function ReviewOrgJoinRequestAsync(adminUserId As Long, requestId As Long, approve As Boolean) As Task
        Using cn = Await OpenAsync()
            Dim orgId As Long
            Dim requesterId As Long
            ' Only a request still marked 'pending' is found, so a request that was already
            ' reviewed throws here.
            Using cmd As New MySqlCommand("SELECT org_id, user_id FROM org_join_requests WHERE id = @id AND status = 'pending'", cn, Nothing)
                cmd.Parameters.AddWithValue("@id", requestId)
                Using r = Await cmd.ExecuteReaderAsync()
                    If Not Await r.ReadAsync() Then Throw New AuthException("申请不存在或已处理。")
                    orgId = Convert.ToInt64(r.GetValue(0))
                    requesterId = Convert.ToInt64(r.GetValue(1))
                End Using
            End Using
            ' The count is nonzero only when the caller is the organization's admin_user_id or has
            ' a row in org_admins for it. If the organization row is missing, the count is 0 and
            ' the call is refused.
            Using chk As New MySqlCommand("SELECT COUNT(*) FROM organizations o WHERE o.id = @org AND (o.admin_user_id = @me OR EXISTS (SELECT 1 FROM org_admins a WHERE a.org_id = o.id AND a.user_id = @me))", cn, Nothing)
                chk.Parameters.AddWithValue("@org", orgId)
                chk.Parameters.AddWithValue("@me", adminUserId)
                If Convert.ToInt32(Await chk.ExecuteScalarAsync()) = 0 Then Throw New AuthException("只有组织管理员可以审批加入申请。")
            End Using
            ' The approve flag sets the status to 'approved' or 'rejected', and the row is stamped
            ' with the reviewer and the database's NOW().
            Using upd As New MySqlCommand("UPDATE org_join_requests SET status = @status, reviewed_by = @me, reviewed_at = NOW() WHERE id = @id", cn, Nothing)
                upd.Parameters.AddWithValue("@status", If(approve, "approved", "rejected"))
                upd.Parameters.AddWithValue("@me", adminUserId)
                upd.Parameters.AddWithValue("@id", requestId)
                Await upd.ExecuteNonQueryAsync()
            End Using
            If approve Then
                Dim defaultTeamId As Long? = Nothing
                ' The default team is the non-deleted team with the smallest id. If the
                ' organization has no live team, no membership is added, but the approval already
                ' written still stands.
                Using tc As New MySqlCommand("SELECT id FROM teams WHERE org_id = @org AND deleted_at IS NULL ORDER BY id LIMIT 1", cn, Nothing)
                    tc.Parameters.AddWithValue("@org", orgId)
                    Dim teamIdValue = Await tc.ExecuteScalarAsync()
                    If teamIdValue IsNot Nothing AndAlso teamIdValue IsNot DBNull.Value Then defaultTeamId = Convert.ToInt64(teamIdValue)
                End Using
                If defaultTeamId.HasValue Then
                    ' INSERT IGNORE makes this a no-op if the requester is already on that team.
                    Using add As New MySqlCommand("INSERT IGNORE INTO team_members (team_id, user_id) VALUES (@team, @user)", cn, Nothing)
                        add.Parameters.AddWithValue("@team", defaultTeamId.Value)
                        add.Parameters.AddWithValue("@user", requesterId)
                        Await add.ExecuteNonQueryAsync()
                    End Using
                End If
            End If
            ' The review is logged for both approval and rejection.
            Await WriteOrgLogAsync(cn, orgId, Nothing, adminUserId, "org_join_review", If(approve, "批准加入组织", "拒绝加入组织"), Nothing)
        End Using
    End Function

End Class
