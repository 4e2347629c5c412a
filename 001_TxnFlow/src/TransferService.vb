' Runs three permission-checked reassignment operations against MySQL: handing a task to an active
' member of its own team, reopening a completed task, and handing an organization event to a
' member. Each public method opens its own connection and reads the record. It then works out the
' caller's rights through a chain of scalar and COUNT queries and checks the target. Only then
' does it run its UPDATE, an optional task_progress INSERT and finally WriteLogAsync on that same
' connection. Every rejection is an InvalidOperationException carrying a user-facing message,
' raised before any write happens.
Imports TxnFlow.Data

''' <summary>
''' Keeps no fields; all state lives in the database and in locals of each call.
''' </summary>
Public NotInheritable Class TransferService

    ''' <summary>
    ''' 移交事件。
    ''' </summary>
    Public Async Function TransferTaskAsync(callerUserId As Long, taskId As Long,
                                            targetUserId As Long?, targetRoleName As String,
                                            targetTeamName As String, note As String) As Task
        ' This one connection serves every command below, including the audit insert in
        ' WriteLogAsync, so it must stay open until the log is written.
        Using conn As New MySqlConnection(AppConst.ConnectionString)
            Await conn.OpenAsync()
            Dim scope As String
            Dim orgId As Long?
            Dim teamId As Long?
            Dim roleId As Long?
            Dim handlerId As Long?
            ' The organization is derived rather than stored: COALESCE takes the team's org first
            ' and falls back to the role's. For example, team 5 in org 2 with role 7 in org 3
            ' yields org 2.
            Using cmd As New MySqlCommand(
                "SELECT t.owner_id, t.team_id, t.role_id, COALESCE(tm.org_id, r.org_id), " &
                "t.handler_id, t.scope " &
                "FROM tasks t " &
                "LEFT JOIN teams tm ON tm.id = t.team_id " &
                "LEFT JOIN org_roles r ON r.id = t.role_id " &
                "WHERE t.id = @id AND t.deleted_at IS NULL", conn)
                cmd.Parameters.AddWithValue("@id", taskId)
                Using dr = Await cmd.ExecuteReaderAsync()
                    ' A missing id and a soft-deleted task (deleted_at set) both end here, because
                    ' the WHERE clause filters out both.
                    If Not Await dr.ReadAsync() Then Throw New InvalidOperationException("事务不存在。")
                    Convert.ToInt64(dr.GetValue(0))
                    ' Nullable columns become Nothing rather than 0, so the HasValue checks below
                    ' can tell whether the task has a team, role or handler.
                    teamId = If(dr.IsDBNull(1), CType(Nothing, Long?), Convert.ToInt64(dr.GetValue(1)))
                    roleId = If(dr.IsDBNull(2), CType(Nothing, Long?), Convert.ToInt64(dr.GetValue(2)))
                    orgId = If(dr.IsDBNull(3), CType(Nothing, Long?), Convert.ToInt64(dr.GetValue(3)))
                    handlerId = If(dr.IsDBNull(4), CType(Nothing, Long?), Convert.ToInt64(dr.GetValue(4)))
                    scope = Convert.ToString(dr.GetValue(5))
                End Using
            End Using

            ' Personal tasks are rejected first. A task whose team and role both fail to join gets
            ' a null org and is rejected on the next line.
            If scope = "personal" Then Throw New InvalidOperationException("个人事件不能移交。")
            If Not orgId.HasValue Then Throw New InvalidOperationException("事件不属于组织，不能移交。")

            ' All four flags start False; the team and role lookups below only run when the task
            ' carries that id, so an absent id leaves its flag False.
            Dim isSystemAdmin = False, isOrgAdmin = False, isTeamManager = False, isRoleMember = False
            Using cmd As New MySqlCommand("SELECT is_super_admin FROM users WHERE id = @id", conn)
                cmd.Parameters.AddWithValue("@id", callerUserId)
                Dim superAdminValue = Await cmd.ExecuteScalarAsync()
                ' ExecuteScalarAsync yields Nothing when no user row exists and DBNull when the
                ' column is NULL; only a stored value of exactly 1 sets the flag.
                isSystemAdmin = superAdminValue IsNot Nothing AndAlso superAdminValue IsNot DBNull.Value AndAlso Convert.ToInt32(superAdminValue) = 1
            End Using
            ' A caller is an org admin either as the organization's admin_user_id or through a row
            ' in org_admins; the COUNT is 0 or 1 because o.id is fixed.
            Using cmd As New MySqlCommand(
                "SELECT COUNT(*) FROM organizations o " &
                "WHERE o.id = @org AND (o.admin_user_id = @user OR " &
                "EXISTS (SELECT 1 FROM org_admins a WHERE a.org_id = o.id AND a.user_id = @user))", conn)
                cmd.Parameters.AddWithValue("@org", orgId.Value)
                cmd.Parameters.AddWithValue("@user", callerUserId)
                isOrgAdmin = Convert.ToInt32(Await cmd.ExecuteScalarAsync()) > 0
            End Using
            If teamId.HasValue Then
                Using cmd As New MySqlCommand(
                    "SELECT COUNT(*) FROM team_managers WHERE team_id = @team AND user_id = @user", conn)
                    cmd.Parameters.AddWithValue("@team", teamId.Value)
                    cmd.Parameters.AddWithValue("@user", callerUserId)
                    isTeamManager = Convert.ToInt32(Await cmd.ExecuteScalarAsync()) > 0
                End Using
            End If
            If roleId.HasValue Then
                Using cmd As New MySqlCommand(
                    "SELECT COUNT(*) FROM org_role_members WHERE role_id = @role AND user_id = @user", conn)
                    cmd.Parameters.AddWithValue("@role", roleId.Value)
                    cmd.Parameters.AddWithValue("@user", callerUserId)
                    isRoleMember = Convert.ToInt32(Await cmd.ExecuteScalarAsync()) > 0
                End Using
            End If

            ' Rights depend on scope. For "team", only a manager of that team qualifies, so an org
            ' admin who manages no team is refused. For "role", role membership, org admin or
            ' super admin each suffice. Any other scope value gives False.
            Dim canEdit = If(scope = "team", isTeamManager,
                          If(scope = "role", isRoleMember OrElse isOrgAdmin OrElse isSystemAdmin, False))
            If Not canEdit Then
                Throw New InvalidOperationException("只有团队管理可移交团队事件；角色事件由角色成员移交。")
            End If

            ' These target checks run only after permission passes. Whitespace-only names count as
            ' empty, so only a user target can get through.
            If Not String.IsNullOrWhiteSpace(targetTeamName) Then
                Throw New InvalidOperationException("团队事务不能移交给其他团队。")
            End If
            If Not String.IsNullOrWhiteSpace(targetRoleName) Then
                Throw New InvalidOperationException("事务不能移交给角色。")
            End If
            ' The team id is required even when permission came through the role branch, so a role
            ' task without a team_id stops here.
            If Not teamId.HasValue Then
                Throw New InvalidOperationException("事件不属于团队，不能移交。")
            End If
            If Not targetUserId.HasValue Then
                Throw New InvalidOperationException("请选择本团队内的接收人。")
            End If

            ' After a transfer the task is always team-scoped in its existing team, with its role
            ' cleared; the scope never changes team.
            Dim transferScope = "team"
            Dim transferTeamId As Long? = teamId
            Dim transferRoleId As Long? = Nothing

            ' The receiver must belong to the task's own team and be an active user; inactive
            ' members give a count of 0 and are refused.
            Using cmd As New MySqlCommand(
                "SELECT COUNT(*) FROM team_members m " &
                "JOIN users u ON u.id = m.user_id " &
                "WHERE m.team_id = @team AND m.user_id = @user AND u.is_active = 1", conn)
                cmd.Parameters.AddWithValue("@team", teamId.Value)
                cmd.Parameters.AddWithValue("@user", targetUserId.Value)
                If Convert.ToInt32(Await cmd.ExecuteScalarAsync()) = 0 Then
                    Throw New InvalidOperationException("只能移交给本团队已加入的成员，不能跨组织或跨团队。")
                End If
            End Using

            ' Overwrites scope, team, role and handler in one statement; the handler becomes the
            ' receiver, not the caller.
            Using cmd As New MySqlCommand(
                "UPDATE tasks SET scope = @scope, team_id = @team, role_id = @role, handler_id = @user " &
                "WHERE id = @id", conn)
                cmd.Parameters.AddWithValue("@scope", transferScope)
                cmd.Parameters.AddWithValue("@team", If(transferTeamId.HasValue, CObj(transferTeamId.Value), DBNull.Value))
                cmd.Parameters.AddWithValue("@role", If(transferRoleId.HasValue, CObj(transferRoleId.Value), DBNull.Value))
                cmd.Parameters.AddWithValue("@user", If(targetUserId.HasValue, CObj(targetUserId.Value), DBNull.Value))
                cmd.Parameters.AddWithValue("@id", taskId)
                Await cmd.ExecuteNonQueryAsync()
            End Using

            ' The progress row credits the caller who made the transfer. A null note is turned
            ' into empty text before trimming, so the row still gets the prefix.
            Using cmd As New MySqlCommand(
                "INSERT INTO task_progress (task_id, user_id, action, note) " &
                "VALUES (@task, @user, 'transfer', @note)", conn)
                cmd.Parameters.AddWithValue("@task", taskId)
                cmd.Parameters.AddWithValue("@user", callerUserId)
                cmd.Parameters.AddWithValue("@note", $"移交事件：{If(note, "").Trim()}")
                Await cmd.ExecuteNonQueryAsync()
            End Using

            ' The log gets the note untrimmed; a null note interpolates as empty text.
            ' transferRoleId is always Nothing here, so role_id is logged as NULL.
            Await WriteLogAsync(conn, orgId, transferTeamId, callerUserId, "task_transfer", $"移交事件：{note}", transferRoleId)
        End Using
    End Function

    ''' <summary>
    ''' 回退已完成事件。
    ''' </summary>
    Public Async Function RevertTaskAsync(callerUserId As Long, taskId As Long, reason As String) As Task
        ' The reason is checked before any connection is opened, so a blank reason costs no
        ' database round trip.
        If String.IsNullOrWhiteSpace(reason) Then Throw New InvalidOperationException("请填写回退说明。")
        Using conn As New MySqlConnection(AppConst.ConnectionString)
            Await conn.OpenAsync()
            Dim status As String
            Dim scope As String
            Dim orgId As Long?
            Dim teamId As Long?
            Dim roleId As Long?
            ' Same task lookup as the transfer, but reading status instead of owner and handler.
            Using cmd As New MySqlCommand(
                "SELECT t.team_id, t.role_id, COALESCE(tm.org_id, r.org_id), t.status, t.scope " &
                "FROM tasks t " &
                "LEFT JOIN teams tm ON tm.id = t.team_id " &
                "LEFT JOIN org_roles r ON r.id = t.role_id " &
                "WHERE t.id = @id AND t.deleted_at IS NULL", conn)
                cmd.Parameters.AddWithValue("@id", taskId)
                Using dr = Await cmd.ExecuteReaderAsync()
                    If Not Await dr.ReadAsync() Then Throw New InvalidOperationException("事务不存在。")
                    teamId = If(dr.IsDBNull(0), CType(Nothing, Long?), Convert.ToInt64(dr.GetValue(0)))
                    roleId = If(dr.IsDBNull(1), CType(Nothing, Long?), Convert.ToInt64(dr.GetValue(1)))
                    orgId = If(dr.IsDBNull(2), CType(Nothing, Long?), Convert.ToInt64(dr.GetValue(2)))
                    status = Convert.ToString(dr.GetValue(3))
                    scope = Convert.ToString(dr.GetValue(4))
                End Using
            End Using

            ' Only status "done" can be reverted; every other status, including one already in
            ' progress, is refused.
            If status <> "done" Then Throw New InvalidOperationException("只有已完成事件可以回退。")
            Dim canRevert As Boolean
            If Not orgId.HasValue Then Throw New InvalidOperationException("事件不属于组织，不能回退。")
            canRevert = False
            ' One query covers org admin, org_admins membership and team manager. Without a team,
            ' @team is NULL and m.team_id = NULL never matches, so only the two admin routes can
            ' succeed.
            Using cmd As New MySqlCommand(
                "SELECT COUNT(*) FROM organizations o LEFT JOIN teams t ON t.org_id = o.id " &
                "WHERE o.id = @org AND (o.admin_user_id = @user OR " &
                "EXISTS (SELECT 1 FROM org_admins a WHERE a.org_id = o.id AND a.user_id = @user) OR " &
                "EXISTS (SELECT 1 FROM team_managers m WHERE m.team_id = @team AND m.user_id = @user))", conn)
                cmd.Parameters.AddWithValue("@org", orgId.Value)
                cmd.Parameters.AddWithValue("@team", If(teamId.HasValue, CObj(teamId.Value), DBNull.Value))
                cmd.Parameters.AddWithValue("@user", callerUserId)
                canRevert = Convert.ToInt32(Await cmd.ExecuteScalarAsync()) > 0
            End Using
            ' Role members are tried only as a fallback, and only for role-scoped tasks that carry
            ' a role id.
            If Not canRevert AndAlso scope = "role" AndAlso roleId.HasValue Then
                Using cmd As New MySqlCommand(
                    "SELECT COUNT(*) FROM org_role_members WHERE role_id = @role AND user_id = @user", conn)
                    cmd.Parameters.AddWithValue("@role", roleId.Value)
                    cmd.Parameters.AddWithValue("@user", callerUserId)
                    canRevert = Convert.ToInt32(Await cmd.ExecuteScalarAsync()) > 0
                End Using
            End If
            If Not canRevert Then Throw New InvalidOperationException("只有组织管理员、团队管理或角色成员可以回退。")

            ' Reopens the task by clearing completed_at and stamping updated_at with the server
            ' clock; scope, team and handler stay as they were.
            Using cmd As New MySqlCommand(
                "UPDATE tasks SET status = 'in_progress', completed_at = NULL, updated_at = NOW() " &
                "WHERE id = @id", conn)
                cmd.Parameters.AddWithValue("@id", taskId)
                Await cmd.ExecuteNonQueryAsync()
            End Using

            Using cmd As New MySqlCommand(
                "INSERT INTO task_progress (task_id, user_id, action, note) " &
                "VALUES (@task, @user, 'revert', @note)", conn)
                cmd.Parameters.AddWithValue("@task", taskId)
                cmd.Parameters.AddWithValue("@user", callerUserId)
                cmd.Parameters.AddWithValue("@note", $"回退为进行中：{reason.Trim()}")
                Await cmd.ExecuteNonQueryAsync()
            End Using

            ' Unlike the transfer log, this one records the trimmed reason and keeps the task's
            ' own team and role ids.
            Await WriteLogAsync(conn, orgId, teamId, callerUserId, "task_revert", $"回退为进行中：{reason.Trim()}", roleId)
        End Using
    End Function

    ''' <summary>
    ''' 移交组织事件。
    ''' </summary>
    Public Async Function TransferEventAsync(callerUserId As Long, eventId As Long,
                                              targetUserId As Long?, targetRoleName As String,
                                              note As String) As Task
        ' Needs a user or a role name before connecting, but a non-blank role name is refused
        ' later anyway, so in practice a user id is what passes.
        If Not targetUserId.HasValue AndAlso String.IsNullOrWhiteSpace(targetRoleName) Then
            Throw New InvalidOperationException("请选择移交人员或角色。")
        End If
        Using conn As New MySqlConnection(AppConst.ConnectionString)
            Await conn.OpenAsync()
            Dim orgId As Long
            Dim teamId As Long?
            ' Events are read without a deleted_at filter, and org_id is taken as a required value
            ' while team_id may be NULL.
            Using cmd As New MySqlCommand("SELECT org_id, team_id FROM org_events WHERE id = @id", conn)
                cmd.Parameters.AddWithValue("@id", eventId)
                Using dr = Await cmd.ExecuteReaderAsync()
                    If Not Await dr.ReadAsync() Then Throw New InvalidOperationException("事件不存在。")
                    orgId = Convert.ToInt64(dr.GetValue(0))
                    teamId = If(dr.IsDBNull(1), CType(Nothing, Long?), Convert.ToInt64(dr.GetValue(1)))
                End Using
            End Using

            ' 权限：单凭事件仅能粗略判断组织管理；这里允许超级管理员/创建该活动的管理员相关组织/该活动所属团队的管理者（带 team 时）
            Dim canEdit = False
            ' Permission is a short-circuit chain: super admin, then org admin, then, only when
            ' the event has a team, a manager of that team. Each later query runs only while
            ' canEdit is still False.
            Using cmd As New MySqlCommand("SELECT is_super_admin FROM users WHERE id = @id", conn)
                cmd.Parameters.AddWithValue("@id", callerUserId)
                Dim superAdminValue = Await cmd.ExecuteScalarAsync()
                canEdit = superAdminValue IsNot Nothing AndAlso superAdminValue IsNot DBNull.Value AndAlso Convert.ToInt32(superAdminValue) = 1
            End Using
            If Not canEdit Then
                Using cmd As New MySqlCommand(
                    "SELECT COUNT(*) FROM organizations o " &
                    "WHERE o.id = @org AND (o.admin_user_id = @user OR " &
                    "EXISTS (SELECT 1 FROM org_admins a WHERE a.org_id = o.id AND a.user_id = @user))", conn)
                    cmd.Parameters.AddWithValue("@org", orgId)
                    cmd.Parameters.AddWithValue("@user", callerUserId)
                    canEdit = Convert.ToInt32(Await cmd.ExecuteScalarAsync()) > 0
                End Using
            End If
            If Not canEdit AndAlso teamId.HasValue Then
                Using cmd As New MySqlCommand(
                    "SELECT COUNT(*) FROM team_managers WHERE team_id = @team AND user_id = @user", conn)
                    cmd.Parameters.AddWithValue("@team", teamId.Value)
                    cmd.Parameters.AddWithValue("@user", callerUserId)
                    canEdit = Convert.ToInt32(Await cmd.ExecuteScalarAsync()) > 0
                End Using
            End If
            If Not canEdit Then Throw New InvalidOperationException("没有该事件的移交权限。")
            If Not String.IsNullOrWhiteSpace(targetRoleName) Then
                Throw New InvalidOperationException("事件不能移交给角色。")
            End If
            If Not targetUserId.HasValue Then
                Throw New InvalidOperationException("请选择接收人。")
            End If

            ' With a team, the receiver must be an active member of that team. Without one,
            ' membership of any team in the org is enough. For example, an event in org 4 with no
            ' team accepts a user in team 9 of org 4.
            Dim eventTargetCountSql = If(teamId.HasValue,
                "SELECT COUNT(*) FROM team_members m JOIN users u ON u.id = m.user_id WHERE m.team_id = @team AND m.user_id = @user AND u.is_active = 1",
                "SELECT COUNT(*) FROM team_members m JOIN teams t ON t.id = m.team_id JOIN users u ON u.id = m.user_id WHERE t.org_id = @org AND m.user_id = @user AND u.is_active = 1")
            Using cmd As New MySqlCommand(eventTargetCountSql, conn)
                ' Both parameters are bound whichever SQL text was chosen, so the same command
                ' setup serves both queries.
                cmd.Parameters.AddWithValue("@team", If(teamId.HasValue, CObj(teamId.Value), DBNull.Value))
                cmd.Parameters.AddWithValue("@org", orgId)
                cmd.Parameters.AddWithValue("@user", targetUserId.Value)
                If Convert.ToInt32(Await cmd.ExecuteScalarAsync()) = 0 Then
                    Throw New InvalidOperationException("只能移交给本组织或本团队内的成员。")
                End If
            End Using

            ' Setting the user and nulling handler_role_id leaves the event with a single person
            ' as handler; events get no task_progress row.
            Using cmd As New MySqlCommand(
                "UPDATE org_events SET handler_user_id = @user, handler_role_id = NULL WHERE id = @id", conn)
                cmd.Parameters.AddWithValue("@user", targetUserId.Value)
                cmd.Parameters.AddWithValue("@id", eventId)
                Await cmd.ExecuteNonQueryAsync()
            End Using
            ' Role id is passed as Nothing, and the note goes in untrimmed.
            Await WriteLogAsync(conn, orgId, teamId, callerUserId, "event_transfer", $"移交事件：{note}", Nothing)
        End Using
    End Function

    ''' <summary>
    ''' Writes one audit row on the caller's already-open connection; it never opens or closes the
    ''' connection itself. Nullable ids become DBNull so their columns are stored as NULL.
    ''' </summary>
    Private Shared Async Function WriteLogAsync(conn As MySqlConnection, orgId As Long?, teamId As Long?,
                                         userId As Long, action As String, note As String, Optional roleId As Long? = Nothing) As Task
        Using cmd As New MySqlCommand(
            "INSERT INTO org_team_logs (org_id, team_id, role_id, user_id, action, note) " &
            "VALUES (@org, @team, @role, @user, @action, @note)", conn)
            cmd.Parameters.AddWithValue("@org", If(orgId.HasValue, CObj(orgId.Value), DBNull.Value))
            cmd.Parameters.AddWithValue("@team", If(teamId.HasValue, CObj(teamId.Value), DBNull.Value))
            cmd.Parameters.AddWithValue("@role", If(roleId.HasValue, CObj(roleId.Value), DBNull.Value))
            cmd.Parameters.AddWithValue("@user", userId)
            cmd.Parameters.AddWithValue("@action", action)
            ' The note is stored exactly as given; any prefixing or trimming is left to the
            ' caller.
            cmd.Parameters.AddWithValue("@note", note)
            Await cmd.ExecuteNonQueryAsync()
        End Using
    End Function
End Class
