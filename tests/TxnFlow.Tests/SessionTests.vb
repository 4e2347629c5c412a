Imports TxnFlow.Data

''' <summary>The start's jobs and the main window's frame: setup, login, the list, the status bar, the settings dialogs.</summary>
Public Class SessionTests

    <Fact>
    Public Async Function FirstRunSetupMakesTheSuperAdminAndTheSystemOrganisation() As Task
        ' Setup runs only on an empty database, so this test empties it first.
        Using conn As New MySqlConnection()
            ' Tables are gathered first and deleted afterwards. A MySQL connection cannot run
            ' other commands while a reader is still open on it.
            Await conn.OpenAsync()
            Dim tables As New List(Of String)
            Using rd = Await New MySqlCommand("SHOW TABLES", conn).ExecuteReaderAsync()
                While Await rd.ReadAsync()
                    tables.Add(rd.GetString(0))
                End While
            End Using
            For Each table In tables
                ' Each table name is put in backquotes, so names that are reserved words still
                ' work in the DELETE.
                Await New MySqlCommand($"DELETE FROM `{table}`", conn).ExecuteNonQueryAsync()
            Next
        End Using
        ' After the wipe HasUsersAsync is False, which is the condition for first-run setup.
        Assert.False(Await TestData.Auth.HasUsersAsync())

        ' With no users left, SuperAsync yields a super admin.
        Dim super = Await TestData.SuperAsync()
        Assert.True(super.IsSuperAdmin)
        Dim orgs = Await TestData.Auth.ListOrganizationsAsync(super.UserId)
        ' Setup makes exactly one system organisation, which has no expiry.
        Dim system = Assert.Single(orgs, Function(o) o.IsSystem)
        Assert.Null(system.ExpiresAt)
        Assert.True(super.IsSystemOrgMember)
        ' The super admin belongs to three functional teams: approval, extension and team_limit.
        ' They are sorted so the order does not matter.
        Assert.Equal({"approval", "extension", "team_limit"}, super.Teams.Select(Function(t) t.FunctionType).OrderBy(Function(t) t))
        ' Once a user exists, first-admin setup is refused.
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.CreateFirstAdminAsync("second", "第二个", TestData.Password))
        ' Logging in as TestSuper with this password is refused.
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.LoginAsync("TestSuper", "123456"))
    End Function

    <Fact>
    Public Async Function PasswordLoginAcceptsOnlyTheRightPasswordOfAnActiveAccount() As Task
        Dim user = await TestData.NewUserAsync()
        Assert.Equal(user.UserId, (Await TestData.Auth.LoginAsync(user.Username, TestData.Password)).UserId)
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.LoginAsync(user.Username, "Wrong@123"))
        ' An unknown user name is refused the same way as a wrong password.
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.LoginAsync("nobody_" & user.Username, TestData.Password))
        Await TestData.Auth.SetUserActiveAsync((Await TestData.SuperAsync()).UserId, user.UserId, False)
        ' Deactivating the account makes its correct password fail as well.
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.LoginAsync(user.Username, TestData.Password))
    End Function

    <Fact>
    Public Async Function AutoLoginTokenWorksUntilRevoked() As Task
        Dim user = Await TestData.NewUserAsync()
        Dim token = Await TestData.Auth.CreateAutoLoginTokenAsync(user.UserId)
        Assert.Equal(user.UserId, (Await TestData.Auth.LoginWithTokenAsync(user.Username, token)).UserId)
        ' The token is tied to the user name. With another name the call returns Nothing instead
        ' of throwing.
        Assert.Null(Await TestData.Auth.LoginWithTokenAsync("root", token))
        Await TestData.Auth.RevokeAutoLoginTokenAsync(token)
        ' After revocation the same token and user name also give Nothing.
        Assert.Null(Await TestData.Auth.LoginWithTokenAsync(user.Username, token))
    End Function

    <Fact>
    Public Async Function ListFiltersAndSummaryCountTheUsersTasks() As Task
        Dim user = Await TestData.NewUserAsync()
        Dim team = Await TestData.NewTeamAsync(user)
        ' The session is read again so that it includes the team NewTeamAsync just created.
        ' Without this the team task could be refused.
        user = Await TestData.Auth.GetSessionAsync(user.UserId)
        Dim repo = TestData.RepoFor(user)
        Dim soon = DateTime.Now.AddDays(1)
        Await repo.CreateTaskAsync(New TaskItem With {.Title = "周报 alpha", .DueAt = soon})
        Await repo.CreateTaskAsync(New TaskItem With {.Title = "远期 beta", .DueAt = DateTime.Now.AddDays(10)})
        Await repo.CreateTaskAsync(New TaskItem With {.Title = "已办 gamma", .Status = "done"})
        Await repo.CreateTaskAsync(New TaskItem With {.Title = "逾期 delta", .DueAt = DateTime.Now.AddHours(-2)})
        Await repo.CreateTaskAsync(New TaskItem With {.Title = "团队 alpha", .Scope = "team", .TeamId = team.TeamId, .DueAt = soon})

        ' Titles are sorted ordinally so the expected arrays compare the same way on every
        ' culture.
        Dim titles = Async Function(status As String, keyword As String, scope As String, recent As Boolean)
                         Return (Await repo.ListTasksAsync(status, keyword, scope, False, Nothing, recent)).Select(Function(t) t.Title).OrderBy(Function(t) t, StringComparer.Ordinal).ToList()
                     End Function
        Assert.Equal(5, (Await titles("", "", "", False)).Count)
        ' The keyword matches the title text, and both "alpha" tasks are found regardless of
        ' scope.
        Assert.Equal({"周报 alpha", "团队 alpha"}, Await titles("", "alpha", "", False))
        Assert.Equal({"团队 alpha"}, Await titles("", "", "team", False))
        Assert.Equal({"已办 gamma"}, Await titles("done", "", "personal", False))
        ' The overdue filter picks only the task due two hours ago. Tasks due in the future and
        ' the done task are excluded.
        Assert.Equal({"逾期 delta"}, Await titles("overdue", "", "", False))
        ' The last argument, recent, leaves out the task due in ten days.
        Assert.DoesNotContain("远期 beta", Await titles("", "", "", True))

        Dim summary = Await repo.GetSummaryAsync()
        Assert.Equal((4, 0, 1, 1), (summary.Todo, summary.Doing, summary.Done, summary.Overdue))
    End Function

    <Fact>
    Public Async Function PreferencesAreSavedAndReadBack() As Task
        Dim user = Await TestData.NewUserAsync()
        ' The three values are repeat-remind minutes, snooze minutes and check-interval seconds,
        ' in the order read back below.
        Await TestData.Auth.UpdatePreferencesAsync(user.UserId, 25, 7, 45)
        ' A fresh login is used so the values come from storage and not from a session held in
        ' memory.
        Dim again = Await TestData.Auth.LoginAsync(user.Username, TestData.Password)
        Assert.Equal((25, 7, 45), (again.RepeatRemindMinutes, again.SnoozeMinutes, again.CheckIntervalSeconds))
    End Function

    <Fact>
    Public Async Function RecurringNoticeIsListedDueAtItsTimeAndDeleted() As Task
        Dim user = Await TestData.NewUserAsync()
        Await TestData.Auth.SaveRecurringEventAsync(New RecurringEventInfo With {
            .UserId = user.UserId, .Title = "周会", .Content = "准备周报", .Frequency = "weekly",
            .TimeOfDay = New TimeSpan(9, 30, 0), .Weekday = 3})
        Dim saved = Assert.Single(Await TestData.Auth.ListRecurringEventsAsync(user.UserId))
        Assert.Equal(DayOfWeek.Wednesday, saved.NextAt.Value.DayOfWeek)
        Assert.Equal(New TimeSpan(9, 30, 0), saved.NextAt.Value.TimeOfDay)
        ' The next time lies within the coming week, so the notice is not yet due.
        Assert.InRange(saved.NextAt.Value, DateTime.Now, DateTime.Now.AddDays(7))
        Assert.Empty(Await TestData.Auth.GetDueRecurringEventsAsync(user.UserId))

        ' Once its time has come it is due, and notifying moves it to the next week.
        Await TestData.ScalarAsync("UPDATE recurring_events SET next_at = DATE_SUB(NOW(), INTERVAL 1 MINUTE) WHERE id = @p0", saved.Id)
        ' Setting next_at one minute in the past makes the notice due.
        Dim due = Assert.Single(Await TestData.Auth.GetDueRecurringEventsAsync(user.UserId))
        ' Marking it notified moves next_at forward, so it is no longer due.
        Await TestData.Auth.MarkRecurringNotifiedAsync(due)
        Assert.Empty(Await TestData.Auth.GetDueRecurringEventsAsync(user.UserId))

        Await TestData.Auth.DeleteRecurringEventAsync(user.UserId, saved.Id)
        Assert.Empty(Await TestData.Auth.ListRecurringEventsAsync(user.UserId))
    End Function

    <Fact>
    Public Async Function ApplicationForOrganisationRightsWaitsForApproval() As Task
        Dim super = Await TestData.SuperAsync()
        Dim user = Await TestData.NewUserAsync()
        Await TestData.Auth.ApplyForAdminAsync(user.UserId, "需要建组织")
        ' While one application is pending, a second one is refused.
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.ApplyForAdminAsync(user.UserId, "再申请一次"))
        Dim application = Assert.Single(await TestData.Auth.ListAdminApplicationsAsync(super.UserId), Function(a) a.UserId = user.UserId)
        Assert.Equal("pending", application.Status)
        Await TestData.Auth.ReviewAdminApplicationAsync(super.UserId, application.Id, True)
        ' Approval grants exactly one organisation allowance.
        Assert.Equal(1, (Await TestData.Auth.GetSessionAsync(user.UserId)).OrgCreateQuota)
    End Function

    <Fact>
    Public Async Function ApplicationApprovedTwiceAtOnceGivesOneAllowance() As Task
        Dim super = Await TestData.SuperAsync()
        Dim user = Await TestData.NewUserAsync()
        Await TestData.Auth.ApplyForAdminAsync(user.UserId, "双击批准")
        Dim application = Assert.Single(Await TestData.Auth.ListAdminApplicationsAsync(super.UserId), Function(a) a.UserId = user.UserId)
        ' Two approvals of the same application run at once. One must fail, so WhenAll faults with
        ' AuthException.
        Dim both = Task.WhenAll(TestData.Auth.ReviewAdminApplicationAsync(super.UserId, application.Id, True),
                                TestData.Auth.ReviewAdminApplicationAsync(super.UserId, application.Id, True))
        Await Assert.ThrowsAsync(Of AuthException)(Function() both)
        ' The quota stays at 1, so the race granted the allowance only once.
        Assert.Equal(1, (Await TestData.Auth.GetSessionAsync(user.UserId)).OrgCreateQuota)
    End Function
End Class
