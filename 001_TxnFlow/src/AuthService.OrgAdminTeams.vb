' Lists the teams an admin may see as TeamInfo rows, including soft-deleted ones. One query
' filters by the caller's super-admin flag and by organization ownership, org-admin rows, team
' creation or team-manager rows. Each returned row is then mapped, with nullable columns turned
' into Nothing or empty strings.
Imports TxnFlow.Data

Partial Public NotInheritable Class AuthService

    ''' <summary>返回某管理员可看/可管理的团队列表(含已软删除团队以供审计)。</summary>
    Public Async Function ListTeamsForOrgAdminAsync(adminUserId As Long) As Task(Of List(Of TeamInfo))
        Await EnsureAdminAsync(adminUserId)
        Dim list As New List(Of TeamInfo)()
        ' Visibility is an OR of conditions. With @super = 1 every team matches; otherwise the
        ' caller sees teams in non-deleted organizations they own, organizations they administer,
        ' teams they created and teams they manage. Ordering on deleted_at IS NOT NULL puts live
        ' teams (0) before deleted ones (1), each group sorted by name.
        Dim sql As String =
            "SELECT t.id, t.name, t.created_by, t.created_at, t.org_id, o.name AS org_name, t.deleted_at, " &
            "t.function_type, (SELECT COUNT(*) FROM team_members m WHERE m.team_id = t.id) AS member_count " &
            "FROM teams t LEFT JOIN organizations o ON o.id = t.org_id " &
            "WHERE (@super = 1 OR t.org_id IN (SELECT id FROM organizations WHERE admin_user_id = @admin AND deleted_at IS NULL) " &
            "   OR t.org_id IN (SELECT org_id FROM org_admins WHERE user_id = @admin) OR t.created_by = @admin) " &
            "   OR t.id IN (SELECT team_id FROM team_managers WHERE user_id = @admin) " &
            "ORDER BY t.deleted_at IS NOT NULL, t.name"
        Using conn = Await OpenAsync()
            Using cmd As New MySqlCommand(sql, conn, Nothing)
                cmd.Parameters.AddWithValue("@admin", adminUserId)
                ' The super-admin role is turned into the 1/0 flag the query compares against.
                cmd.Parameters.AddWithValue("@super", If(Await IsSuperAdminAsync(adminUserId), 1, 0))
                Using r = Await cmd.ExecuteReaderAsync()
                    While Await r.ReadAsync()
                        ' The LEFT JOIN leaves org_name NULL for teams without an organization,
                        ' and Convert.ToString turns that DBNull into an empty string. Null org_id
                        ' and deleted_at become Nothing, and a null function_type becomes "".
                        list.Add(New TeamInfo() With {
                            .Id = Convert.ToInt64(r.GetValue(0)), .Name = Convert.ToString(r.GetValue(1)),
                            .CreatedBy = Convert.ToInt64(r.GetValue(2)),
                            .CreatedAt = Convert.ToDateTime(r.GetValue(3)),
                            .OrgId = If(r.IsDBNull(4), CType(Nothing, Long?), Convert.ToInt64(r.GetValue(4))),
                            .OrgName = Convert.ToString(r.GetValue(5)),
                            .DeletedAt = If(r.IsDBNull(6), CType(Nothing, DateTime?), Convert.ToDateTime(r.GetValue(6))),
                            .FunctionType = If(r.IsDBNull(7), "", Convert.ToString(r.GetValue(7))),
                            .MemberCount = Convert.ToInt32(r.GetValue(8))})
                    End While
                End Using
            End Using
        End Using
        Return list
    End Function

End Class
