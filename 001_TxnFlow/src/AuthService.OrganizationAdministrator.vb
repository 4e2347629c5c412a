' Lets an organization's creator, or a super admin, appoint another user as administrator of a
' non-system organization, or hand administration back to the creator. Both methods follow the
' same path: check that the caller's session can write, load the organization's creator and system
' flag, and apply the same ownership rules. They then update organizations.admin_user_id and write
' an organization log entry. Appointing also checks the target account, makes the user a member
' and sets the user's is_admin flag. Every statement runs on one connection and passes no
' transaction.
Option Strict On
Option Explicit On

Imports TxnFlow.Data

Partial Public NotInheritable Class AuthService

#Region "Organization Admin"
    Public Async Function SetOrganizationAdministratorAsync(callerUserId As Long, orgId As Long, newAdminUserId As Long) As Task
        Dim session = Await GetSessionAsync(callerUserId)
        ' A missing session gets the same read-only error as a read-only one.
        If session Is Nothing OrElse session.IsReadOnly Then Throw New AuthException("当前账号为只读状态。")
        Using conn = Await OpenAsync()
            Dim creatorId As Long
            Dim isSystem As Boolean
            ' The deleted_at filter means a dissolved organization gets the same "not found" error
            ' as one that never existed.
            Using cmd As New MySqlCommand("SELECT created_by, is_system FROM organizations WHERE id = @org AND deleted_at IS NULL", conn, Nothing)
                cmd.Parameters.AddWithValue("@org", orgId)
                Using reader = Await cmd.ExecuteReaderAsync()
                    If Not Await reader.ReadAsync() Then Throw New AuthException("组织不存在或已解散。")
                    creatorId = Convert.ToInt64(reader.GetValue(0))
                    ' is_system counts as true only when it equals 1; any other value is treated
                    ' as an ordinary organization.
                    isSystem = Convert.ToInt32(reader.GetValue(1)) = 1
                End Using
            End Using
            If isSystem Then Throw New AuthException("系统管理组织不能任命管理员。")
            ' Super admins skip the creator check. Anyone else must be the creator.
            If Not session.IsSuperAdmin AndAlso callerUserId <> creatorId Then Throw New AuthException("只有组织创建者可以任命管理员。")
            ' The creator cannot be the target, because clearing the administrator already writes
            ' the creator's id into admin_user_id.
            If newAdminUserId = creatorId Then Throw New AuthException("创建者不能重复任命为管理员。")
            Using cmd As New MySqlCommand("SELECT is_active, is_org_managed FROM users WHERE id = @id", conn, Nothing)
                cmd.Parameters.AddWithValue("@id", newAdminUserId)
                Using reader = Await cmd.ExecuteReaderAsync()
                    If Not Await reader.ReadAsync() Then Throw New AuthException("账号不存在。")
                    ' Only is_active = 1 counts as active. For example, 0 is rejected here.
                    If Convert.ToInt32(reader.GetValue(0)) <> 1 Then Throw New AuthException("该账号已停用。")
                    ' Users with is_org_managed = 1 cannot become administrators.
                    If Convert.ToInt32(reader.GetValue(1)) = 1 Then Throw New AuthException("组织内用户不能担任管理员。")
                End Using
            End Using
            ' Membership is ensured before admin_user_id points at the user. The caller and a
            ' reason text are passed along for the record.
            Await EnsureOrgMemberAsync(conn, orgId, newAdminUserId, callerUserId, "任命组织管理员时自动加入组织")
            Using cmd As New MySqlCommand("UPDATE organizations SET admin_user_id = @admin WHERE id = @id", conn, Nothing)
                cmd.Parameters.AddWithValue("@admin", newAdminUserId)
                cmd.Parameters.AddWithValue("@id", orgId)
                Await cmd.ExecuteNonQueryAsync()
            End Using
            Using cmd As New MySqlCommand("UPDATE users SET is_admin = 1 WHERE id = @id", conn, Nothing)
                cmd.Parameters.AddWithValue("@id", newAdminUserId)
                Await cmd.ExecuteNonQueryAsync()
            End Using
            Await WriteOrgLogAsync(conn, orgId, Nothing, callerUserId, "org_admin_appoint", $"任命组织管理员：{newAdminUserId}", Nothing)
        End Using
    End Function

    Public Async Function ClearOrganizationAdministratorAsync(callerUserId As Long, orgId As Long) As Task
        Dim session = Await GetSessionAsync(callerUserId)
        If session Is Nothing OrElse session.IsReadOnly Then Throw New AuthException("当前账号为只读状态。")
        Using conn = Await OpenAsync()
            Dim creatorId As Long
            Dim isSystem As Boolean
            Using cmd As New MySqlCommand("SELECT created_by, is_system FROM organizations WHERE id = @org AND deleted_at IS NULL", conn, Nothing)
                cmd.Parameters.AddWithValue("@org", orgId)
                Using reader = Await cmd.ExecuteReaderAsync()
                    If Not Await reader.ReadAsync() Then Throw New AuthException("组织不存在或已解散。")
                    creatorId = Convert.ToInt64(reader.GetValue(0))
                    isSystem = Convert.ToInt32(reader.GetValue(1)) = 1
                End Using
            End Using
            If isSystem Then Throw New AuthException("系统管理组织不能撤销管理员。")
            If Not session.IsSuperAdmin AndAlso callerUserId <> creatorId Then Throw New AuthException("只有组织创建者可以撤销管理员。")
            ' The creator's id is written here instead of NULL, so after this call the creator is
            ' the administrator.
            Using cmd As New MySqlCommand("UPDATE organizations SET admin_user_id = @admin WHERE id = @id", conn, Nothing)
                cmd.Parameters.AddWithValue("@admin", creatorId)
                cmd.Parameters.AddWithValue("@id", orgId)
                Await cmd.ExecuteNonQueryAsync()
            End Using
            Await WriteOrgLogAsync(conn, orgId, Nothing, callerUserId, "org_admin_clear", "撤销组织管理员，由创建者管理", Nothing)
        End Using
    End Function

#End Region

End Class
