' Handles team membership changes for the auth service. AddTeamMemberDirectAsync first checks that
' the caller may manage the team, then finds the team's organization and confirms the user already
' belongs to it. Only then does it insert the membership row and write an org log entry on the
' same open connection. SetTeamMembersAsync checks team ownership and then rejects the request
' with an AuthException pointing callers to the invite/apply flow.
Imports TxnFlow.Data

Partial Public NotInheritable Class AuthService


    ''' <summary>
    ''' The permission check runs before any connection is opened, so an unauthorized caller never
    ''' reaches the queries below.
    ''' </summary>
    Public Async Function AddTeamMemberDirectAsync(adminUserId As Long, teamId As Long, userId As Long) As Task
        Await EnsureTeamManagerOrOrgAdminAsync(adminUserId, teamId)

        Using conn = Await OpenAsync()
            Dim teamOrgId As Long
            ' If the team is missing or soft-deleted, ExecuteScalar returns Nothing. If its org_id
            ' is null, it returns DBNull. Both cases are rejected as a team outside any
            ' organization.
            Using teamCmd As New MySqlCommand("SELECT org_id FROM teams WHERE id = @team AND deleted_at IS NULL", conn)
                teamCmd.Parameters.AddWithValue("@team", teamId)
                Dim orgObj As Object = Await teamCmd.ExecuteScalarAsync()
                If orgObj Is Nothing OrElse orgObj Is DBNull.Value Then
                    Throw New AuthException("团队不属于组织，不能直接加入。")
                End If
                teamOrgId = Convert.ToInt64(orgObj)
            End Using

            ' A user counts as an org member if their home org is the team's org or they already
            ' sit on any team of that org. A count of 0 means neither is true.
            Using orgMemCmd As New MySqlCommand(
                "SELECT COUNT(*) FROM users u " & _
                "WHERE u.id = @user AND (u.home_org_id = @org OR EXISTS (" & _
                "SELECT 1 FROM team_members m JOIN teams t ON t.id = m.team_id WHERE m.user_id = u.id AND t.org_id = @org))",
                conn)
                orgMemCmd.Parameters.AddWithValue("@user", userId)
                orgMemCmd.Parameters.AddWithValue("@org", teamOrgId)
                Dim memCount = Convert.ToInt32(Await orgMemCmd.ExecuteScalarAsync())
                If memCount = 0 Then
                    Throw New AuthException("加入团队前必须先加入该组织。")
                End If
            End Using

            ' INSERT IGNORE suppresses errors such as a duplicate key, so a repeated add does not
            ' throw, and the log entry below is still written.
            Using cmd As New MySqlCommand("INSERT IGNORE INTO team_members (team_id, user_id) VALUES (@team, @user)", conn)
                cmd.Parameters.AddWithValue("@team", teamId)
                cmd.Parameters.AddWithValue("@user", userId)
                Await cmd.ExecuteNonQueryAsync()
            End Using
            ' The log uses the same connection without a transaction, so a failure here leaves the
            ' inserted membership in place.
            Await WriteOrgLogAsync(conn, teamOrgId, teamId, adminUserId, "team_member_add", $"直接加入团队：{userId}", Nothing)
        End Using
    End Function

    ''' <summary>
    ''' After the owner check passes, this method always ends by throwing an AuthException that
    ''' tells the caller to use the invite/apply flow.
    ''' </summary>
    Public Async Function SetTeamMembersAsync(adminUserId As Long, teamId As Long, userIds As IEnumerable(Of Long)) As Task
        Await EnsureTeamOwnerAsync(adminUserId, teamId)
        Throw New AuthException("团队加入需要双方同意，请使用邀请/申请流程。")
        Dim list = userIds.Distinct().ToList()

        For Each uid In list
            If Not Await IsAssignableUserAsync(adminUserId, uid) Then
                Throw New AuthException("只能分配自己创建的用户（或本人）到团队。")
            End If
        Next

        Using conn = Await OpenAsync()
            Dim tx As MySqlTransaction = conn.BeginTransaction()
            Try
                Using delCmd As New MySqlCommand("DELETE FROM team_members WHERE team_id = @team", conn, tx)
                    delCmd.Parameters.AddWithValue("@team", teamId)
                    Await delCmd.ExecuteNonQueryAsync()
                End Using
                For Each uid In list
                    Using cmd As New MySqlCommand("INSERT IGNORE INTO team_members (team_id, user_id) VALUES (@team, @user)", conn, tx)
                        cmd.Parameters.AddWithValue("@team", teamId)
                        cmd.Parameters.AddWithValue("@user", uid)
                        Await cmd.ExecuteNonQueryAsync()
                    End Using
                Next
                Using cmd As New MySqlCommand("INSERT IGNORE INTO team_members (team_id, user_id) VALUES (@team, @admin)", conn, tx)
                    cmd.Parameters.AddWithValue("@team", teamId)
                    cmd.Parameters.AddWithValue("@admin", adminUserId)
                    Await cmd.ExecuteNonQueryAsync()
                End Using
                tx.Commit()
            Finally
                tx?.Dispose()
            End Try
        End Using
    End Function

End Class
