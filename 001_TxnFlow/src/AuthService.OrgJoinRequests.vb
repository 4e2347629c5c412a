' Handles users' requests to join organizations: finding the organizations a user may apply to,
' filing an application, and listing the pending applications an administrator can act on. Each
' method opens its own connection through OpenAsync and runs parameterized MySQL commands on it,
' with no transaction. A user counts as a member of an organization when a team_members row ties
' them to a team whose org_id is that organization. Applications are rows in org_join_requests,
' and only rows whose status is 'pending' count as open. The checks in the apply method mirror the
' filters of the joinable list.
Imports TxnFlow.Data

Partial Public NotInheritable Class AuthService

    '''<summary>列出用户可申请加入的组织（排除系统组织、已加入的组织和已有待审批申请的组织）。</summary>
    Public Async Function ListJoinableOrganizationsAsync(userId As Long) As Task(Of List(Of OrganizationInfo))
        Dim list As New List(Of OrganizationInfo)()
        Using conn = Await OpenAsync()
            ' The literal 0 fills the TeamCount slot so that column positions line up with the
            ' reader indexes below, and no team count is computed. The query excludes
            ' organizations that are soft-deleted, system organizations, organizations the user
            ' reaches through any team, and organizations where the user already has a pending
            ' request.
            Using cmd As New MySqlCommand(
                "SELECT o.id, o.name, o.admin_user_id, u.display_name, " &
                "o.created_by, o.created_at, o.expires_at, o.max_teams, " &
                "o.deleted_at, 0, o.is_system " &
                "FROM organizations o JOIN users u ON u.id = o.admin_user_id " &
                "WHERE o.deleted_at IS NULL AND o.is_system = 0 " &
                "AND NOT EXISTS (SELECT 1 FROM team_members m JOIN teams t ON t.id = m.team_id " &
                "WHERE m.user_id = @user AND t.org_id = o.id) " &
                "AND NOT EXISTS (SELECT 1 FROM org_join_requests r " &
                "WHERE r.org_id = o.id AND r.user_id = @user AND r.status = 'pending') " &
                "ORDER BY o.name", conn, Nothing)
                ' The single @user parameter feeds both NOT EXISTS subqueries.
                cmd.Parameters.AddWithValue("@user", userId)
                Using rd = Await cmd.ExecuteReaderAsync()
                    While Await rd.ReadAsync()
                        ' Index 9 is never read because TeamCount is set to 0 directly. IsSystem
                        ' is true only when the column equals exactly 1, and the WHERE filter
                        ' already limits rows to 0.
                        list.Add(New OrganizationInfo With {
                            .Id = Convert.ToInt64(rd.GetValue(0)),
                            .Name = Convert.ToString(rd.GetValue(1)),
                            .AdminUserId = Convert.ToInt64(rd.GetValue(2)),
                            .AdminName = Convert.ToString(rd.GetValue(3)),
                            .CreatedBy = Convert.ToInt64(rd.GetValue(4)),
                            .CreatedAt = Convert.ToDateTime(rd.GetValue(5)),
                            .ExpiresAt = If(rd.IsDBNull(6), CType(Nothing, DateTime?), Convert.ToDateTime(rd.GetValue(6))),
                            .MaxTeams = Convert.ToInt32(rd.GetValue(7)),
                            .DeletedAt = If(rd.IsDBNull(8), CType(Nothing, DateTime?), Convert.ToDateTime(rd.GetValue(8))),
                            .TeamCount = 0,
                            .IsSystem = Convert.ToInt32(rd.GetValue(10)) = 1})
                    End While
                End Using
            End Using
        End Using
        Return list
    End Function

    '''<summary>申请加入组织（待主管审批）。</summary>
    Public Async Function ApplyJoinOrganizationAsync(userId As Long, orgId As Long, reason As String) As Task
        ' The checks run in a fixed order, and the first one that fails throws an AuthException. A
        ' caller therefore sees only one reason: an org-managed user, then a missing, deleted or
        ' system organization, then existing membership, then an existing pending request.
        Using conn = Await OpenAsync()
            Using cmd As New MySqlCommand("SELECT COUNT(*) FROM users WHERE id = @user AND is_org_managed = 1", conn, Nothing)
                cmd.Parameters.AddWithValue("@user", userId)
                If Convert.ToInt32(Await cmd.ExecuteScalarAsync()) > 0 Then
                    Throw New AuthException("组织内用户不能申请加入其他组织。")
                End If
            End Using
            Using cmd As New MySqlCommand("SELECT COUNT(*) FROM organizations WHERE id = @org AND deleted_at IS NULL AND is_system = 0", conn, Nothing)
                cmd.Parameters.AddWithValue("@org", orgId)
                If Convert.ToInt32(Await cmd.ExecuteScalarAsync()) = 0 Then
                    Throw New AuthException("组织不存在或不能申请。")
                End If
            End Using
            ' Membership is decided through teams rather than a direct organization link, the same
            ' test the joinable list uses.
            Using cmd As New MySqlCommand("SELECT COUNT(*) FROM team_members m JOIN teams t ON t.id = m.team_id " &
                                          "WHERE m.user_id = @user AND t.org_id = @org", conn, Nothing)
                cmd.Parameters.AddWithValue("@user", userId)
                cmd.Parameters.AddWithValue("@org", orgId)
                If Convert.ToInt32(Await cmd.ExecuteScalarAsync()) > 0 Then
                    Throw New AuthException("已经在该组织中。")
                End If
            End Using
            Using cmd As New MySqlCommand("SELECT COUNT(*) FROM org_join_requests " &
                                          "WHERE org_id = @org AND user_id = @user AND status = 'pending'", conn, Nothing)
                cmd.Parameters.AddWithValue("@org", orgId)
                cmd.Parameters.AddWithValue("@user", userId)
                If Convert.ToInt32(Await cmd.ExecuteScalarAsync()) > 0 Then
                    Throw New AuthException("已有待审批的加入申请。")
                End If
            End Using
            ' Only the organization, user and reason are written, so every other column gets
            ' whatever value the table supplies.
            Using cmd As New MySqlCommand(
                "INSERT INTO org_join_requests (org_id, user_id, reason) VALUES (@org, @user, @reason)", conn, Nothing)
                cmd.Parameters.AddWithValue("@org", orgId)
                cmd.Parameters.AddWithValue("@user", userId)
                ' A Nothing reason is stored as an empty string, and surrounding whitespace is
                ' removed. For example, "  busy  " becomes "busy".
                cmd.Parameters.AddWithValue("@reason", (If(reason, "")).Trim())
                Await cmd.ExecuteNonQueryAsync()
            End Using
        End Using
    End Function

    '''<summary>列出某用户管理的组织（主管理员或副管理员）中待审批的加入申请。</summary>
    Public Async Function ListOrgJoinRequestsAsync(adminUserId As Long) As Task(Of List(Of OrgJoinRequestInfo))
        Dim list As New List(Of OrgJoinRequestInfo)()
        Using conn = Await OpenAsync()
            ' A request is visible when the caller is the organization's admin_user_id or has a
            ' row in org_admins for that organization. The EXISTS test keeps each request to one
            ' row even when both conditions hold. The oldest requests come first.
            Using cmd As New MySqlCommand(
                "SELECT r.id, r.org_id, o.name, r.user_id, u.display_name, " &
                "r.reason, r.status, r.created_at " &
                "FROM org_join_requests r JOIN organizations o ON o.id = r.org_id " &
                "JOIN users u ON u.id = r.user_id " &
                "WHERE r.status = 'pending' AND (o.admin_user_id = @me " &
                "OR EXISTS (SELECT 1 FROM org_admins a WHERE a.org_id = o.id AND a.user_id = @me)) " &
                "ORDER BY r.created_at", conn, Nothing)
                cmd.Parameters.AddWithValue("@me", adminUserId)
                Using rd = Await cmd.ExecuteReaderAsync()
                    While Await rd.ReadAsync()
                        ' A NULL reason becomes an empty string, which matches how the apply
                        ' method stores a missing reason.
                        list.Add(New OrgJoinRequestInfo With {
                            .Id = Convert.ToInt64(rd.GetValue(0)),
                            .OrgId = Convert.ToInt64(rd.GetValue(1)),
                            .OrgName = Convert.ToString(rd.GetValue(2)),
                            .UserId = Convert.ToInt64(rd.GetValue(3)),
                            .UserName = Convert.ToString(rd.GetValue(4)),
                            .Reason = If(rd.IsDBNull(5), "", Convert.ToString(rd.GetValue(5))),
                            .Status = Convert.ToString(rd.GetValue(6)),
                            .CreatedAt = Convert.ToDateTime(rd.GetValue(7))})
                    End While
                End Using
            End Using
        End Using
        Return list
    End Function

End Class
