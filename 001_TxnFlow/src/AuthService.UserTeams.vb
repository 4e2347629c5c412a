' Manages an administrator's view of team membership: setting which of the admin's teams a user
' belongs to, and listing users who can be assigned or who sit in a team. SetUserTeamsAsync first
' checks the target via IsAssignableUserAsync, then confirms on a separate connection that every
' requested team was created by this admin, and only then rewrites memberships inside one
' transaction. Both listing methods read the shared UserColumns projection through MapUserInfo,
' ordered by display name.
Imports TxnFlow.Data

Partial Public NotInheritable Class AuthService

    ' ========================================
    '  团队归属（Users ↔ 团队）
    '  管理员管理自己下属的用户。
    ' ========================================

    ''' <summary>管理员将用户加入/移出团队。
    ''' teamIds 是该用户最终应该属于的团队集合：集合外的团队里该用户的成员关系会被移除，
    ''' 集合内的团队会被补齐。为避免更新出错的风险，此方法在事务内编排多条 SQL。
    ''' </summary>
    Public Async Function SetUserTeamsAsync(adminUserId As Long, targetUserId As Long,
                                            teamIds As IEnumerable(Of Long)) As Task
        ' 管理员只能管理自己创建的用户
        If Not Await IsAssignableUserAsync(adminUserId, targetUserId) Then
            Throw New AuthException("只能分配自己创建的用户（或本人）。")
        End If

        ' Distinct keeps the count check honest: {5, 5, 7} becomes two ids, so a COUNT of 2
        ' passes, where the raw three entries would have been rejected.
        Dim teams = teamIds.Distinct().ToList()
        ' 校验这些团队都属于该管理员
        If teams.Count > 0 Then
            ' One named parameter per id, such as "@team0, @team1", so the ids are bound as values
            ' rather than spliced into the SQL.
            Dim placeholders = String.Join(", ", teams.Select(Function(x, i) $"@team{i}"))
            Using guardConn = Await OpenAsync()
                Using guard = New MySqlCommand(
                        $"SELECT COUNT(*) FROM teams WHERE created_by = @admin AND id IN ({placeholders})",
                        guardConn, Nothing)
                    guard.Parameters.AddWithValue("@admin", adminUserId)
                    For i As Integer = 0 To teams.Count - 1
                        guard.Parameters.AddWithValue($"@team{i}", teams(i))
                    Next
                    ' The count equals the list size only when every id is a team created by this
                    ' admin. Any foreign or unknown id lowers it and throws before anything is
                    ' written. An empty list skips the check entirely.
                    Dim validCount = Convert.ToInt32(Await guard.ExecuteScalarAsync())
                    If validCount <> teams.Count Then Throw New AuthException("只能把用户分配到自己创建的团队。")
                End Using
            End Using
        End If

        Using conn = Await OpenAsync()
            Using tx = conn.BeginTransaction()

                ' 1. 先将该用户从"本管理员创建的团队"里全部移除
                Using remove = New MySqlCommand(
                        "DELETE m FROM team_members m JOIN teams t ON t.id = m.team_id " &
                        "WHERE m.user_id = @user AND t.created_by = @admin", conn, tx)
                    ' Only memberships in teams this admin created are removed. Rows in other
                    ' admins' teams are left as they are.
                    remove.Parameters.AddWithValue("@user", targetUserId)
                    remove.Parameters.AddWithValue("@admin", adminUserId)
                    Await remove.ExecuteNonQueryAsync()
                End Using

                ' 2. 再把用户加入选中的团队（已有的团队也要保留）
                For Each teamId In teams
                    ' INSERT IGNORE turns duplicate-key errors into warnings, so re-adding an
                    ' existing pair does not abort the transaction.
                    Using add = New MySqlCommand(
                            "INSERT IGNORE INTO team_members (team_id, user_id) VALUES (@team, @user)", conn, tx)
                        add.Parameters.AddWithValue("@team", teamId)
                        add.Parameters.AddWithValue("@user", targetUserId)
                        Await add.ExecuteNonQueryAsync()
                    End Using
                Next

                ' 3. 自动将该用户添加到自己创建的所有团队（确保管理员创建的用户自动成为团队成员）
                Using autoCmd = New MySqlCommand(
                        "INSERT IGNORE INTO team_members (team_id, user_id) " &
                        "SELECT id, @user FROM teams WHERE created_by = @user", conn, tx)
                    ' Re-adds the user to every team they created themselves. When the target is
                    ' the admin, step 1 also stripped those rows, and this step restores them.
                    autoCmd.Parameters.AddWithValue("@user", targetUserId)
                    Await autoCmd.ExecuteNonQueryAsync()
                End Using

                ' If any command above throws, the transaction is disposed without a commit and
                ' rolls back, leaving the old memberships intact.
                tx.Commit()
            End Using
        End Using
    End Function

    ''' <summary>超管/管理员可分配的全部用户（含自己）。</summary>
    Public Async Function ListAssignableUsersAsync(adminUserId As Long) As Task(Of List(Of UserInfo))
        Await EnsureAdminAsync(adminUserId)
        Dim result As New List(Of UserInfo)()
        Dim isSuper = Await IsSuperAdminAsync(adminUserId)
        ' @super = 1 disables the super-admin filter, so only a super admin sees super-admin
        ' accounts. The admin's own row is matched by u.id = @admin.
        Dim sql = $"SELECT {UserColumns} FROM users u " &
                  "WHERE (u.created_by = @admin OR u.id = @admin) AND (@super = 1 OR u.is_super_admin = 0) " &
                  "ORDER BY u.display_name"
        Using conn = Await OpenAsync()
            Using cmd = New MySqlCommand(sql, conn, Nothing)
                cmd.Parameters.AddWithValue("@admin", adminUserId)
                cmd.Parameters.AddWithValue("@super", If(isSuper, 1, 0))
                Using rdr = Await cmd.ExecuteReaderAsync()
                    While Await rdr.ReadAsync()
                        result.Add(MapUserInfo(rdr))
                    End While
                End Using
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Returns an empty list when the team has no members or does not exist.
    ''' </summary>
    Public Async Function ListTeamMembersAsync(teamId As Long) As Task(Of List(Of UserInfo))
        Dim result As New List(Of UserInfo)()
        Using conn = Await OpenAsync()
            Using cmd = New MySqlCommand(
                    $"SELECT {UserColumns} FROM users u JOIN team_members m ON m.user_id = u.id " &
                    "WHERE m.team_id = @team ORDER BY u.display_name", conn, Nothing)
                cmd.Parameters.AddWithValue("@team", teamId)
                Using rdr = Await cmd.ExecuteReaderAsync()
                    While Await rdr.ReadAsync()
                        result.Add(MapUserInfo(rdr))
                    End While
                End Using
            End Using
        End Using
        Return result
    End Function

End Class
