' Reads the organization events a user may see, and lets organization admins add or remove named
' roles, all through MySQL connections from OpenAsync. Each role change checks IsOrgAdminAsync
' before it writes, then records an org log entry with WriteOrgLogAsync on the same connection.
' Deleting a role has to look up the role's organization first, because the admin check needs that
' org id.
Imports TxnFlow.Data

Partial Public NotInheritable Class AuthService

    ''' <summary>
    ''' Returns at most 500 events, newest first, from organizations where the user belongs to at
    ''' least one team. An event with a null team_id is visible to the whole organization. An event
    ''' tied to a team is visible only to members of that team. Example: a member of team 3 in org 1
    ''' sees org 1's events whose team_id is null or 3, but not those for team 4.
    ''' </summary>
    Public Async Function ListVisibleOrgEventsAsync(userId As Long) As Task(Of List(Of OrgEventInfo))
        Dim result As New List(Of OrgEventInfo)
        Using conn = Await OpenAsync()
            Using cmd As New MySqlCommand("SELECT e.id, e.org_id, " &
                                          "o.name, e.team_id, t.name, e.event_type, e.title, e.content, e.status, e.created_at " &
                                          "FROM org_events e JOIN organizations o ON o.id = e.org_id " &
                                          "LEFT JOIN teams t ON t.id = e.team_id " &
                                          "WHERE e.org_id IN (SELECT t2.org_id FROM team_members m " &
                                          "JOIN teams t2 ON t2.id = m.team_id WHERE m.user_id = @user) " &
                                          "AND (e.team_id IS NULL OR e.team_id IN " &
                                          "(SELECT team_id FROM team_members WHERE user_id = @user)) " &
                                          "ORDER BY e.created_at DESC LIMIT 500", conn, Nothing)
                cmd.Parameters.AddWithValue("@user", userId)
                Using r = Await cmd.ExecuteReaderAsync()
                    While Await r.ReadAsync()
                        ' Columns are read by position, so this order must match the SELECT list.
                        ' A null team gives a TeamId of Nothing and an empty TeamName, and null
                        ' content becomes an empty string.
                        result.Add(New OrgEventInfo With {
                            .Id = Convert.ToInt64(r.GetValue(0)),
                            .OrgId = Convert.ToInt64(r.GetValue(1)),
                            .OrgName = Convert.ToString(r.GetValue(2)),
                            .TeamId = If(r.IsDBNull(3), Nothing, CType(Convert.ToInt64(r.GetValue(3)), Long?)),
                            .TeamName = If(r.IsDBNull(4), "", Convert.ToString(r.GetValue(4))),
                            .EventType = Convert.ToString(r.GetValue(5)),
                            .Title = Convert.ToString(r.GetValue(6)),
                            .Content = If(r.IsDBNull(7), "", Convert.ToString(r.GetValue(7))),
                            .Status = Convert.ToString(r.GetValue(8)),
                            .CreatedAt = Convert.ToDateTime(r.GetValue(9))
                        })
                    End While
                End Using
            End Using
        End Using
        Return result
    End Function

    Public Async Function CreateOrgRoleAsync(callerUserId As Long, orgId As Long,
                                             name As String) As Task(Of Long)
        If Not Await IsOrgAdminAsync(callerUserId, orgId) Then
            Throw New AuthException("只有组织管理员可以设置角色。")
        End If
        ' A null or whitespace-only name ends up empty and is rejected before the database is
        ' opened.
        name = If(name, "").Trim()
        If name.Length = 0 Then Throw New AuthException("角色名称不能为空。")

        Dim newId As Long
        Using conn = Await OpenAsync()
            Try
                Using cmd As New MySqlCommand("INSERT INTO org_roles (org_id, name, " &
                                              "created_by) VALUES (@org, @name, @user)", conn, Nothing)
                    cmd.Parameters.AddWithValue("@org", orgId)
                    cmd.Parameters.AddWithValue("@name", name)
                    cmd.Parameters.AddWithValue("@user", callerUserId)
                    Await cmd.ExecuteNonQueryAsync()
                    ' Takes the id this insert generated. The log entry is written only after the
                    ' insert succeeds.
                    newId = cmd.LastInsertedId
                    Await WriteOrgLogAsync(conn, orgId, Nothing, callerUserId,
                                           "org_role_add", $"新增组织角色：{name}", Nothing)
                End Using
            Catch ex As MySqlException When ex.Number = 1062
                ' MySQL error 1062 is a duplicate-key violation, reported here as a role name
                ' already in use. Any other database error propagates unchanged.
                Throw New AuthException("角色名称已存在。")
            End Try
        End Using
        Return newId
    End Function

    Public Async Function DeleteOrgRoleAsync(callerUserId As Long, roleId As Long) As Task
        Dim orgId As Long
        Using conn = Await OpenAsync()
            Using cmd As New MySqlCommand("SELECT org_id FROM org_roles WHERE id = @id", conn, Nothing)
                cmd.Parameters.AddWithValue("@id", roleId)
                Dim v = Await cmd.ExecuteScalarAsync()
                ' A missing row and a null org_id are both reported as a missing role, before any
                ' permission check.
                If v Is Nothing OrElse v Is DBNull.Value Then Throw New AuthException("角色不存在。")
                orgId = Convert.ToInt64(v)
            End Using

            If Not Await IsOrgAdminAsync(callerUserId, orgId) Then
                Throw New AuthException("没有权限。")
            End If

            ' The role's org id comes from the earlier lookup. That lookup is what ties this
            ' delete to the admin check above.
            Using cmd As New MySqlCommand("DELETE FROM org_roles WHERE id = @id", conn, Nothing)
                cmd.Parameters.AddWithValue("@id", roleId)
                Await cmd.ExecuteNonQueryAsync()
            End Using
            Await WriteOrgLogAsync(conn, orgId, Nothing, callerUserId, "org_role_delete", "删除组织角色", Nothing)
        End Using
    End Function

End Class
