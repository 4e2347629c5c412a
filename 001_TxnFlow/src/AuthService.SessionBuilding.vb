' Builds a per-user session from a UserInfo record plus database lookups, decides whether the
' session is read-only, records login times, and guards approval actions. BuildSessionAsync copies
' the profile fields, then awaits the team, organization and system-org membership lookups one
' after another before the read-only check. That check may query the creator's admin record
' through IsCreatorExpiredAsync. EnsureApprovalProcessorAsync loads a session through
' GetSessionAsync and throws AuthException unless the user is a super admin or belongs to a
' non-deleted approval team.
Imports TxnFlow.Data

Partial Public NotInheritable Class AuthService

    Private Async Function BuildSessionAsync(info As UserInfo) As Task(Of UserSession)
        Dim session As New UserSession() With {
            .UserId = info.Id,
            .Username = info.Username,
            .DisplayName = info.DisplayName,
            .IsAdmin = info.IsAdmin,
            .IsSuperAdmin = info.IsSuperAdmin,
            .AdminExpiresAt = info.AdminExpiresAt,
            .OrgCreateQuota = info.OrgCreateQuota,
            .IsSelfRegistered = info.IsSelfRegistered,
            .IsTeamOnly = info.IsTeamOnly,
            .IsOrgManaged = info.IsOrgManaged,
            .HomeOrgId = info.HomeOrgId,
            .RepeatRemindMinutes = info.RepeatRemindMinutes,
            .SnoozeMinutes = info.SnoozeMinutes,
            .CheckIntervalSeconds = info.CheckIntervalSeconds
        }
        session.Teams = Await GetUserTeamsAsync(info.Id)
        session.Organizations = Await GetUserOrganizationsAsync(info.Id)

        session.IsSystemOrgMember = Await IsSystemOrgMemberAsync(info.Id)

        ' Super admins are never made read-only. An expired admin's own expiry is tested first,
        ' and only otherwise is the creator's expiry queried, so this block makes at most one
        ' database round trip.
        If Not info.IsSuperAdmin Then
            If info.IsAdmin AndAlso info.IsExpired Then
                session.IsReadOnly = True
                session.ReadOnlyReason = "管理员账号已过期，只能查看。"
            ElseIf Await IsCreatorExpiredAsync(info.CreatedBy) Then
                session.IsReadOnly = True
                session.ReadOnlyReason = "所属管理员账号已过期，只能查看。"
            End If
        End If
        Return session
    End Function

    Private Async Function IsCreatorExpiredAsync(creatorId As Long?) As Task(Of Boolean)
        If creatorId Is Nothing Then Return False
        Using conn = Await OpenAsync()
            ' The is_admin = 1 filter means a creator who is no longer an admin finds no row and
            ' returns False.
            Using cmd As New MySqlCommand("SELECT is_super_admin, admin_expires_at FROM users WHERE id = @id AND is_admin = 1", conn)
                cmd.Parameters.AddWithValue("@id", creatorId.Value)
                Using reader = Await cmd.ExecuteReaderAsync()
                    If Not Await reader.ReadAsync() Then Return False
                    If Convert.ToInt32(reader.GetValue(0)) = 1 Then Return False
                    If reader.IsDBNull(1) Then Return False
                    ' Only a non-null expiry compared against local time can return True, and an
                    ' expiry equal to now counts as expired.
                    Return Convert.ToDateTime(reader.GetValue(1)) <= DateTime.Now
                End Using
            End Using
        End Using
    End Function

    Private Async Function TouchLoginAsync(userId As Long) As Task
        Using conn = Await OpenAsync()
            ' NOW() takes the database server's clock, not the application's.
            Using cmd As New MySqlCommand("UPDATE users SET last_login_at = NOW() WHERE id = @id", conn)
                cmd.Parameters.AddWithValue("@id", userId)
                Await cmd.ExecuteNonQueryAsync()
            End Using
        End Using
    End Function

    Private Async Function EnsureApprovalProcessorAsync(userId As Long) As Task
        Dim session = Await GetSessionAsync(userId)
        If session Is Nothing Then Throw New AuthException("账号不存在。")
        ' Super admins skip the approval-team membership query entirely.
        If session.IsSuperAdmin Then Return

        Using conn = Await OpenAsync()
            Using cmd As New MySqlCommand(
                "SELECT COUNT(*) FROM team_members m JOIN teams t ON t.id = m.team_id " &
                "WHERE m.user_id = @user AND t.function_type = 'approval' AND t.deleted_at IS NULL", conn)
                cmd.Parameters.AddWithValue("@user", userId)
                ' COUNT(*) always yields one numeric row, so zero means the user is in no live
                ' approval team and is rejected.
                Dim count = Convert.ToInt32(Await cmd.ExecuteScalarAsync())
                If count = 0 Then Throw New AuthException("只有创建组织审批团队可以处理。")
            End Using
        End Using
    End Function

End Class
