' Serves admin pages with three read-only MySQL queries: a user list scoped by the caller's
' rights, a list of the teams the caller belongs to, and a message about the team-creation quota.
' Each method opens its own connection through OpenAsync, binds its parameters, and maps the rows
' itself, or through MapUserInfo for users. The user list checks the caller's rights before it
' builds and runs its query.
Imports TxnFlow.Data
Partial Public NotInheritable Class AuthService

    ''' <summary>
    ''' 列出用户。超级管理员/有账号权限者看全部，组织管理员看自己+名下（createdBy）用户（排除超级管理员行）。
    ''' </summary>
    Public Async Function ListUsersAsync(adminUserId As Long) As Task(Of List(Of UserInfo))
        Dim isSuper = Await IsSuperAdminAsync(adminUserId)
        Dim hasAccountPerm = Await HasFunctionalPermissionAsync(adminUserId, "account")
        ' Super admins and holders of the "account" permission skip EnsureAdminAsync. Every other
        ' caller goes through it before any query runs.
        If Not (isSuper OrElse hasAccountPerm) Then Await EnsureAdminAsync(adminUserId)

        Dim result As New List(Of UserInfo)
        ' team_names joins the user's team names, sorted by name and separated by '、', or gives an
        ' empty string when the user has no teams. Super-admin rows are left out even for super
        ' callers. The u.id = @admin branch keeps the caller's own row in the scoped list.
        Dim sql As String = $"SELECT {UserColumns}, " &
            "COALESCE((SELECT GROUP_CONCAT(t.name ORDER BY t.name SEPARATOR '、') " &
            "FROM team_members m JOIN teams t ON t.id = m.team_id " &
            "WHERE m.user_id = u.id), '') AS team_names " &
            "FROM users u " &
            "WHERE (@all = 1 OR u.created_by = @admin OR u.id = @admin) AND u.is_super_admin = 0 " &
            "ORDER BY u.id"

        Using conn = Await OpenAsync()
            Using cmd As New MySqlCommand(sql, conn, Nothing)
                cmd.Parameters.AddWithValue("@admin", adminUserId)
                ' Uses the same flags as the permission check: 1 lifts the creator filter so all
                ' non-super users come back, and 0 limits the rows to users the caller created
                ' plus the caller.
                cmd.Parameters.AddWithValue("@all", If(isSuper OrElse hasAccountPerm, 1, 0))
                Using reader = Await cmd.ExecuteReaderAsync()
                    While Await reader.ReadAsync()
                        result.Add(MapUserInfo(reader))
                    End While
                End Using
            End Using
        End Using

        Return result
    End Function

    ''' <summary>团队列表（团队管理页）：只列我所在的团队，
    ''' 带成员数。orgFilterId 为空=全部；传了则按组织筛。</summary>
    Public Async Function ListTeamsForAdminAsync(adminUserId As Long, Optional orgFilterId As Long? = Nothing) As Task(Of List(Of TeamInfo))
        Dim result As New List(Of TeamInfo)
        ' The join aliased mine keeps only teams the caller is a member of. The separate left join
        ' m counts all members, and GROUP BY folds those member rows into one row per team.
        ' Soft-deleted teams are not filtered out; their deleted_at is returned instead.
        Dim sql As String =
            "SELECT t.id, t.name, t.created_by, t.created_at, COUNT(m.user_id) AS member_count, " &
            "tc.admin_expires_at AS creator_expires_at, tc.is_super_admin AS creator_is_super, " &
            "t.org_id, t.function_type, t.deleted_at " &
            "FROM teams t JOIN team_members mine ON mine.team_id = t.id AND mine.user_id = @me " &
            "LEFT JOIN team_members m ON m.team_id = t.id " &
            "INNER JOIN users tc ON tc.id = t.created_by " &
            "WHERE (@org IS NULL OR t.org_id = @org) " &
            "GROUP BY t.id, t.name, t.created_by, t.created_at, tc.admin_expires_at, tc.is_super_admin, t.org_id, t.function_type, t.deleted_at " &
            "ORDER BY t.name"
        Using conn = Await OpenAsync()
            Using cmd As New MySqlCommand(sql, conn, Nothing)
                cmd.Parameters.AddWithValue("@me", adminUserId)
                ' A missing orgFilterId is sent as DBNull so that "@org IS NULL" holds and every
                ' org passes. Passing 7 keeps only teams with org_id 7.
                cmd.Parameters.AddWithValue("@org", If(orgFilterId.HasValue, CType(orgFilterId.Value, Object), DBNull.Value))
                Using reader = Await cmd.ExecuteReaderAsync()
                    While Await reader.ReadAsync()
                        result.Add(New TeamInfo With {
                            .Id = Convert.ToInt64(reader.GetValue(0)),
                            .Name = Convert.ToString(reader.GetValue(1)),
                            .CreatedBy = Convert.ToInt64(reader.GetValue(2)),
                            .CreatedAt = Convert.ToDateTime(reader.GetValue(3)),
                            .MemberCount = Convert.ToInt32(reader.GetValue(reader.GetOrdinal("member_count"))),
                            .OrgId = Convert.ToInt64(reader.GetValue(reader.GetOrdinal("org_id"))),
                            .FunctionType = If(reader.IsDBNull(reader.GetOrdinal("function_type")), "", Convert.ToString(reader.GetValue(reader.GetOrdinal("function_type")))),
                            .DeletedAt = If(reader.IsDBNull(reader.GetOrdinal("deleted_at")), CType(Nothing, DateTime?), Convert.ToDateTime(reader.GetValue(reader.GetOrdinal("deleted_at"))))
                        })
                    End While
                End Using
            End Using
        End Using
        Return result
    End Function

    ''' <summary>建团队配额文案（给 UI 用）：用户不在任何组织时返回提示；所在组织不是系统组织、max_teams&gt;0 且团队数已达上限时，
    ''' 返回「已达上限」提示；其他情况返回 Nothing=可建。</summary>
    Public Async Function GetTeamQuotaMessageAsync(userId As Long) As Task(Of String)
        Using conn = Await OpenAsync()
            ' Picks the lowest-id live organization where the user is the main admin or listed in
            ' org_admins, so only that one organization's quota is checked. team_count counts its
            ' non-deleted teams.
            Using cmd As New MySqlCommand(
                "SELECT o.name, o.max_teams, o.is_system, " &
                "(SELECT COUNT(*) FROM teams t WHERE t.org_id = o.id AND t.deleted_at IS NULL) AS team_count " &
                "FROM organizations o WHERE o.deleted_at IS NULL AND " &
                "(o.admin_user_id = @user OR EXISTS (SELECT 1 FROM org_admins a WHERE a.org_id = o.id AND a.user_id = @user)) " &
                "ORDER BY o.id LIMIT 1", conn, Nothing)
                cmd.Parameters.AddWithValue("@user", userId)
                Using r = Await cmd.ExecuteReaderAsync()
                    ' A user with no such organization gets the "only under an organization"
                    ' message.
                    If Not Await r.ReadAsync() Then Return "只能在组织下建立团队。"
                    Dim maxTeams = Convert.ToInt32(r.GetValue(1))
                    Dim isSystem = Convert.ToInt32(r.GetValue(2)) = 1
                    Dim teamCount = Convert.ToInt32(r.GetValue(3))
                    ' With max_teams 5 and 5 live teams, this returns the limit message. A
                    ' max_teams of 0 means no limit, and system organizations are never limited.
                    If Not isSystem AndAlso maxTeams > 0 AndAlso teamCount >= maxTeams Then
                        Return $"「{Convert.ToString(r.GetValue(0))}」团队数量已达上限（{maxTeams} 个），请先申请调整。"
                    End If
                    ' Nothing tells the UI that creating a team is allowed.
                    Return Nothing
                End Using
            End Using
        End Using
    End Function

End Class
