' Creates a team under the caller's organization and returns its new id. After the
' write-permission check and name validation, every statement runs on one connection and
' transaction. The code finds the organization, rejects it if it has expired or reached its team
' limit, inserts the team, adds the creator as a member and writes a log row. Commit happens only
' after all of these succeed, so any exception before it leaves nothing committed.
Imports TxnFlow.Data

Partial Public NotInheritable Class AuthService

    Public Async Function CreateTeamAsync(adminUserId As Long, name As String) As Task(Of Long)
        ' The permission check runs first, before the name is validated or a connection is opened.
        Await EnsureAdminWritableAsync(adminUserId)

        ' A null name becomes empty and surrounding whitespace is trimmed, so "   " fails the
        ' empty check. The limit counts characters after trimming: 100 passes and 101 is rejected.
        name = If(name, "").Trim()
        If name.Length = 0 Then Throw New AuthException("团队名称不能为空。")
        If name.Length > 100 Then Throw New AuthException("团队名称不能超过 100 个字符。")

        Try
            Using conn = Await OpenAsync()
                Using tx = conn.BeginTransaction()
                    Dim orgId As Long? = Nothing
                    ' Matches an organization the user owns or is listed in org_admins for,
                    ' skipping deleted ones. The lowest id is kept if several match. Its row stays
                    ' locked until the commit, so concurrent creates count the teams one by one.
                    Using cmdOrg As New MySqlCommand(
                        "SELECT id FROM organizations o WHERE (o.admin_user_id = @admin OR EXISTS (SELECT 1 FROM org_admins a WHERE a.org_id = o.id AND a.user_id = @admin)) AND o.deleted_at IS NULL ORDER BY o.id LIMIT 1 FOR UPDATE",
                        conn, tx)
                        cmdOrg.Parameters.AddWithValue("@admin", adminUserId)
                        Dim orgObj = Await cmdOrg.ExecuteScalarAsync()
                        ' ExecuteScalarAsync yields Nothing when no organization matches, which
                        ' leaves orgId unset so the next check throws.
                        If orgObj IsNot Nothing AndAlso orgObj IsNot DBNull.Value Then
                            orgId = Convert.ToInt64(orgObj)
                        End If
                    End Using

                    If orgId Is Nothing Then
                        Throw New AuthException("只能在组织下建立团队，请先加入组织。")
                    End If

                    If orgId.HasValue Then
                        Using cmdExp As New MySqlCommand("SELECT expires_at FROM organizations WHERE id = @org", conn, tx)
                            cmdExp.Parameters.AddWithValue("@org", orgId.Value)
                            Dim expObj = Await cmdExp.ExecuteScalarAsync()
                            ' A NULL expires_at means the organization never expires. The
                            ' comparison uses local DateTime.Now, and an expiry exactly equal to
                            ' now already counts as expired.
                            If expObj IsNot Nothing AndAlso expObj IsNot DBNull.Value AndAlso Convert.ToDateTime(expObj) <= DateTime.Now Then
                                Throw New AuthException("组织已过期，只能查看，不能新建团队。")
                            End If
                        End Using
                    End If

                    If orgId.HasValue Then
                        Using cmdCount As New MySqlCommand(
                            "SELECT o.max_teams, o.is_system, " &
                            "(SELECT COUNT(*) FROM teams x WHERE x.org_id = o.id AND x.deleted_at IS NULL) " &
                            "FROM organizations o WHERE o.id = @org",
                            conn, tx)
                            cmdCount.Parameters.AddWithValue("@org", orgId.Value)
                            Using rd = Await cmdCount.ExecuteReaderAsync()
                                If Await rd.ReadAsync() Then
                                    Dim maxTeams As Integer = Convert.ToInt32(rd.GetValue(0))
                                    Dim isSystem As Boolean = Convert.ToInt32(rd.GetValue(1)) = 1
                                    Dim teamCount As Integer = Convert.ToInt32(rd.GetValue(2))
                                    ' System organizations and a max_teams of 0 or less skip the
                                    ' limit. Soft-deleted teams are not counted. Example:
                                    ' max_teams 5 with 5 live teams rejects the create, while 4
                                    ' live teams allows it.
                                    If Not isSystem AndAlso maxTeams > 0 AndAlso teamCount >= maxTeams Then
                                        Throw New AuthException($"组织内团队数量已达上限（{maxTeams} 个）。")
                                    End If
                                End If
                            End Using
                        End Using
                    End If

                    Dim newTeamId As Long
                    Using cmdTm As New MySqlCommand("INSERT INTO teams (name, created_by, org_id) VALUES (@name, @creator, @org)",
                                                    conn, tx)
                        cmdTm.Parameters.AddWithValue("@name", name)
                        cmdTm.Parameters.AddWithValue("@creator", adminUserId)
                        cmdTm.Parameters.AddWithValue("@org", If(orgId.HasValue, CType(orgId.Value, Object), DBNull.Value))
                        Await cmdTm.ExecuteNonQueryAsync()
                        newTeamId = cmdTm.LastInsertedId
                    End Using

                    ' INSERT IGNORE keeps an already existing membership row for the creator from
                    ' raising an error.
                    Using cmdMem As New MySqlCommand("INSERT IGNORE INTO team_members (team_id, user_id) VALUES (@team, @user)",
                                                     conn, tx)
                        cmdMem.Parameters.AddWithValue("@team", newTeamId)
                        cmdMem.Parameters.AddWithValue("@user", adminUserId)
                        Await cmdMem.ExecuteNonQueryAsync()
                    End Using

                    Using cmdLog As New MySqlCommand(
                        "INSERT INTO org_team_logs (org_id, team_id, user_id, action, note) " &
                        "VALUES (@org, @team, @user, 'team_create', @note)",
                        conn, tx)
                        ' The log row records the same organization and team as the insert above,
                        ' with the trimmed name in the note.
                        cmdLog.Parameters.AddWithValue("@org", If(orgId.HasValue, CType(orgId.Value, Object), DBNull.Value))
                        cmdLog.Parameters.AddWithValue("@team", newTeamId)
                        cmdLog.Parameters.AddWithValue("@user", adminUserId)
                        cmdLog.Parameters.AddWithValue("@note", $"创建团队：{name}")
                        Await cmdLog.ExecuteNonQueryAsync()
                    End Using

                    ' Commit comes only after all three inserts, so the returned id always refers
                    ' to a committed team with its membership and log row.
                    tx.Commit()
                    Return newTeamId
                End Using
            End Using
        Catch ex As MySqlException When ex.Number = 1062
            Throw New AuthException("团队名称已存在，请换一个名称。")
        End Try
    End Function
End Class
