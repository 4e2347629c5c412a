' Lists organization members and team member ids, saves a user's reminder preferences, and lists
' admins for AuthService. Each method opens its own connection through OpenAsync and runs one
' query. Results are gathered into plain lists before returning. The user listings select the
' shared UserColumns list and turn each row into a UserInfo with MapUserInfo, so those two must
' stay in step. ListAdminsAsync awaits EnsureSuperAdminAsync before it queries, and
' UpdatePreferencesAsync raises low intervals to minimums before writing.
Imports System.Security.Cryptography
Imports TxnFlow.Data

Partial Public NotInheritable Class AuthService

    ''' <summary>Users of the organization (through its teams).</summary>
    Public Async Function ListOrganizationMembersAsync(orgId As Long) As Task(Of List(Of UserInfo))
        Dim result = New List(Of UserInfo)
        Using conn = Await OpenAsync()
            ' DISTINCT keeps a user who belongs to several of the organization's teams from
            ' appearing more than once. Teams with deleted_at set are skipped. An organization
            ' with no live teams gives an empty list.
            Using cmd = New MySqlCommand(
                "SELECT DISTINCT " & UserColumns & " " &
                "FROM users u JOIN team_members m ON m.user_id = u.id " &
                "JOIN teams t ON t.id = m.team_id " &
                "WHERE t.org_id = @org AND t.deleted_at IS NULL " &
                "ORDER BY u.display_name", conn, Nothing)
                cmd.Parameters.AddWithValue("@org", orgId)
                Using rd = Await cmd.ExecuteReaderAsync()
                    While Await rd.ReadAsync()
                        result.Add(MapUserInfo(rd))
                    End While
                End Using
            End Using
        End Using
        Return result
    End Function

    ''' <summary>Ids of the users who are members of the given team.</summary>
    Public Async Function GetTeamMemberIdsAsync(teamId As Long) As Task(Of List(Of Long))
        Dim result = New List(Of Long)
        Using conn = Await OpenAsync()
            Using cmd = New MySqlCommand(
                "SELECT user_id FROM team_members WHERE team_id = @team", conn, Nothing)
                cmd.Parameters.AddWithValue("@team", teamId)
                Using rd = Await cmd.ExecuteReaderAsync()
                    While Await rd.ReadAsync()
                        ' Convert.ToInt64 accepts whichever integer type the driver returns for
                        ' user_id. A team with no members, or an unknown team id, gives an empty
                        ' list.
                        result.Add(Convert.ToInt64(rd.GetValue(0)))
                    End While
                End Using
            End Using
        End Using
        Return result
    End Function

    ''' <summary>Updates the user's reminder and check intervals.</summary>
    Public Async Function UpdatePreferencesAsync(userId As Long,
                                                 repeatRemindMinutes As Integer,
                                                 snoozeMinutes As Integer,
                                                 checkIntervalSeconds As Integer) As Task
        Using conn = Await OpenAsync()
            Using cmd = New MySqlCommand(
                "UPDATE users SET repeat_remind_minutes = @repeat, " &
                "snooze_minutes = @snooze, check_interval_seconds = @check " &
                "WHERE id = @id", conn, Nothing)
                ' Low values are raised to the minimum and there is no upper bound: a repeat of 0
                ' is stored as 1, and a check interval of 5 is stored as 10. An unknown userId
                ' matches no rows, and the affected-row count is not checked.
                cmd.Parameters.AddWithValue("@repeat", Math.Max(1, repeatRemindMinutes))
                cmd.Parameters.AddWithValue("@snooze", Math.Max(1, snoozeMinutes))
                cmd.Parameters.AddWithValue("@check", Math.Max(10, checkIntervalSeconds))
                cmd.Parameters.AddWithValue("@id", userId)
                Await cmd.ExecuteNonQueryAsync()
            End Using
        End Using
    End Function

    ''' <summary>Lists all admins, with the numbers of teams and users each created.</summary>
    Public Async Function ListAdminsAsync(superUserId As Long) As Task(Of List(Of UserInfo))
        ' Awaited first, so the check finishes before any admin data is read.
        Await EnsureSuperAdminAsync(superUserId)
        Dim result = New List(Of UserInfo)
        ' The correlated subqueries count the teams and users whose created_by is this admin. The
        ' team count has no deleted_at filter. Super admins sort first, then rows go by id.
        Dim sql = "SELECT " & UserColumns & ", " &
                  "(SELECT COUNT(*) FROM teams t WHERE t.created_by = u.id) AS team_count, " &
                  "(SELECT COUNT(*) FROM users x WHERE x.created_by = u.id) AS user_count " &
                  "FROM users u WHERE u.is_admin = 1 " &
                  "ORDER BY u.is_super_admin DESC, u.id"
        Using conn = Await OpenAsync()
            Using cmd = New MySqlCommand(sql, conn, Nothing)
                Using rd = Await cmd.ExecuteReaderAsync()
                    While Await rd.ReadAsync()
                        Dim u = MapUserInfo(rd)
                        ' MySQL COUNT returns a 64-bit value, so it is narrowed with
                        ' Convert.ToInt32.
                        u.TeamCount = Convert.ToInt32(rd.GetValue(rd.GetOrdinal("team_count")))
                        u.UserCount = Convert.ToInt32(rd.GetValue(rd.GetOrdinal("user_count")))
                        result.Add(u)
                    End While
                End Using
            End Using
        End Using
        Return result
    End Function

End Class
