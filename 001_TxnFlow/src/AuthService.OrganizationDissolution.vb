' Handles two administrative changes to an organization: setting its team limit and dissolving it.
' Both refuse system organizations and check that the caller has authority before writing
' anything. Both then record an organization log entry. Dissolution is a soft delete that stamps
' deleted_at and deactivates the organization-managed users who belong to it.
Option Strict On
Option Explicit On

Imports TxnFlow.Data

Partial Public NotInheritable Class AuthService
    ''' <summary>
    ''' Checks run in a fixed order: system organization, then caller permission, then the value. An
    ''' unauthorized caller passing zero therefore gets the permission error, not the range error.
    ''' </summary>
    Public Async Function SetOrganizationTeamLimitAsync(callerUserId As Long, orgId As Long, maxTeams As Integer) As Task
        Using cn = Await OpenAsync()
            Using cmd As New MySqlCommand("SELECT COUNT(*) FROM organizations WHERE id = @id AND is_system = 1", cn, Nothing)
                cmd.Parameters.AddWithValue("@id", orgId)
                If Convert.ToInt32(Await cmd.ExecuteScalarAsync()) > 0 Then Throw New AuthException("系统管理组织不能调整团队上限。")
            End Using
        End Using
        If Not Await IsSuperAdminAsync(callerUserId) Then
            Using gate = Await OpenAsync()
                ' A non-super-admin qualifies by belonging to any non-deleted team whose
                ' function_type is 'team_limit'.
                Using cmd As New MySqlCommand("SELECT COUNT(*) FROM team_members m JOIN teams t ON t.id = m.team_id WHERE m.user_id = @user AND t.function_type = 'team_limit' AND t.deleted_at IS NULL", gate, Nothing)
                    cmd.Parameters.AddWithValue("@user", callerUserId)
                    If Convert.ToInt32(Await cmd.ExecuteScalarAsync()) = 0 Then Throw New AuthException("只有团队数量管理团队可以调整上限。")
                End Using
            End Using
        End If
        If maxTeams < 1 Then Throw New AuthException("团队上限必须为正整数。")
        Using cn = Await OpenAsync()
            Using cmd As New MySqlCommand("UPDATE organizations SET max_teams = @max WHERE id = @id", cn, Nothing)
                cmd.Parameters.AddWithValue("@max", maxTeams) : cmd.Parameters.AddWithValue("@id", orgId)
                ' Zero affected rows is reported as a missing organization.
                If Await cmd.ExecuteNonQueryAsync() = 0 Then Throw New AuthException("组织不存在。")
            End Using
            Await WriteOrgLogAsync(cn, orgId, Nothing, callerUserId, "org_team_limit", $"设置团队数量上限：{maxTeams}", Nothing)
        End Using
    End Function

    Public Async Function DissolveOrganizationAsync(callerUserId As Long, orgId As Long) As Task
        Using cn = Await OpenAsync()
            Dim isSystem = False, creator As Long
            Using cmd As New MySqlCommand("SELECT is_system, created_by FROM organizations WHERE id = @id AND deleted_at IS NULL", cn, Nothing)
                cmd.Parameters.AddWithValue("@id", orgId)
                Using r = Await cmd.ExecuteReaderAsync()
                    If Not Await r.ReadAsync() Then Throw New AuthException("组织不存在或已解散。")
                    isSystem = Convert.ToInt32(r.GetValue(0)) = 1 : creator = Convert.ToInt64(r.GetValue(1))
                End Using
            End Using
            If isSystem Then Throw New AuthException("系统管理组织不能解散。")
            ' AndAlso short-circuits, so the creator skips both permission lookups and a super
            ' admin skips the functional check.
            Dim cannotDissolve = creator <> callerUserId AndAlso Not Await IsSuperAdminAsync(callerUserId) AndAlso Not Await HasFunctionalPermissionAsync(callerUserId, "org_lifecycle")
            If cannotDissolve Then Throw New AuthException("只有组织创建者或组织删除恢复团队可以解散组织。")
            ' Repeating deleted_at IS NULL makes a concurrent dissolve after the read match zero
            ' rows, so it raises the error instead of restamping the timestamp.
            Using cmd As New MySqlCommand("UPDATE organizations SET deleted_at = NOW() WHERE id = @id AND deleted_at IS NULL", cn, Nothing)
                cmd.Parameters.AddWithValue("@id", orgId)
                If Await cmd.ExecuteNonQueryAsync() = 0 Then Throw New AuthException("组织不存在或已解散。")
            End Using
            ' Only users whose home organization is this one and who are flagged as
            ' organization-managed are deactivated. Other users are left unchanged.
            Using cmd As New MySqlCommand("UPDATE users SET is_active = 0 WHERE home_org_id = @org AND is_org_managed = 1", cn, Nothing)
                cmd.Parameters.AddWithValue("@org", orgId) : Await cmd.ExecuteNonQueryAsync()
            End Using
            Await WriteOrgLogAsync(cn, orgId, Nothing, callerUserId, "org_dissolve", "解散组织，保留团队数据", Nothing)
        End Using
    End Function
End Class
