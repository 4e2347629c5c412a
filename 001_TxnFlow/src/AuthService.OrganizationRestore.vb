' Restores a dissolved organization and answers whether an organization is a system one. The
' restore reads the organization's system flag, creator and admin user, then rejects system
' organizations, callers without rights, and organizations dissolved more than a year ago. Only
' then does it clear the deletion mark, reactivate users managed by that organization, possibly
' revoke the admin user's is_admin flag, and write an org log entry. All steps run as separate
' statements on the single connection from OpenAsync, in that order.
Imports TxnFlow.Data

Partial Public NotInheritable Class AuthService
    Public Async Function RestoreOrganizationAsync(callerUserId As Long, orgId As Long) As Task
        Using db = Await OpenAsync()
            Dim isSystem As Boolean
            Dim creatorId As Long
            Dim adminUserId As Long
            ' Matches only rows with deleted_at set, so an active or unknown id both throw the
            ' same error.
            Using cmd As New MySqlCommand("SELECT is_system, created_by, admin_user_id FROM organizations WHERE id = @id AND deleted_at IS NOT NULL", db, Nothing)
                cmd.Parameters.AddWithValue("@id", orgId)
                Using rd = Await cmd.ExecuteReaderAsync()
                    If Not Await rd.ReadAsync() Then Throw New AuthException("组织不存在或未解散。")
                    isSystem = Convert.ToInt32(rd.GetValue(0)) = 1
                    creatorId = Convert.ToInt64(rd.GetValue(1))
                    adminUserId = Convert.ToInt64(rd.GetValue(2))
                End Using
            End Using
            If isSystem Then Throw New AuthException("系统管理组织不能恢复。")
            Dim callerNotCreator = Not (creatorId = callerUserId)
            ' Short-circuits, so the super-admin lookup runs only when the caller is not the
            ' creator.
            Dim notCreatorOrSuperAdmin = callerNotCreator AndAlso Not Await IsSuperAdminAsync(callerUserId)
            ' Access is allowed to the creator, a super admin, or anyone holding the org_lifecycle
            ' functional permission; everyone else throws.
            If notCreatorOrSuperAdmin AndAlso Not Await HasFunctionalPermissionAsync(callerUserId, "org_lifecycle") Then
                Throw New AuthException("只有组织创建者或组织删除恢复团队可以恢复组织。")
            End If
            ' Counts the row only when deleted_at is older than one year before now, so a nonzero
            ' count blocks the restore.
            Using cmd As New MySqlCommand("SELECT COUNT(*) FROM organizations WHERE id = @id AND deleted_at < DATE_SUB(NOW(), INTERVAL 1 YEAR)", db, Nothing)
                cmd.Parameters.AddWithValue("@id", orgId)
                If Convert.ToInt32(Await cmd.ExecuteScalarAsync()) > 0 Then Throw New AuthException("组织解散超过一年，数据已清除，不能恢复。")
            End Using
            Using cmd As New MySqlCommand("UPDATE organizations SET deleted_at = NULL WHERE id = @id", db, Nothing)
                cmd.Parameters.AddWithValue("@id", orgId)
                Await cmd.ExecuteNonQueryAsync()
            End Using
            ' Reactivates only users whose home is this organization and who are flagged as
            ' organization-managed.
            Using cmd As New MySqlCommand("UPDATE users SET is_active = 1 WHERE home_org_id = @org AND is_org_managed = 1", db, Nothing)
                cmd.Parameters.AddWithValue("@org", orgId)
                Await cmd.ExecuteNonQueryAsync()
            End Using
            ' Counts other active organizations in which the admin user belongs to at least one
            ' team, excluding the one being restored.
            Using cmd As New MySqlCommand(
                "SELECT COUNT(DISTINCT o.id) FROM organizations o " &
                "JOIN teams t ON t.org_id = o.id " &
                "JOIN team_members m ON m.team_id = t.id " &
                "WHERE m.user_id = @user AND o.deleted_at IS NULL AND o.id <> @org", db, Nothing)
                cmd.Parameters.AddWithValue("@user", adminUserId)
                cmd.Parameters.AddWithValue("@org", orgId)
                Dim count = Convert.ToInt32(Await cmd.ExecuteScalarAsync())
                ' For example, team membership in two other active organizations gives a count of
                ' 2, which clears is_admin; super admins are left unchanged by the WHERE clause.
                If count >= 2 Then
                    Using adminCmd As New MySqlCommand("UPDATE users SET is_admin = 0 WHERE id = @id AND is_super_admin = 0", db, Nothing)
                        adminCmd.Parameters.AddWithValue("@id", adminUserId)
                        Await adminCmd.ExecuteNonQueryAsync()
                    End Using
                End If
            End Using
            Await WriteOrgLogAsync(db, orgId, Nothing, callerUserId, "org_restore", "恢复组织", Nothing)
        End Using
    End Function

    Public Async Function IsSystemOrganizationAsync(orgId As Long) As Task(Of Boolean)
        Using db = Await OpenAsync()
            Using cmd As New MySqlCommand("SELECT COUNT(*) FROM organizations WHERE id = @id AND is_system = 1", db, Nothing)
                cmd.Parameters.AddWithValue("@id", orgId)
                ' Any matching row makes the result True; a missing id gives False.
                Return Convert.ToInt32(Await cmd.ExecuteScalarAsync()) > 0
            End Using
        End Using
    End Function

End Class
