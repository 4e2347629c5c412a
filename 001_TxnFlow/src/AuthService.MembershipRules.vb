' Enforces organization membership rules when users are placed into teams, running every query on
' the caller's open MySQL connection with no transaction passed to the commands.
' EnsureOrgMemberAsync runs the join check in EnsureManagedUserCanJoinTeamAsync when the org
' already has an active team. It then adds the user to the org's lowest-id active team, creating a
' default team if none exists, and logs each change through WriteOrgLogAsync. A rule violation
' surfaces as AuthException before any insert happens.
Imports System.Text.Json
Imports TxnFlow.Data
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Security.Cryptography
Partial Public NotInheritable Class AuthService
    ''' <summary>
    ''' Returns silently when the team has no org, the user row is missing, the user has no creator
    ''' or is a super admin. Otherwise an org-managed user must match the team's org, and a user
    ''' whose creator is not a super admin must not belong to a team in any other org.
    ''' </summary>
    Private Async Function EnsureManagedUserCanJoinTeamAsync(conn As MySqlConnection, teamId As Long, userId As Long) As Task
        Dim teamOrgId As Long
        Using teamOrgCmd As New MySqlCommand("SELECT org_id FROM teams WHERE id = @team", conn, Nothing)
            teamOrgCmd.Parameters.AddWithValue("@team", teamId)
            Dim teamOrgObj = Await teamOrgCmd.ExecuteScalarAsync()
            ' A missing team or a team with a NULL org_id means no rule applies.
            If teamOrgObj Is Nothing OrElse teamOrgObj Is DBNull.Value Then Exit Function
            teamOrgId = Convert.ToInt64(teamOrgObj)
        End Using

        Dim isSuperAdmin = False
        Dim creatorId As Long? = Nothing
        Using userCmd As New MySqlCommand("SELECT created_by, is_super_admin FROM users WHERE id = @user", conn, Nothing)
            userCmd.Parameters.AddWithValue("@user", userId)
            Using reader = Await userCmd.ExecuteReaderAsync()
                If Not Await reader.ReadAsync() Then Exit Function
                creatorId = If(reader.IsDBNull(0), CType(Nothing, Long?), Convert.ToInt64(reader.GetValue(0)))
                isSuperAdmin = (Convert.ToInt32(reader.GetValue(1)) = 1)
            End Using
        End Using

        ' Users with a NULL created_by and super admins skip every later check, including the
        ' home-org check.
        If Not creatorId.HasValue OrElse isSuperAdmin Then Exit Function

        Using orgCmd As New MySqlCommand("SELECT is_org_managed, home_org_id FROM users WHERE id = @user", conn, Nothing)
            orgCmd.Parameters.AddWithValue("@user", userId)
            Using reader = Await orgCmd.ExecuteReaderAsync()
                Dim orgRow = Await reader.ReadAsync()
                ' If the second read finds no row, AndAlso keeps the column from being read and
                ' isOrgManaged stays False.
                Dim isOrgManaged = orgRow AndAlso Convert.ToInt32(reader.GetValue(0)) = 1
                If isOrgManaged Then
                    Dim homeOrg = If(reader.IsDBNull(1), 0L, Convert.ToInt64(reader.GetValue(1)))
                    ' A home org of 0 or NULL means the user is unbound. For example, home_org_id
                    ' 5 with team org 7 throws, while home 7 passes on to the creator check.
                    If homeOrg > 0 AndAlso homeOrg <> teamOrgId Then
                        Throw New AuthException("组织内用户只能在所属组织内使用。")
                    End If
                End If
            End Using
        End Using

        Using creatorCmd As New MySqlCommand("SELECT is_super_admin FROM users WHERE id = @creator", conn, Nothing)
            creatorCmd.Parameters.AddWithValue("@creator", creatorId.Value)
            Dim creatorObj = Await creatorCmd.ExecuteScalarAsync()
            ' Users created by a super admin skip the cross-org count but have already passed the
            ' home-org check above.
            If creatorObj IsNot Nothing AndAlso creatorObj IsNot DBNull.Value AndAlso Convert.ToInt32(creatorObj) = 1 Then Exit Function
        End Using

        Using restrictCmd As New MySqlCommand("SELECT COUNT(DISTINCT t.org_id) FROM team_members m JOIN teams t ON t.id = m.team_id WHERE m.user_id = @user AND t.org_id <> @org", conn, Nothing)
            restrictCmd.Parameters.AddWithValue("@user", userId)
            restrictCmd.Parameters.AddWithValue("@org", teamOrgId)
            ' Counts distinct other orgs across the user's memberships, deleted teams included.
            ' For example, a user in teams of orgs 3 and 4 joining org 3 gives a count of 1, which
            ' throws.
            If Convert.ToInt32(Await restrictCmd.ExecuteScalarAsync()) > 0 Then
                Throw New AuthException("管理员新建的用户不能加入其他组织。")
            End If
        End Using
    End Function
    ''' <summary>
    ''' Only one membership per org is ensured, so a user already in any team of the org causes no
    ''' insert and no log.
    ''' </summary>
    Private Async Function EnsureOrgMemberAsync(conn As MySqlConnection, orgId As Long, userId As Long, actorId As Long, note As String) As Task
        ' There is no ORDER BY here. That is harmless, because the join check reads only the
        ' team's org_id.
        Using defaultTeamCmd As New MySqlCommand("SELECT id FROM teams WHERE org_id = @org AND deleted_at IS NULL LIMIT 1", conn, Nothing)
            defaultTeamCmd.Parameters.AddWithValue("@org", orgId)
            Dim defaultTeamObj = Await defaultTeamCmd.ExecuteScalarAsync()
            If defaultTeamObj IsNot Nothing AndAlso defaultTeamObj IsNot DBNull.Value Then
                Await EnsureManagedUserCanJoinTeamAsync(conn, Convert.ToInt64(defaultTeamObj), userId)
            End If
        End Using

        Using orgCountCmd As New MySqlCommand("SELECT COUNT(*) FROM team_members m JOIN teams t ON t.id = m.team_id WHERE m.user_id = @user AND t.org_id = @org", conn, Nothing)
            orgCountCmd.Parameters.AddWithValue("@user", userId)
            orgCountCmd.Parameters.AddWithValue("@org", orgId)
            If Convert.ToInt32(Await orgCountCmd.ExecuteScalarAsync()) > 0 Then Exit Function
        End Using

        Dim teamId As Long
        Using teamIdCmd As New MySqlCommand("SELECT id FROM teams WHERE org_id = @org AND deleted_at IS NULL ORDER BY id LIMIT 1", conn, Nothing)
            teamIdCmd.Parameters.AddWithValue("@org", orgId)
            Dim teamIdObj = Await teamIdCmd.ExecuteScalarAsync()
            If teamIdObj IsNot Nothing AndAlso teamIdObj IsNot DBNull.Value Then
                teamId = Convert.ToInt64(teamIdObj)
            Else
                ' This branch is reached only when no active team exists, so the join check above
                ' did not run. The name ends in the org id, so org 12 yields a name ending in
                ' "-12".
                Using createCmd As New MySqlCommand("INSERT INTO teams (name, created_by, org_id) VALUES (@name, @user, @org)", conn, Nothing)
                    createCmd.Parameters.AddWithValue("@name", "默认团队-" & orgId)
                    createCmd.Parameters.AddWithValue("@user", userId)
                    createCmd.Parameters.AddWithValue("@org", orgId)
                    Await createCmd.ExecuteNonQueryAsync()
                    ' Holds the auto-increment id produced by this insert on this connection.
                    teamId = createCmd.LastInsertedId
                End Using
                Await WriteOrgLogAsync(conn, orgId, teamId, actorId, "team_create", "创建默认团队", Nothing)
            End If
        End Using

        ' INSERT IGNORE turns a duplicate (team, user) pair into a no-op, while the log below is
        ' still written.
        Using addCmd As New MySqlCommand("INSERT IGNORE INTO team_members (team_id, user_id) VALUES (@team, @user)", conn, Nothing)
            addCmd.Parameters.AddWithValue("@team", teamId)
            addCmd.Parameters.AddWithValue("@user", userId)
            Await addCmd.ExecuteNonQueryAsync()
        End Using
        Await WriteOrgLogAsync(conn, orgId, teamId, actorId, "team_member_add", note, Nothing)
    End Function
End Class
