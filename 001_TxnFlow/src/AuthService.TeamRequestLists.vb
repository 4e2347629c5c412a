' Lists pending team join requests and invites for different viewers, and approves a join request.
' The three public list methods each pass a fixed filter and one bound id to a shared query that
' joins requests to team and user names and returns them newest first. Approval reads the pending
' request, checks team ownership, adds the member and marks the request inside one transaction.
Imports System
Imports System.Security.Cryptography
Imports TxnFlow.Data

Partial Public NotInheritable Class AuthService

    Public Async Function ListTeamRequestsForAdminAsync(adminUserId As Long) As Task(Of List(Of TeamRequestInfo))
        Await EnsureAdminAsync(adminUserId)
        ' Returns only pending user requests on teams this admin created, skipping requesters who
        ' are super admins.
        Return Await ListRequestsAsync("r.direction = 'user_request' AND r.status = 'pending' AND t.created_by = @admin AND u.is_super_admin = 0", "@admin", adminUserId)
    End Function

    Public Async Function ListTeamInvitesForUserAsync(userId As Long) As Task(Of List(Of TeamRequestInfo))
        Return Await ListRequestsAsync("r.direction = 'admin_invite' AND r.status = 'pending' AND r.user_id = @id", "@id", userId)
    End Function

    Public Async Function ListMyTeamRequestsAsync(userId As Long) As Task(Of List(Of TeamRequestInfo))
        ' Covers requests the user sent plus invites the user created, in any status.
        Return Await ListRequestsAsync("((r.user_id = @id AND r.direction = 'user_request') OR (r.created_by = @id AND r.direction = 'admin_invite'))", "@id", userId)
    End Function

    Private Async Function ListRequestsAsync(whereSql As String, parameterName As String, parameterValue As Long) As Task(Of List(Of TeamRequestInfo))
        Dim res As New List(Of TeamRequestInfo)()
        ' Ties on created_at fall back to id descending, so the order stays stable.
        Dim sql =
            "SELECT r.id, r.team_id, t.name AS team_name, r.user_id, u.display_name AS user_name, r.direction, r.status, r.created_at, r.note " &
            "FROM team_requests r " &
            "INNER JOIN teams t ON t.id = r.team_id " &
            "INNER JOIN users u ON u.id = r.user_id " &
            "WHERE " & whereSql & " ORDER BY r.created_at DESC, r.id DESC"
        Using conn = Await OpenAsync()
            Using cmd As New MySqlCommand(sql, conn, Nothing)
                cmd.Parameters.AddWithValue(parameterName, parameterValue)
                Using rd = Await cmd.ExecuteReaderAsync()
                    While Await rd.ReadAsync()
                        ' Only the note may be null; a null note becomes an empty string.
                        res.Add(New TeamRequestInfo With {
                            .Id = Convert.ToInt64(rd.GetValue(0)),
                            .TeamId = Convert.ToInt64(rd.GetValue(1)),
                            .TeamName = Convert.ToString(rd.GetValue(2)),
                            .UserId = Convert.ToInt64(rd.GetValue(3)),
                            .UserName = Convert.ToString(rd.GetValue(4)),
                            .Direction = Convert.ToString(rd.GetValue(5)),
                            .Status = Convert.ToString(rd.GetValue(6)),
                            .CreatedAt = Convert.ToDateTime(rd.GetValue(7)),
                            .Note = If(rd.IsDBNull(8), "", Convert.ToString(rd.GetValue(8)))
                        })
                    End While
                End Using
            End Using
        End Using
        Return res
    End Function

    Public Async Function HasUsersAsync() As Task(Of Boolean)
        ' Any count of one or more gives true; zero gives false.
        Return Await GetUserCountAsync() > 0
    End Function

    Public Async Function ApproveJoinRequestAsync(adminUserId As Long, requestId As Long) As Task
        Await EnsureAdminWritableAsync(adminUserId)
        Using conn = Await OpenAsync()
            Using tx = conn.BeginTransaction()
                Dim req = Await GetPendingRequestAsync(conn, tx, requestId, "user_request", Nothing)
                ' A missing, already handled or invite-type request throws before anything is
                ' written.
                If req Is Nothing Then Throw New AuthException("申请不存在或已处理。")
                Await EnsureTeamOwnerAsync(adminUserId, req.TeamId)
                Await AddMemberAsync(conn, tx, req.TeamId, req.UserId)
                Await MarkRequestAsync(conn, tx, requestId, "approved", adminUserId)
                ' If any earlier step throws, Commit is skipped and disposing the transaction
                ' rolls back the membership and status together.
                tx.Commit()
            End Using
        End Using
    End Function

End Class
