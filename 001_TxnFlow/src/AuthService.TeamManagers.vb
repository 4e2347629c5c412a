' Reads and grants team manager rights stored in team_managers. Listing returns the manager user
' ids of one team. Granting first checks the caller's authority. Then, on one connection and
' transaction, it resolves the team's organization and returns early if the user already manages
' the team. It adds the user to the team when they are not a member, and rejects users who already
' have management rights or who would exceed the cross-organization or per-team limits. Finally it
' inserts the grant, writes organization log entries and commits.
Imports TxnFlow.Data

Partial Public NotInheritable Class AuthService

#Region "Team Managers"

    ''' <summary>
    ''' Returns an empty set when the team has no managers; the HashSet also drops any duplicate
    ''' ids.
    ''' </summary>
    Public Async Function ListTeamManagerIdsAsync(teamId As Long) As Task(Of HashSet(Of Long))
        Dim result As New HashSet(Of Long)()
        Using conn = Await OpenAsync()
            Using cmd As New MySqlCommand("SELECT user_id FROM team_managers WHERE team_id = @team", conn, Nothing)
                cmd.Parameters.AddWithValue("@team", teamId)
                Using reader = Await cmd.ExecuteReaderAsync()
                    While Await reader.ReadAsync()
                        ' Convert.ToInt64 accepts whichever integer type the driver returns for
                        ' user_id.
                        result.Add(Convert.ToInt64(reader.GetValue(0)))
                    End While
                End Using
            End Using
        End Using
        Return result
    End Function

    Public Async Function GrantTeamManagerAsync(adminUserId As Long, teamId As Long, managerUserId As Long) As Task
        ' Runs before any connection is opened here, so a caller without authority causes no reads
        ' or writes in this method.
        Await EnsureTeamManagerOrOrgAdminAsync(adminUserId, teamId)

        Using conn = Await OpenAsync(), trx = conn.BeginTransaction()
            Dim orgId As Long?
            Using cmdOrg As New MySqlCommand("SELECT org_id FROM teams WHERE id = @id", conn, Nothing)
                cmdOrg.Parameters.AddWithValue("@id", teamId)
                Dim orgValue = Await cmdOrg.ExecuteScalarAsync()
                ' A missing team and a team with a null org_id both throw here, because the scalar
                ' comes back as Nothing or DBNull.
                If orgValue Is Nothing OrElse orgValue Is DBNull.Value Then Throw New AuthException("团队未归属组织。")
                orgId = Convert.ToInt64(orgValue)
            End Using

            Dim hasExistingManager As Boolean
            Using cmdExistsManager As New MySqlCommand("SELECT COUNT(*) FROM team_managers WHERE team_id = @team AND user_id = @user", conn, Nothing)
                cmdExistsManager.Parameters.AddWithValue("@team", teamId)
                cmdExistsManager.Parameters.AddWithValue("@user", managerUserId)
                hasExistingManager = Convert.ToInt32(Await cmdExistsManager.ExecuteScalarAsync()) > 0
            End Using
            ' Granting to an existing manager does nothing: it returns before any write or log,
            ' and the transaction is disposed without Commit.
            If hasExistingManager Then Return

            Dim inTeam As Boolean
            Using cmdExistsMember As New MySqlCommand("SELECT COUNT(*) FROM team_members WHERE team_id = @team AND user_id = @user", conn, Nothing)
                cmdExistsMember.Parameters.AddWithValue("@team", teamId)
                cmdExistsMember.Parameters.AddWithValue("@user", managerUserId)
                inTeam = Convert.ToInt32(Await cmdExistsMember.ExecuteScalarAsync()) > 0
            End Using

            If Not inTeam Then
                ' Counts the distinct non-deleted organizations across all of the user's team
                ' memberships, and refuses the automatic join at 5 or more. For example, a user in
                ' teams of 4 organizations can still be added.
                Using cmdCount As New MySqlCommand("SELECT COUNT(DISTINCT o.id) FROM team_members m JOIN teams t ON t.id = m.team_id JOIN organizations o ON o.id = t.org_id AND o.deleted_at IS NULL WHERE m.user_id = @user", conn, Nothing)
                    cmdCount.Parameters.AddWithValue("@user", managerUserId)
                    Dim cnt = Convert.ToInt32(Await cmdCount.ExecuteScalarAsync())
                    If cnt >= 5 Then Throw New AuthException("该用户加入的组织已达 5 个上限，不能自动加入。")
                End Using

                ' INSERT IGNORE leaves an existing membership row in place instead of failing.
                Using cmdJoin As New MySqlCommand("INSERT IGNORE INTO team_members (team_id, user_id) VALUES (@team, @user)", conn, Nothing)
                    cmdJoin.Parameters.AddWithValue("@team", teamId)
                    cmdJoin.Parameters.AddWithValue("@user", managerUserId)
                    Await cmdJoin.ExecuteNonQueryAsync()
                End Using
                ' This log entry names the new manager as its user, while the grant entry below
                ' names the admin.
                Await WriteOrgLogAsync(conn, orgId, teamId, managerUserId, "team_member_add", "指定团队管理员时自动加入团队", Nothing)
            End If

            ' Super admins, the team's creator, the organization's admin and users listed in
            ' org_admins already manage the team, so a grant to any of them is rejected.
            Using cmdHasManageRight As New MySqlCommand("SELECT COUNT(*) FROM users u LEFT JOIN teams t ON t.id = @team LEFT JOIN organizations o ON o.id = t.org_id WHERE u.id = @user AND (u.is_super_admin = 1 OR t.created_by = @user OR o.admin_user_id = @user OR EXISTS (SELECT 1 FROM org_admins a WHERE a.org_id = o.id AND a.user_id = @user))", conn, Nothing)
                cmdHasManageRight.Parameters.AddWithValue("@user", managerUserId)
                cmdHasManageRight.Parameters.AddWithValue("@team", teamId)
                Dim hasManageRight = Convert.ToInt32(Await cmdHasManageRight.ExecuteScalarAsync()) > 0
                If hasManageRight Then Throw New AuthException("该账号本身已有团队管理权，不能重复设置。")
            End Using

            ' Only organizations other than this team's are counted. With managed teams in 2 other
            ' organizations the grant fails, but more teams in this same organization stay
            ' allowed.
            Using cmdCrossCount As New MySqlCommand("SELECT COUNT(DISTINCT t.org_id) FROM team_managers m JOIN teams t ON t.id = m.team_id WHERE m.user_id = @user AND t.org_id <> @org", conn, Nothing)
                cmdCrossCount.Parameters.AddWithValue("@user", managerUserId)
                cmdCrossCount.Parameters.AddWithValue("@org", orgId.Value)
                Dim crossCount = Convert.ToInt32(Await cmdCrossCount.ExecuteScalarAsync())
                If crossCount >= 2 Then Throw New AuthException("该用户已有 2 个组织的团队管理权。")
            End Using

            Using cmdTeamCount As New MySqlCommand("SELECT COUNT(*) FROM team_managers WHERE team_id = @team", conn, Nothing)
                cmdTeamCount.Parameters.AddWithValue("@team", teamId)
                Dim teamManagerCount = Convert.ToInt32(Await cmdTeamCount.ExecuteScalarAsync())
                ' A team that already has 2 managers rejects a third. The user being granted is
                ' not among them, because existing managers returned earlier.
                If teamManagerCount >= 2 Then Throw New AuthException("每个团队最多 2 个团队管理员。")
            End Using

            Using cmd As New MySqlCommand("INSERT IGNORE INTO team_managers (team_id, user_id, granted_by) VALUES (@team, @user, @admin)", conn, Nothing)
                cmd.Parameters.AddWithValue("@team", teamId)
                cmd.Parameters.AddWithValue("@user", managerUserId)
                cmd.Parameters.AddWithValue("@admin", adminUserId)
                Await cmd.ExecuteNonQueryAsync()
            End Using
            Await WriteOrgLogAsync(conn, orgId, teamId, adminUserId, "team_manager_grant", $"授予团队管理权：{managerUserId}", Nothing)
            ' Commit is reached only after every check has passed; an exception disposes the
            ' transaction without committing it.
            trx.Commit()
        End Using
    End Function

#End Region
End Class
