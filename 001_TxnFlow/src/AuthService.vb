' Holds shared data-access helpers for the authentication service. The constructor configures the
' WebSocketRpc endpoint and keeps a MySQL connection string. The static helpers turn reader rows
' into UserInfo and TeamInfo objects, bind recurring-event fields to command parameters, and
' compute when a recurring event next fires. MapUserInfo and MapTeam rely on HasColumn,
' GetNullableLong and GetNullableDate, so one mapper can serve queries that select different
' optional columns. EnsureTeamManagerOrOrgAdminAsync pairs a session check with a single COUNT
' query to gate team management, and throws AuthException when it refuses.
Imports System.Security.Cryptography
Imports TxnFlow.Data

Partial Public NotInheritable Class AuthService

    Private ReadOnly _connectionString As String

    ''' <summary>
    ''' Every column is prefixed with the alias u, so queries using this list must alias the users
    ''' table as u. It covers every column MapUserInfo reads except the optional team_names.
    ''' </summary>
    Private Const UserColumns As String = "u.id, u.username, u.display_name, u.created_by, u.is_admin, u.is_super_admin, u.admin_expires_at, u.is_active, u.repeat_remind_minutes, u.snooze_minutes, u.check_interval_seconds, u.last_login_at, u.created_at, u.org_create_quota, u.is_self_registered, u.is_team_only, u.is_org_managed, u.home_org_id"
    Public Sub New(config As AppConfig)
        ' Configure is called on the WebSocketRpc type rather than on an instance, so each new
        ' AuthService re-applies the URL, token and heartbeat for all callers.
        WebSocketRpc.Configure(config.Server.WebSocketUrl, config.Server.Token, config.Server.HeartbeatSeconds)
        _connectionString = config.BuildConnectionString()
    End Sub

    Private Shared Function NullIfEmpty(text As String) As String
        ' Whitespace-only input becomes Nothing, so optional text is stored as NULL rather than as
        ' blanks; any other value is trimmed.
        Return If(String.IsNullOrWhiteSpace(text), Nothing, text.Trim())
    End Function

    ''' <summary>
    ''' The calling SQL must use these exact parameter names. Title must not be Nothing because it
    ''' is trimmed; a missing Content becomes an empty string, and absent weekday, day or month
    ''' values become DBNull.
    ''' </summary>
    Private Shared Sub AddRecurringParams(cmd As MySqlCommand, ev As RecurringEventInfo)
        cmd.Parameters.AddWithValue("@user", ev.UserId)
        cmd.Parameters.AddWithValue("@title", ev.Title.Trim())
        cmd.Parameters.AddWithValue("@content", If(ev.Content, ""))
        cmd.Parameters.AddWithValue("@freq", ev.Frequency)
        ' TimeOfDay is a TimeSpan, so it is stored as text such as 08:30:00.
        cmd.Parameters.AddWithValue("@time", ev.TimeOfDay.ToString())
        cmd.Parameters.AddWithValue("@weekday", If(ev.Weekday.HasValue, CType(ev.Weekday.Value, Object), DBNull.Value))
        cmd.Parameters.AddWithValue("@day", If(ev.DayOfMonth.HasValue, CType(ev.DayOfMonth.Value, Object), DBNull.Value))
        cmd.Parameters.AddWithValue("@month", If(ev.MonthOfYear.HasValue, CType(ev.MonthOfYear.Value, Object), DBNull.Value))
    End Sub

    ''' <summary>
    ''' Returns the first occurrence strictly after the given moment, so an occurrence exactly equal
    ''' to it is pushed to the next period. Unknown frequencies fall back to one day later.
    ''' </summary>
    Private Shared Function ComputeNextRecurring(ev As RecurringEventInfo, after As Date) As Date
        Dim time = ev.TimeOfDay
        Select Case ev.Frequency
            Case "daily"
                Dim n = after.Date.Add(time)
                ' Example: after is 10:00 and time is 09:00, so today at 09:00 has already passed
                ' and the result is tomorrow at 09:00.
                If n <= after Then n = n.AddDays(1)
                Return n
            Case "weekly"
                Dim wd = If(ev.Weekday, 1)
                ' Maps .NET DayOfWeek (Sunday = 0) onto 1 = Monday through 7 = Sunday. Sunday
                ' gives (0+6) Mod 7 + 1 = 7, and Monday gives (1+6) Mod 7 + 1 = 1.
                Dim currentWd = CInt(after.DayOfWeek + 6) Mod 7 + 1
                ' Example: a Wednesday target (3) on a Friday (5) gives (3-5+7) Mod 7 = 5 days
                ' ahead. On the same weekday the diff is 0, and the next line adds a week if the
                ' time has already passed.
                Dim diff = (wd - currentWd + 7) Mod 7
                Dim n = after.Date.Add(time).AddDays(diff)
                If n <= after Then n = n.AddDays(7)
                Return n
            Case "monthly"
                ' The day is clamped to 1..31 and then to the month's length, so day 31 lands on
                ' 30 in April and on 28 in a non-leap February; each month is clamped on its own.
                Dim day = Math.Max(1, Math.Min(31, If(ev.DayOfMonth, 1)))
                Dim n = New Date(after.Year, after.Month, Math.Min(day, Date.DaysInMonth(after.Year, after.Month)))
                n = n.Add(time)
                If n <= after Then
                    ' AddMonths handles the year rollover, so December moves to January of the
                    ' next year.
                    Dim nm = after.AddMonths(1)
                    n = New Date(nm.Year, nm.Month, Math.Min(day, Date.DaysInMonth(nm.Year, nm.Month)))
                    n = n.Add(time)
                End If
                Return n
            Case "yearly"
                ' Month and day are clamped the same way, so a 29 February event fires on 28
                ' February in non-leap years.
                Dim month = Math.Max(1, Math.Min(12, If(ev.MonthOfYear, 1)))
                Dim day = Math.Max(1, Math.Min(31, If(ev.DayOfMonth, 1)))
                Dim n = New Date(after.Year, month, Math.Min(day, Date.DaysInMonth(after.Year, month)))
                n = n.Add(time)
                If n <= after Then
                    n = New Date(after.Year + 1, month, Math.Min(day, Date.DaysInMonth(after.Year + 1, month)))
                    n = n.Add(time)
                End If
                Return n
            Case Else
                Return after.AddDays(1)
        End Select
    End Function

    ''' <summary>
    ''' Columns are read by name, so the query must select every UserColumns field, and created_at
    ''' must be non-null. Flag columns are true only when they hold 1, and team_names is read only
    ''' when the query includes it.
    ''' </summary>
    Private Shared Function MapUserInfo(rd As MySqlDataReader) As UserInfo
        Dim info = New UserInfo With {
            .Id = Convert.ToInt64(rd.GetValue(rd.GetOrdinal("id"))),
            .Username = Convert.ToString(rd.GetValue(rd.GetOrdinal("username"))),
            .DisplayName = Convert.ToString(rd.GetValue(rd.GetOrdinal("display_name"))),
            .CreatedBy = GetNullableLong(rd, "created_by"),
            .IsAdmin = Convert.ToInt32(rd.GetValue(rd.GetOrdinal("is_admin"))) = 1,
            .IsSuperAdmin = Convert.ToInt32(rd.GetValue(rd.GetOrdinal("is_super_admin"))) = 1,
            .AdminExpiresAt = GetNullableDate(rd, "admin_expires_at"),
            .IsActive = Convert.ToInt32(rd.GetValue(rd.GetOrdinal("is_active"))) = 1,
            .RepeatRemindMinutes = Convert.ToInt32(rd.GetValue(rd.GetOrdinal("repeat_remind_minutes"))),
            .SnoozeMinutes = Convert.ToInt32(rd.GetValue(rd.GetOrdinal("snooze_minutes"))),
            .CheckIntervalSeconds = Convert.ToInt32(rd.GetValue(rd.GetOrdinal("check_interval_seconds"))),
            .LastLoginAt = GetNullableDate(rd, "last_login_at"),
            .OrgCreateQuota = Convert.ToInt32(rd.GetValue(rd.GetOrdinal("org_create_quota"))),
            .IsSelfRegistered = Convert.ToInt32(rd.GetValue(rd.GetOrdinal("is_self_registered"))) = 1,
            .IsTeamOnly = Convert.ToInt32(rd.GetValue(rd.GetOrdinal("is_team_only"))) = 1,
            .IsOrgManaged = Convert.ToInt32(rd.GetValue(rd.GetOrdinal("is_org_managed"))) = 1
        }
        info.HomeOrgId = If(rd.IsDBNull(rd.GetOrdinal("home_org_id")),
            CType(Nothing, Long?),
            Convert.ToInt64(rd.GetValue(rd.GetOrdinal("home_org_id"))))
        info.CreatedAt = Convert.ToDateTime(rd.GetValue(rd.GetOrdinal("created_at")))
        If HasColumn(rd, "team_names") Then
            info.TeamNames = Convert.ToString(rd.GetValue(rd.GetOrdinal("team_names")))
        End If
        Return info
    End Function

    ''' <summary>
    ''' The first four columns are read by position, so queries must select id, name, created_by and
    ''' created_at in that order, with created_by non-null. member_count is read by name, and the
    ''' other fields are filled only when their columns are selected.
    ''' </summary>
    Private Shared Function MapTeam(rd As MySqlDataReader) As TeamInfo
        Dim team = New TeamInfo With {
            .Id = Convert.ToInt64(rd.GetValue(0)),
            .Name = Convert.ToString(rd.GetValue(1)),
            .CreatedBy = Convert.ToInt64(rd.GetValue(2)),
            .CreatedAt = Convert.ToDateTime(rd.GetValue(3)),
            .MemberCount = Convert.ToInt32(rd.GetValue(rd.GetOrdinal("member_count")))
        }
        If HasColumn(rd, "function_type") Then team.FunctionType = If(rd.IsDBNull(rd.GetOrdinal("function_type")), "", Convert.ToString(rd.GetValue(rd.GetOrdinal("function_type"))))
        If HasColumn(rd, "org_expires_at") Then team.OrgExpiresAt = GetNullableDate(rd, "org_expires_at")
        If HasColumn(rd, "org_id") Then team.OrgId = GetNullableLong(rd, "org_id")
        If HasColumn(rd, "org_name") Then team.OrgName = If(rd.IsDBNull(rd.GetOrdinal("org_name")), "", Convert.ToString(rd.GetValue(rd.GetOrdinal("org_name"))))
        If HasColumn(rd, "creator_expires_at") Then
            team.CreatorExpiresAt = GetNullableDate(rd, "creator_expires_at")
            If HasColumn(rd, "creator_is_super") AndAlso Not rd.IsDBNull(rd.GetOrdinal("creator_is_super")) Then
                ' A team counts as expired only when its creator is not a super admin and the
                ' creator's expiry is at or before the local clock; a NULL expiry never expires.
                ' Without creator_is_super, IsExpired keeps its default.
                team.IsExpired = Convert.ToInt32(rd.GetValue(rd.GetOrdinal("creator_is_super"))) = 0 AndAlso team.CreatorExpiresAt.HasValue AndAlso team.CreatorExpiresAt.Value <= Date.Now
            End If
        End If
        Return team
    End Function

    ''' <summary>
    ''' Performs a linear, case-insensitive scan of the column names, so the mappers can skip
    ''' optional columns instead of calling GetOrdinal on a name the query did not select.
    ''' </summary>
    Private Shared Function HasColumn(rd As MySqlDataReader, name As String) As Boolean
        For i = 0 To rd.FieldCount - 1
            If String.Equals(rd.GetName(i), name, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Assumes the column exists; only a database NULL becomes Nothing.
    ''' </summary>
    Private Shared Function GetNullableLong(rd As MySqlDataReader, name As String) As Long?
        Dim i = rd.GetOrdinal(name)
        If rd.IsDBNull(i) Then Return Nothing
        Return Convert.ToInt64(rd.GetValue(i))
    End Function

    Private Shared Function GetNullableDate(rd As MySqlDataReader, name As String) As Date?
        Dim i = rd.GetOrdinal(name)
        If rd.IsDBNull(i) Then Return Nothing
        Return Convert.ToDateTime(rd.GetValue(i))
    End Function


    Private NotInheritable Class UserRecord
        Public Property Info As UserInfo
        Public Property PasswordHash As String
    End Class

    ''' <summary>
    ''' Returns normally when access is allowed and throws AuthException otherwise. A missing or
    ''' read-only session is rejected first, and super admins skip the database check.
    ''' </summary>
    Private Async Function EnsureTeamManagerOrOrgAdminAsync(userId As Long, teamId As Long) As Task
        Dim session = Await GetSessionAsync(userId)
        If session Is Nothing OrElse session.IsReadOnly Then Throw New AuthException("当前账号为只读状态。")
        If session.IsSuperAdmin Then Return
        Using db = Await OpenAsync()
            ' Allows access when the team's organisation has not expired (a NULL expiry counts as
            ' unlimited) and the user created the team, is the organisation's admin user, or is
            ' listed in team_managers or org_admins. Because of the inner JOIN, a team without a
            ' matching organisation always fails.
            Using cmd = New MySqlCommand("SELECT COUNT(*) FROM teams t JOIN organizations o ON o.id = t.org_id WHERE t.id = @team AND (o.expires_at IS NULL OR o.expires_at > NOW()) AND (t.created_by = @user OR o.admin_user_id = @user OR EXISTS (SELECT 1 FROM team_managers m WHERE m.team_id = t.id AND m.user_id = @user) OR EXISTS (SELECT 1 FROM org_admins a WHERE a.org_id = o.id AND a.user_id = @user))", db, Nothing)
                cmd.Parameters.AddWithValue("@team", teamId)
                cmd.Parameters.AddWithValue("@user", userId)
                If Convert.ToInt32(Await cmd.ExecuteScalarAsync()) = 0 Then Throw New AuthException("没有该团队的管理权。")
            End Using
        End Using
    End Function

End Class
