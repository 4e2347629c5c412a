' Lets a super admin set or clear an organization's expiry time, and lets users read
' organization/team logs and task progress logs scoped by their role. Each method checks the
' caller first. The expiry setter requires a super admin through EnsureSuperAdminAsync. The two
' log readers load the viewer's session and count the organizations the user administers. They
' then choose a WHERE fragment by role, splice it into a fixed query, and pass days, user id and
' the optional org filter to ReadLogsAsync. The admin check runs on its own connection, which is
' closed before the log query starts.
Imports TxnFlow.Data

Partial Public NotInheritable Class AuthService

    Public Async Function SetOrganizationExpiryAsync(ByVal superUserId As Long, ByVal orgId As Long, ByVal expiresAt As DateTime?) As Task
        Await EnsureSuperAdminAsync(superUserId)
        Using conn = Await OpenAsync()
            ' System organizations are rejected before any update, so they can never carry an
            ' expiry.
            Using cmd As New MySqlCommand("SELECT COUNT(*) FROM organizations WHERE id = @id AND is_system = 1", conn, Nothing)
                cmd.Parameters.AddWithValue("@id", orgId)
                If Convert.ToInt32(Await cmd.ExecuteScalarAsync()) > 0 Then
                    Throw New AuthException("系统管理组织不能设置有效期。")
                End If
            End Using
            Using cmd As New MySqlCommand("UPDATE organizations SET expires_at = @expires WHERE id = @id", conn, Nothing)
                ' A null expiresAt stores NULL, which the log text records as permanent.
                cmd.Parameters.AddWithValue("@expires", If(expiresAt.HasValue, CObj(expiresAt.Value), DBNull.Value))
                cmd.Parameters.AddWithValue("@id", orgId)
                Dim affected As Integer = Await cmd.ExecuteNonQueryAsync()
                ' Zero affected rows is treated as a missing organization.
                If affected = 0 Then
                    Throw New AuthException("组织不存在。")
                End If
            End Using
            ' The log row is written on the same connection, only after the update succeeded; the
            ' team argument is Nothing because the change applies to the whole organization.
            Await WriteOrgLogAsync(conn, orgId, Nothing, superUserId, "org_expiry", String.Format("设置组织有效期：{0}", If(expiresAt.HasValue, expiresAt.Value.ToString("yyyy-MM-dd HH:mm"), "永久")), Nothing)
        End Using
    End Function

    ' 领导查看所在组织团队日志：自己为管理员的组织 + 自己属组团队所在组织
    Public Async Function ListOrgTeamLogsForUserAsync(ByVal userId As Long, ByVal days As Integer, Optional ByVal orgFilterId As Long? = Nothing) As Task(Of List(Of OperationLogInfo))
        Dim viewer = Await GetSessionAsync(userId)
        Dim isOrgAdmin As Boolean = False
        Using conn = Await OpenAsync()
            ' Counts organizations where the user is the primary admin or is listed in org_admins;
            ' any match makes the user an org admin.
            Using cmd As New MySqlCommand("SELECT COUNT(*) FROM organizations o WHERE o.admin_user_id = @me OR EXISTS (SELECT 1 FROM org_admins a WHERE a.org_id = o.id AND a.user_id = @me)", conn, Nothing)
                cmd.Parameters.AddWithValue("@me", userId)
                isOrgAdmin = Convert.ToInt32(Await cmd.ExecuteScalarAsync()) > 0
            End Using
        End Using
        Dim orgScope As String
        ' Scope is chosen by role, and orgFilterId is used only in the super admin branch; org
        ' admins and other users get the same scope whatever filter is passed.
        If viewer.IsSuperAdmin Then
            If orgFilterId.HasValue Then
                orgScope = "l.org_id = @orgFilter"
            Else
                ' Without a filter, a super admin sees logs of organizations that contain a team
                ' they belong to, plus their own entries.
                orgScope = "(l.org_id IN (SELECT t2.org_id FROM team_members m JOIN teams t2 ON t2.id = m.team_id WHERE m.user_id = @me) OR l.user_id = @me)"
            End If
        ElseIf isOrgAdmin Then
            ' Org admins see logs tagged with an administered organization or with a team inside
            ' one.
            orgScope = "(l.org_id IN (SELECT id FROM organizations WHERE admin_user_id = @me OR EXISTS (SELECT 1 FROM org_admins a WHERE a.org_id = organizations.id AND a.user_id = @me)) OR l.team_id IN (SELECT t.id FROM teams t WHERE t.org_id IN (SELECT id FROM organizations WHERE admin_user_id = @me OR EXISTS (SELECT 1 FROM org_admins a WHERE a.org_id = organizations.id AND a.user_id = @me))))"
        Else
            ' Everyone else sees only logs of teams they manage.
            orgScope = "l.team_id IN (SELECT team_id FROM team_managers WHERE user_id = @me)"
        End If
        ' The window follows the database clock: days = 7 keeps entries created since NOW() minus
        ' 7 days, and at most the newest 2000 rows come back.
        Return Await ReadLogsAsync(
"SELECT l.id, l.org_id, o.name AS org_name, l.team_id, t.name AS team_name, u.display_name AS user_name, l.action, l.note, l.created_at FROM org_team_logs l LEFT JOIN organizations o ON o.id = l.org_id LEFT JOIN teams t ON t.id = l.team_id LEFT JOIN users u ON u.id = l.user_id WHERE l.created_at >= DATE_SUB(NOW(), INTERVAL @days DAY) AND " & orgScope & " ORDER BY l.created_at DESC LIMIT 2000", days, userId, orgFilterId)
    End Function

    ' 领导查看所在组织任务日志：自己为管理员的组织 + 自己属组组织
    Public Async Function ListTaskLogsForUserAsync(ByVal userId As Long, ByVal days As Integer, Optional ByVal orgFilterId As Long? = Nothing) As Task(Of List(Of OperationLogInfo))
        Dim viewer = Await GetSessionAsync(userId)
        Dim isOrgAdmin As Boolean = False
        Using conn = Await OpenAsync()
            Using cmd As New MySqlCommand("SELECT COUNT(*) FROM organizations o WHERE o.admin_user_id = @me OR EXISTS (SELECT 1 FROM org_admins a WHERE a.org_id = o.id AND a.user_id = @me)", conn, Nothing)
                cmd.Parameters.AddWithValue("@me", userId)
                isOrgAdmin = Convert.ToInt32(Await cmd.ExecuteScalarAsync()) > 0
            End Using
        End Using
        Dim orgScope As String
        If viewer.IsSuperAdmin Then
            If orgFilterId.HasValue Then
                orgScope = "tm.org_id = @orgFilter"
            Else
                ' Task progress reaches its organization through the task's team; the LEFT JOIN
                ' leaves tm.org_id NULL for tasks without a team, so such rows can match only
                ' through p.user_id.
                orgScope = "(tm.org_id IN (SELECT t2.org_id FROM team_members m JOIN teams t2 ON t2.id = m.team_id WHERE m.user_id = @me) OR p.user_id = @me)"
            End If
        ElseIf isOrgAdmin Then
            orgScope = "(tm.org_id IN (SELECT id FROM organizations WHERE admin_user_id = @me OR EXISTS (SELECT 1 FROM org_admins a WHERE a.org_id = organizations.id AND a.user_id = @me)))"
        Else
            ' Regular users see their own progress entries and entries on tasks of teams they
            ' manage.
            orgScope = "(p.user_id = @me OR t.team_id IN (SELECT team_id FROM team_managers WHERE user_id = @me))"
        End If
        ' The task title is returned in the team_name column.
        Return Await ReadLogsAsync(
"SELECT p.id, tm.org_id, o.name AS org_name, t.team_id, t.title AS team_name, u.display_name AS user_name, p.action, p.note, p.created_at FROM task_progress p JOIN tasks t ON t.id = p.task_id LEFT JOIN teams tm ON tm.id = t.team_id LEFT JOIN organizations o ON o.id = tm.org_id LEFT JOIN users u ON u.id = p.user_id WHERE p.created_at >= DATE_SUB(NOW(), INTERVAL @days DAY) AND " & orgScope & " ORDER BY p.created_at DESC LIMIT 2000", days, userId, orgFilterId)
    End Function

End Class
