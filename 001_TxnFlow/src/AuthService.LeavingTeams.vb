' Handles a user leaving a team and a team owner removing a member. Both paths delete the user's
' team_members and team_managers rows over one connection, then drop the user's org_admins row for
' the team's organisation once no team in that organisation still lists them. LeaveTeamByKeyAsync
' turns a key into a team id and hands off to LeaveTeamAsync. The membership delete always runs
' before the admin cleanup, so the cleanup's check no longer counts the team just left.
Imports TxnFlow.Data

Partial Public NotInheritable Class AuthService

    ''' <summary>
    ''' The refusals come in a fixed order: a missing or read-only session, a missing team, the
    ''' team's creator, then an org-managed user. Each one throws before any row is deleted.
    ''' </summary>
    Public Async Function LeaveTeamAsync(userId As Long, teamId As Long) As Task
        Dim session = Await GetSessionAsync(userId)
        If session Is Nothing OrElse session.IsReadOnly Then Throw New AuthException("当前账号为只读状态，不能退出团队。")
        Using conn = Await OpenAsync()
            Using ownerCmd As New MySqlCommand("SELECT created_by FROM teams WHERE id = @team", conn, Nothing)
                ownerCmd.Parameters.AddWithValue("@team", teamId)
                Dim ownerValue = Await ownerCmd.ExecuteScalarAsync()
                If ownerValue Is Nothing OrElse ownerValue Is DBNull.Value Then Throw New AuthException("团队不存在。")
                ' For example, if userId 7 asks to leave a team whose created_by is 7, the call
                ' throws here.
                If Convert.ToInt64(ownerValue) = userId Then Throw New AuthException("团队创建人不能退出自己的团队。")
            End Using

            Using managedCmd As New MySqlCommand("SELECT is_org_managed FROM users WHERE id = @user", conn, Nothing)
                managedCmd.Parameters.AddWithValue("@user", userId)
                Dim managedValue = Await managedCmd.ExecuteScalarAsync()
                ' Only a stored value of 1 blocks leaving; a null or 0 flag lets the user through.
                If managedValue IsNot Nothing AndAlso managedValue IsNot DBNull.Value AndAlso Convert.ToInt32(managedValue) = 1 Then Throw New AuthException("组织内用户不能退出组织。")
            End Using

            Using removeMemberCmd As New MySqlCommand("DELETE FROM team_members WHERE team_id = @team AND user_id = @user", conn, Nothing)
                removeMemberCmd.Parameters.AddWithValue("@team", teamId)
                removeMemberCmd.Parameters.AddWithValue("@user", userId)
                Dim removed = Await removeMemberCmd.ExecuteNonQueryAsync()
                ' No deleted row means the user was not a member. The call throws here, before the
                ' manager, admin or log steps run.
                If removed = 0 Then Throw New AuthException("你不在该团队中。")
            End Using

            Using removeManagerCmd As New MySqlCommand("DELETE FROM team_managers WHERE team_id = @team AND user_id = @user", conn, Nothing)
                removeManagerCmd.Parameters.AddWithValue("@team", teamId)
                removeManagerCmd.Parameters.AddWithValue("@user", userId)
                ' The row count is ignored because a member need not also be a manager.
                Await removeManagerCmd.ExecuteNonQueryAsync()
            End Using

            ' This lookup runs after the member row is gone. Example: a user in teams A and B of
            ' org 5 who leaves A leaves a count of 1, so the admin row stays. Leaving B later
            ' gives 0, and the admin row is deleted.
            Using orgCmd As New MySqlCommand("SELECT org_id FROM teams WHERE id = @team", conn, Nothing)
                orgCmd.Parameters.AddWithValue("@team", teamId)
                Dim orgValue = Await orgCmd.ExecuteScalarAsync()
                ' A team with no organisation skips the admin cleanup entirely.
                If orgValue IsNot Nothing AndAlso orgValue IsNot DBNull.Value Then
                    Dim orgId = Convert.ToInt64(orgValue)
                    Using remainingCmd As New MySqlCommand("SELECT COUNT(*) FROM team_members m JOIN teams t ON t.id = m.team_id WHERE m.user_id = @user AND t.org_id = @org", conn, Nothing)
                        remainingCmd.Parameters.AddWithValue("@user", userId)
                        remainingCmd.Parameters.AddWithValue("@org", orgId)
                        Dim remaining = Convert.ToInt32(Await remainingCmd.ExecuteScalarAsync())
                        If remaining = 0 Then
                            Using removeAdminCmd As New MySqlCommand("DELETE FROM org_admins WHERE org_id = @org AND user_id = @user", conn, Nothing)
                                removeAdminCmd.Parameters.AddWithValue("@org", orgId)
                                removeAdminCmd.Parameters.AddWithValue("@user", userId)
                                Await removeAdminCmd.ExecuteNonQueryAsync()
                            End Using
                        End If
                    End Using
                End If
            End Using
            ' The log entry is written only after every delete has finished; any earlier throw
            ' skips it.
            Await WriteOrgLogAsync(conn, Nothing, teamId, userId, "team_member_leave", "自行退出团队", Nothing)
        End Using
    End Function

    ''' <summary>
    ''' All permission and membership checks happen inside LeaveTeamAsync.
    ''' </summary>
    Public Async Function LeaveTeamByKeyAsync(userId As Long, key As String) As Task
        Dim teamId = Await ResolveTeamIdAsync(key)
        Await LeaveTeamAsync(userId, teamId)
    End Function

    ''' <summary>
    ''' The caller's write access and team ownership are checked before the connection opens. Unlike
    ''' leaving, a non-member here simply deletes zero rows, and no log entry is written.
    ''' </summary>
    Public Async Function RemoveTeamMemberAsync(adminUserId As Long, teamId As Long, userId As Long) As Task
        Await EnsureAdminWritableAsync(adminUserId)
        Await EnsureTeamOwnerAsync(adminUserId, teamId)
        Using conn = Await OpenAsync()
            Using ownerCmd As New MySqlCommand("SELECT created_by FROM teams WHERE id = @team", conn, Nothing)
                ownerCmd.Parameters.AddWithValue("@team", teamId)
                Dim ownerValue = Await ownerCmd.ExecuteScalarAsync()
                ' The creator row is protected even from the team owner.
                If Convert.ToInt64(ownerValue) = userId Then Throw New AuthException("不能移除团队创建人。")
            End Using
            Using removeMemberCmd As New MySqlCommand("DELETE FROM team_members WHERE team_id = @team AND user_id = @user", conn, Nothing)
                removeMemberCmd.Parameters.AddWithValue("@team", teamId)
                removeMemberCmd.Parameters.AddWithValue("@user", userId)
                Await removeMemberCmd.ExecuteNonQueryAsync()
            End Using
            Using removeManagerCmd As New MySqlCommand("DELETE FROM team_managers WHERE team_id = @team AND user_id = @user", conn, Nothing)
                removeManagerCmd.Parameters.AddWithValue("@team", teamId)
                removeManagerCmd.Parameters.AddWithValue("@user", userId)
                Await removeManagerCmd.ExecuteNonQueryAsync()
            End Using
            ' As when leaving: admin right in the organisation goes once no team of it lists the user.
            Using removeAdminCmd As New MySqlCommand("DELETE FROM org_admins WHERE user_id = @user AND org_id = (SELECT org_id FROM teams WHERE id = @team) AND NOT EXISTS (SELECT 1 FROM team_members m JOIN teams t ON t.id = m.team_id WHERE m.user_id = @user AND t.org_id = org_admins.org_id)", conn, Nothing)
                removeAdminCmd.Parameters.AddWithValue("@team", teamId)
                removeAdminCmd.Parameters.AddWithValue("@user", userId)
                ' If the team has no organisation, the subquery yields NULL and org_id = NULL
                ' matches no row, so nothing is deleted.
                Await removeAdminCmd.ExecuteNonQueryAsync()
            End Using
        End Using
    End Function

End Class
