' Reads tasks from MySQL for the signed-in user and decides whether a loaded task may still be
' changed. Each query joins TaskColumns and TaskFrom with the predicate from VisibilitySql. That
' predicate's @me, @teamN and @orgN placeholders must then be bound by AddIdentity on the same
' command, from the same session lists. MapTask turns each reader row into a TaskItem through the
' nullable-column helpers. ListTasksAsync adds optional filters with matching parameters, and
' GetTaskAsync fetches one visible task by id. EnsureWritableTask relies on the expiry flags that
' the SQL computes for each row.
Imports System.Text
Imports TxnFlow.Data

Partial Public NotInheritable Class TaskRepository
    ''' <summary>
    ''' The three CASE expressions yield 0 or 1 using the database clock NOW(), not the client
    ''' clock. Super admins never count as expired. team_expired depends on the team's creator (tc),
    ''' and owner_expired on the owner or the owner's creator (oc). The aliases ow, hd, tm, og, tc
    ''' and oc must match TaskFrom.
    ''' </summary>
    Private Const TaskColumns As String = "t.id, t.title, t.detail, t.priority, t.status, t.scope, t.owner_id, ow.display_name AS owner_name, t.team_id, tm.name AS team_name, t.org_id, og.name AS org_name, t.handler_id, hd.display_name AS handler_name, t.last_processed_at, t.due_at, t.remind_before_minutes, t.repeat_remind_minutes, t.deferred_until, t.defer_reason, t.deferred_at, t.defer_count, t.next_remind_at, t.last_remind_at, t.completed_at, t.created_at, t.updated_at, t.deleted_at, (CASE WHEN tm.id IS NOT NULL AND tc.is_super_admin = 0 AND tc.admin_expires_at IS NOT NULL AND tc.admin_expires_at <= NOW() THEN 1 ELSE 0 END) AS team_expired, (CASE WHEN (ow.is_admin = 1 AND ow.is_super_admin = 0 AND ow.admin_expires_at IS NOT NULL AND ow.admin_expires_at <= NOW()) OR (oc.is_admin = 1 AND oc.is_super_admin = 0 AND oc.admin_expires_at IS NOT NULL AND oc.admin_expires_at <= NOW()) THEN 1 ELSE 0 END) AS owner_expired, (CASE WHEN og.id IS NOT NULL AND og.expires_at IS NOT NULL AND og.expires_at <= NOW() THEN 1 ELSE 0 END) AS org_expired"
    ''' <summary>
    ''' The owner is an INNER JOIN, so a task whose owner row is missing is never returned. The
    ''' organization comes from the task's own org_id and falls back to the team's org_id. The
    ''' leading and trailing spaces let it sit between the column list and WHERE.
    ''' </summary>
    Private Const TaskFrom As String = " FROM tasks t INNER JOIN users ow ON ow.id = t.owner_id LEFT JOIN users hd ON hd.id = t.handler_id LEFT JOIN teams tm ON tm.id = t.team_id LEFT JOIN organizations og ON og.id = COALESCE(t.org_id, tm.org_id) LEFT JOIN users tc ON tc.id = tm.created_by LEFT JOIN users oc ON oc.id = ow.created_by "

    Private ReadOnly _connectionString As String
    Private ReadOnly _session As UserSession
    Private ReadOnly _me As Long

    Public Sub New(config As AppConfig, session As UserSession)
        WebSocketRpc.Configure(config.Server.WebSocketUrl, config.Server.Token, config.Server.HeartbeatSeconds)
        _connectionString = config.BuildConnectionString()
        _session = session
        _me = session.UserId
    End Sub

    Public ReadOnly Property ConnectionString As String
        Get
            Return _connectionString
        End Get
    End Property

    ''' <summary>
    ''' Throws the session's own read-only reason, or a default message when that reason is blank.
    ''' </summary>
    Private Sub EnsureSessionWritable()
        If _session.IsReadOnly Then
            Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(_session.ReadOnlyReason), "当前账号为只读状态。", _session.ReadOnlyReason))
        End If
    End Sub

    ''' <summary>
    ''' The session check runs first, then organization expiry, then team or owner expiry. This
    ''' order decides which message is shown when several flags are set. The flags reflect the row
    ''' as it was read, so an older TaskItem can carry stale values.
    ''' </summary>
    Private Sub EnsureWritableTask(task As TaskItem)
        EnsureSessionWritable()
        If task.OrgExpired Then
            Throw New InvalidOperationException("所属组织已过期，只能查看。")
        End If
        If task.TeamExpired OrElse task.OwnerExpired Then
            Throw New InvalidOperationException("该事务所属管理员已过期，只能查看。")
        End If
    End Sub

    ' 我能看到的事务。
    Private Function VisibilitySql(tableAlias As String) As String
        ' Placeholder names are numbered by index in the session lists, and AddIdentity binds the
        ' same indexes, so those lists must not change between building and binding. With two
        ' teams and no organizations this gives "@team0, @team1" and an org part of "1=0".
        Dim teamParams As New List(Of String)
        For i = 0 To _session.Teams.Count - 1
            teamParams.Add($"@team{i}")
        Next
        Dim personal = $"({tableAlias}.scope = 'personal' AND {tableAlias}.owner_id = @me)"
        Dim orgParams As New List(Of String)
        For i = 0 To _session.Organizations.Count - 1
            orgParams.Add($"@org{i}")
        Next
        ' "1=0" keeps the OR expression well-formed when the user belongs to no organization.
        Dim orgPart = If(orgParams.Count = 0, "1=0",
            $"{tableAlias}.scope = 'organization' AND {tableAlias}.org_id IN ({String.Join(", ", orgParams)})")
        ' With no session teams the whole team branch is dropped, including the team_managers
        ' path.
        If teamParams.Count = 0 Then
            Return $"(({personal}) OR ({orgPart}))"
        End If
        ' A team task is visible only if its team is not deleted and its organization, if any, is
        ' not deleted. The user must also be a session member or listed in team_managers.
        Return $"(({personal}) OR ({orgPart}) OR " &
               $"({tableAlias}.scope = 'team' AND {tableAlias}.team_id IN (SELECT tm.id FROM teams tm LEFT JOIN organizations og ON og.id = tm.org_id WHERE tm.deleted_at IS NULL AND (og.id IS NULL OR og.deleted_at IS NULL)) AND " &
               $"({tableAlias}.team_id IN ({String.Join(", ", teamParams)}) OR " &
               $"{tableAlias}.team_id IN (SELECT team_id FROM team_managers WHERE user_id = @me))))"
    End Function

    ''' <summary>
    ''' Must be called on every command whose SQL contains VisibilitySql, or the query fails on
    ''' unbound placeholders.
    ''' </summary>
    Private Sub AddIdentity(cmd As MySqlCommand)
        cmd.Parameters.AddWithValue("@me", _me)
        For i = 0 To _session.Teams.Count - 1
            cmd.Parameters.AddWithValue($"@team{i}", _session.Teams(i).Id)
        Next
        For i = 0 To _session.Organizations.Count - 1
            cmd.Parameters.AddWithValue($"@org{i}", _session.Organizations(i).Id)
        Next
    End Sub

    ''' <summary>
    ''' Maps done to 2 and doing to 1; every other value, including Nothing, ranks 0.
    ''' </summary>
    Private Shared Function StatusRank(status As String) As Integer
        Select Case status
            Case "done" : Return 2
            Case "doing" : Return 1
            Case Else : Return 0
        End Select
    End Function

    ''' <summary>
    ''' Negative lead times are clamped to zero, and past times are moved up to the local now. Due
    ''' 10:00 with 30 minutes gives 9:30, but if it is already 9:45 the result is 9:45. No due date
    ''' gives Nothing.
    ''' </summary>
    Private Shared Function ComputeNextRemind(due As Date?, beforeMinutes As Integer) As Date?
        If Not due.HasValue Then Return Nothing
        Dim remindAt = due.Value.AddMinutes(-Math.Max(0, beforeMinutes))
        If remindAt < Date.Now Then remindAt = Date.Now
        Return remindAt
    End Function

    ''' <summary>
    ''' Columns are read by name, so their order in TaskColumns does not matter, but every alias
    ''' must exist. Columns read with GetInt64, GetString or GetDateTime throw if they hold NULL.
    ''' </summary>
    Private Shared Function MapTask(rd As MySqlDataReader) As TaskItem
        Return New TaskItem With {
            .Id = rd.GetInt64(rd.GetOrdinal("id")),
            .Title = GetNullableString(rd, "title"),
            .Detail = GetNullableString(rd, "detail"),
            .Priority = Convert.ToInt32(rd.GetValue(rd.GetOrdinal("priority"))),
            .Status = rd.GetString(rd.GetOrdinal("status")),
            .Scope = rd.GetString(rd.GetOrdinal("scope")),
            .OwnerId = rd.GetInt64(rd.GetOrdinal("owner_id")),
            .OwnerName = GetNullableString(rd, "owner_name"),
            .TeamId = GetNullableLong(rd, "team_id"),
            .TeamName = GetNullableString(rd, "team_name"),
            .OrgId = GetNullableLong(rd, "org_id"),
            .OrgName = GetNullableString(rd, "org_name"),
            .TeamExpired = Convert.ToInt32(rd.GetValue(rd.GetOrdinal("team_expired"))) = 1,
            .OwnerExpired = Convert.ToInt32(rd.GetValue(rd.GetOrdinal("owner_expired"))) = 1,
            .OrgExpired = Convert.ToInt32(rd.GetValue(rd.GetOrdinal("org_expired"))) = 1,
            .HandlerId = GetNullableLong(rd, "handler_id"),
            .HandlerName = GetNullableString(rd, "handler_name"),
            .LastProcessedAt = GetNullableDate(rd, "last_processed_at"),
            .DueAt = GetNullableDate(rd, "due_at"),
            .RemindBeforeMinutes = Convert.ToInt32(rd.GetValue(rd.GetOrdinal("remind_before_minutes"))),
            .RepeatRemindMinutes = GetNullableInt(rd, "repeat_remind_minutes"),
            .DeferredUntil = GetNullableDate(rd, "deferred_until"),
            .DeferReason = GetNullableString(rd, "defer_reason"),
            .DeferredAt = GetNullableDate(rd, "deferred_at"),
            .DeferCount = Convert.ToInt32(rd.GetValue(rd.GetOrdinal("defer_count"))),
            .NextRemindAt = GetNullableDate(rd, "next_remind_at"),
            .LastRemindAt = GetNullableDate(rd, "last_remind_at"),
            .CompletedAt = GetNullableDate(rd, "completed_at"),
            .CreatedAt = rd.GetDateTime(rd.GetOrdinal("created_at")),
            .UpdatedAt = rd.GetDateTime(rd.GetOrdinal("updated_at")),
            .DeletedAt = GetNullableDate(rd, "deleted_at")
        }
    End Function

    Private Shared Function GetNullableDate(rd As MySqlDataReader, name As String) As Date?
        Return GetNullableDate(rd, rd.GetOrdinal(name))
    End Function

    Private Shared Function GetNullableDate(rd As MySqlDataReader, ordinal As Integer) As Date?
        If rd.IsDBNull(ordinal) Then Return Nothing
        Return rd.GetDateTime(ordinal)
    End Function

    Private Shared Function GetNullableLong(rd As MySqlDataReader, name As String) As Long?
        Dim ordinal = rd.GetOrdinal(name)
        If rd.IsDBNull(ordinal) Then Return Nothing
        Return Convert.ToInt64(rd.GetValue(ordinal))
    End Function

    Private Shared Function GetNullableLong(rd As MySqlDataReader, ordinal As Integer) As Long?
        If rd.IsDBNull(ordinal) Then Return Nothing
        Return Convert.ToInt64(rd.GetValue(ordinal))
    End Function

    Private Shared Function GetNullableInt(rd As MySqlDataReader, name As String) As Integer?
        Dim ordinal = rd.GetOrdinal(name)
        If rd.IsDBNull(ordinal) Then Return Nothing
        Return Convert.ToInt32(rd.GetValue(ordinal))
    End Function

    Private Shared Function GetNullableString(rd As MySqlDataReader, name As String) As String
        Return GetNullableString(rd, rd.GetOrdinal(name))
    End Function

    ''' <summary>
    ''' NULL becomes an empty string, not Nothing.
    ''' </summary>
    Private Shared Function GetNullableString(rd As MySqlDataReader, ordinal As Integer) As String
        If rd.IsDBNull(ordinal) Then Return ""
        Return rd.GetString(ordinal)
    End Function

    Private Shared Function ToDbValue(ByVal value As Date?) As Object
        If value.HasValue Then
            Return value.Value
        End If
        Return DBNull.Value
    End Function

    ''' <summary>
    ''' An empty string is written as NULL, which GetNullableString reads back as "".
    ''' </summary>
    Private Shared Function ToDbValue(ByVal value As String) As Object
        If String.IsNullOrEmpty(value) Then
            Return DBNull.Value
        End If
        Return value
    End Function

    Public Async Function ListTasksAsync(statusFilter As String,
                                         keyword As String,
                                         scopeFilter As String,
                                         Optional includeOldDone As Boolean = False,
                                         Optional orgFilterId As Long? = Nothing,
                                         Optional onlyRecent As Boolean = False,
                                         Optional onlyOldDone As Boolean = False) As Task(Of List(Of TaskItem))
        Dim sb As New StringBuilder($"SELECT {TaskColumns}{TaskFrom}WHERE t.deleted_at IS NULL AND {VisibilitySql("t")}")
        ' "overdue" is not a stored status; it becomes a date condition and is never bound as
        ' @status.
        If statusFilter = "overdue" Then
            ' “已过期”：截止时间已过且未完成的事务，不含已完成。
            ' 暂缓期未到的事务不算过期。
            sb.Append(" AND t.status <> 'done' AND t.due_at IS NOT NULL AND t.due_at < NOW() AND (t.deferred_until IS NULL OR t.deferred_until <= NOW())")
        ElseIf Not String.IsNullOrEmpty(statusFilter) Then
            sb.Append(" AND t.status = @status")
        End If
        ' Any other scope value, including "organization", adds no scope condition.
        If scopeFilter = "personal" OrElse scopeFilter = "team" Then
            sb.Append(" AND t.scope = @scope")
        End If
        ' The keyword is trimmed and wrapped in %, and any % or _ the user types still acts as a
        ' LIKE wildcard.
        If Not String.IsNullOrWhiteSpace(keyword) Then
            sb.Append(" AND (t.title LIKE @keyword OR t.detail LIKE @keyword)")
        End If
        ' 仅团队Admin：只展示团队事务（隐藏个人与组织事务）
        If _session.IsTeamOnly Then
            sb.Append(" AND t.team_id IS NOT NULL")
        End If
        ' onlyOldDone wins over includeOldDone. By default, done tasks completed more than two
        ' months ago are hidden, while done tasks with no completed_at stay visible.
        If onlyOldDone Then
            sb.Append(" AND t.status = 'done' AND t.completed_at IS NOT NULL AND t.completed_at < DATE_SUB(NOW(), INTERVAL 2 MONTH)")
        ElseIf Not includeOldDone Then
            sb.Append(" AND (t.status <> 'done' OR t.completed_at IS NULL OR t.completed_at >= DATE_SUB(NOW(), INTERVAL 2 MONTH))")
        End If
        ' This compares the team's org_id, so tasks without a team are dropped whenever the filter
        ' is set, even when t.org_id matches.
        If orgFilterId.HasValue Then
            sb.Append(" AND tm.org_id = @orgFilter")
        End If
        ' Keeps undated tasks and tasks due within the next three days, including ones already
        ' past due.
        If onlyRecent Then
            sb.Append(" AND (t.due_at IS NULL OR t.due_at <= DATE_ADD(NOW(), INTERVAL 3 DAY))")
        End If
        ' MySQL sorts false (0) before true. Unfinished tasks therefore come first, dated before
        ' undated, then earliest due, lowest priority value and newest id.
        sb.Append(" ORDER BY (t.status = 'done'), (t.due_at IS NULL), t.due_at, t.priority, t.id DESC")
        Dim items As New List(Of TaskItem)
        Using conn = Await OpenAsync()
            Using cmd As New MySqlCommand(sb.ToString(), conn, Nothing)
                AddIdentity(cmd)
                ' Each parameter condition mirrors the SQL condition above; if the two drift
                ' apart, a placeholder is left unbound or a parameter goes unused.
                If statusFilter <> "overdue" AndAlso Not String.IsNullOrEmpty(statusFilter) Then
                    cmd.Parameters.AddWithValue("@status", statusFilter)
                End If
                If scopeFilter = "personal" OrElse scopeFilter = "team" Then
                    cmd.Parameters.AddWithValue("@scope", scopeFilter)
                End If
                If Not String.IsNullOrWhiteSpace(keyword) Then
                    cmd.Parameters.AddWithValue("@keyword", "%" & keyword.Trim() & "%")
                End If
                If orgFilterId.HasValue Then
                    cmd.Parameters.AddWithValue("@orgFilter", orgFilterId.Value)
                End If
                Using rd = Await cmd.ExecuteReaderAsync()
                    While Await rd.ReadAsync()
                        items.Add(MapTask(rd))
                    End While
                End Using
            End Using
        End Using
        Return items
    End Function

    ''' <summary>
    ''' Returns Nothing when the id is missing, deleted or not visible. It applies the same
    ''' team-only restriction as the list, but not the two-month done filter.
    ''' </summary>
    Public Async Function GetTaskAsync(id As Long) As Task(Of TaskItem)
        Using conn = Await OpenAsync()
            Dim sql = $"SELECT {TaskColumns}{TaskFrom}WHERE t.id = @id AND t.deleted_at IS NULL AND {VisibilitySql("t")}" & If(_session.IsTeamOnly, " AND t.team_id IS NOT NULL", "")
            Using cmd As New MySqlCommand(sql, conn, Nothing)
                cmd.Parameters.AddWithValue("@id", id)
                AddIdentity(cmd)
                Using rd = Await cmd.ExecuteReaderAsync()
                    If Await rd.ReadAsync() Then
                        Return MapTask(rd)
                    End If
                End Using
            End Using
        End Using
        Return Nothing
    End Function

End Class
