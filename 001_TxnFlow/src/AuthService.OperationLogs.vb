' Deletes the data of non-system organizations that were deleted more than a year ago, and reads
' recent organization, team and task activity logs. The purge awaits the super-admin check first.
' It then gathers the qualifying organization IDs and runs a fixed sequence of deletes for each
' one on a single connection. Both log listers hand their SQL to ReadLogsAsync. That method binds
' the day window and maps each row by column position into OperationLogInfo.
Imports TxnFlow.Data

Partial Public NotInheritable Class AuthService

    ''' <summary>Purges the data of organizations deleted more than a year ago, system organizations aside (super admins only).</summary>
    Public Async Function PurgeExpiredOrganizationsAsync(ByVal superUserId As Long) As Task(Of Integer)
        Await EnsureSuperAdminAsync(superUserId)
        ' The IDs are buffered and the reader is closed before any delete runs, because a
        ' MySqlConnection cannot execute other commands while a reader is open.
        Dim expired As New List(Of Long)
        Using conn As MySqlConnection = Await OpenAsync()
            ' An organization deleted thirteen months ago qualifies. One deleted last month, one
            ' never deleted (null deleted_at), or any with is_system set does not.
            Using cmd As New MySqlCommand("SELECT id FROM organizations WHERE deleted_at IS NOT NULL AND deleted_at < DATE_SUB(NOW(), INTERVAL 1 YEAR) AND is_system = 0", conn, Nothing)
                Using rd As MySqlDataReader = Await cmd.ExecuteReaderAsync()
                    While Await rd.ReadAsync()
                        expired.Add(Convert.ToInt64(rd.GetValue(0)))
                    End While
                End Using
            End Using
            For Each orgId As Long In expired
                ' Rows that hang off teams are deleted before the teams themselves, because their
                ' subqueries find teams by org_id; deleting teams first would leave those rows
                ' behind. Only users marked as organization-managed are removed, and the
                ' organizations row itself is not deleted here.
                Dim stmts As String() = {
                    "DELETE FROM tasks WHERE team_id IN (SELECT id FROM teams WHERE org_id = @org)",
                    "DELETE FROM team_managers WHERE team_id IN (SELECT id FROM teams WHERE org_id = @org)",
                    "DELETE FROM team_requests WHERE team_id IN (SELECT id FROM teams WHERE org_id = @org)",
                    "DELETE FROM team_members WHERE team_id IN (SELECT id FROM teams WHERE org_id = @org)",
                    "DELETE FROM org_events WHERE org_id = @org",
                    "DELETE FROM teams WHERE org_id = @org",
                    "DELETE FROM users WHERE home_org_id = @org AND is_org_managed = 1"
                }
                For Each sql As String In stmts
                    ' No transaction is passed, so each statement stands alone. If one fails, the
                    ' deletes that already ran stay done and the exception stops the loop.
                    Using cmd As New MySqlCommand(sql, conn, Nothing)
                        cmd.Parameters.AddWithValue("@org", orgId)
                        Await cmd.ExecuteNonQueryAsync()
                    End Using
                Next
            Next
        End Using
        ' Returns the number of organizations processed, not rows deleted. It is zero when none
        ' qualify.
        Return expired.Count
    End Function

    ''' <summary>Organization and team logs (org_team_logs) of the last N days, with the acting user.</summary>
    Public Async Function ListOrgTeamLogsAsync(ByVal days As Integer) As Task(Of List(Of OperationLogInfo))
        Return Await ReadLogsAsync(
            "SELECT l.id, l.org_id, o.name AS org_name, l.team_id, t.name AS team_name, " &
            "u.display_name AS user_name, l.action, l.note, l.created_at " &
            "FROM org_team_logs l " &
            "LEFT JOIN organizations o ON o.id = l.org_id " &
            "LEFT JOIN teams t ON t.id = l.team_id " &
            "LEFT JOIN users u ON u.id = l.user_id " &
            "WHERE l.created_at >= DATE_SUB(NOW(), INTERVAL @days DAY) ORDER BY l.created_at DESC LIMIT 2000",
            days)
    End Function

    ''' <summary>Task progress logs (task_progress) of the last N days, with the acting user.</summary>
    Public Async Function ListTaskOperationLogsAsync(ByVal days As Integer) As Task(Of List(Of OperationLogInfo))
        ' The inner JOIN drops progress rows whose task no longer exists. The task title fills the
        ' team_name slot, so TeamName holds a task title for these entries.
        Return Await ReadLogsAsync(
            "SELECT p.id, tm.org_id, o.name AS org_name, t.team_id, t.title AS team_name, " &
            "u.display_name AS user_name, p.action, p.note, p.created_at " &
            "FROM task_progress p " &
            "JOIN tasks t ON t.id = p.task_id " &
            "LEFT JOIN teams tm ON tm.id = t.team_id " &
            "LEFT JOIN organizations o ON o.id = tm.org_id " &
            "LEFT JOIN users u ON u.id = p.user_id " &
            "WHERE p.created_at >= DATE_SUB(NOW(), INTERVAL @days DAY) ORDER BY p.created_at DESC LIMIT 2000",
            days)
    End Function

    Private Async Function ReadLogsAsync(ByVal sql As String, ByVal days As Integer,
                                         Optional ByVal userId As Long = 0L, Optional ByVal orgFilterId As Long? = Nothing) As Task(Of List(Of OperationLogInfo))
        Dim list As New List(Of OperationLogInfo)()
        Using conn As MySqlConnection = Await OpenAsync()
            Using cmd As New MySqlCommand(sql, conn, Nothing)
                ' A days value of zero or less becomes 1, so -5 still returns the last day's
                ' entries.
                cmd.Parameters.AddWithValue("@days", Math.Max(1, days))
                cmd.Parameters.AddWithValue("@me", userId)
                If orgFilterId.HasValue Then cmd.Parameters.AddWithValue("@orgFilter", orgFilterId.Value)
                Using rd As MySqlDataReader = Await cmd.ExecuteReaderAsync()
                    While Await rd.ReadAsync()
                        ' Null IDs become Nothing, and null user names and notes become "". The
                        ' organization and team names go through Convert.ToString, which also
                        ' yields "" for DBNull.
                        list.Add(New OperationLogInfo() With {
                            .Id = Convert.ToInt64(rd.GetValue(0)),
                            .OrgId = If(rd.IsDBNull(1), CType(Nothing, Long?), Convert.ToInt64(rd.GetValue(1))),
                            .OrgName = Convert.ToString(rd.GetValue(2)),
                            .TeamId = If(rd.IsDBNull(3), CType(Nothing, Long?), Convert.ToInt64(rd.GetValue(3))),
                            .TeamName = Convert.ToString(rd.GetValue(4)),
                            .UserName = If(rd.IsDBNull(5), "", Convert.ToString(rd.GetValue(5))),
                            .Action = Convert.ToString(rd.GetValue(6)),
                            .Note = If(rd.IsDBNull(7), "", Convert.ToString(rd.GetValue(7))),
                            .CreatedAt = Convert.ToDateTime(rd.GetValue(8))
                        })
                    End While
                End Using
            End Using
        End Using
        Return list
    End Function
End Class
