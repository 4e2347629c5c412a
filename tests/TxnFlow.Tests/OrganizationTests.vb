''' <summary>
''' 组织管理, 系统事件, 组织事件 and 操作日志: the organisation jobs through AuthService and TransferService as
''' OrganizationForm, its dialogs, SystemEventsForm, OrgEventsForm and LogsForm call them.
''' </summary>
Public Class OrganizationTests

    ''' <summary>An account created by creatorId (not logged in).</summary>
    Private Shared Function AccountAsync(creatorId As Long) As Task(Of Long)
        ' Unique gives each run a fresh user name. All accounts share TestData.Password so tests
        ' can log in without tracking passwords.
        Dim name = TestData.Unique("u")
        Return TestData.Auth.CreateUserAsync(creatorId, name, "用户" & name, TestData.Password, False)
    End Function

    Private Shared Async Function OrgAsync(super As UserSession, orgId As Long) As Task(Of OrganizationInfo)
        ' The lookup goes through the super admin's full list. Single throws if orgId is missing
        ' or appears more than once.
        Return (Await TestData.Auth.ListOrganizationsAsync(super.UserId)).Single(Function(o) o.Id = orgId)
    End Function

    <Fact>
    Public Async Function OrganisationIsCreatedBySuperAdminOrByAQuotaHolder() As Task
        Dim super = Await TestData.SuperAsync()
        Dim org = Await TestData.NewOrganizationAsync()
        ' NewOrganizationAsync makes its Admin the organisation's administrator, and the
        ' organisation then appears in that admin's own list.
        Assert.Equal(org.Admin.UserId, (Await OrgAsync(super, org.OrgId)).AdminUserId)
        Assert.Contains(org.OrgId, (Await TestData.Auth.ListMyOrganizationsAsync(org.Admin.UserId)).Select(Function(o) o.Id))
        Dim user = Await TestData.NewUserAsync(super)
        ' Even the super admin is refused when naming an ordinary new user as the administrator of
        ' a new organisation.
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.CreateOrganizationAsync(super.UserId, TestData.Unique("组织"), user.UserId))
        ' An organisation administrator cannot use CreateOrganizationAsync, even naming itself.
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.CreateOrganizationAsync(org.Admin.UserId, TestData.Unique("组织"), org.Admin.UserId))

        ' A quota holder (an approved application) creates one organisation of its own and becomes its administrator.
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.CreateMyOrganizationAsync(user.UserId, TestData.Unique("组织")))
        Await TestData.Auth.ApplyForAdminAsync(user.UserId, "要建组织")
        Dim application = (Await TestData.Auth.ListAdminApplicationsAsync(super.UserId)).Single(Function(a) a.UserId = user.UserId)
        Await TestData.Auth.ReviewAdminApplicationAsync(super.UserId, application.Id, True)
        Dim taken = (Await OrgAsync(super, org.OrgId)).Name
        ' The name of an existing organisation is refused, even to a holder of an allowance.
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.CreateMyOrganizationAsync(user.UserId, taken))
        Dim own = Await TestData.Auth.CreateMyOrganizationAsync(user.UserId, TestData.Unique("组织"))
        Dim session = Await TestData.Auth.GetSessionAsync(user.UserId)
        Assert.True(session.IsAdmin)
        ' Creating the organisation used up the single allowance, taking the quota from 1 to 0. It
        ' also made the user an admin.
        Assert.Equal(0, session.OrgCreateQuota)
        Assert.Equal(user.UserId, (Await OrgAsync(super, own)).CreatedBy)
        ' With the quota at 0, a second organisation is refused.
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.CreateMyOrganizationAsync(user.UserId, TestData.Unique("组织")))
    End Function

    <Fact>
    Public Async Function LastAllowanceCreatesOneOrganisationWhenUsedTwiceAtOnce() As Task
        Dim user = Await TestData.NewUserAsync()
        ' The quota is set to exactly 1 in SQL so that two concurrent creations compete for the
        ' last allowance.
        Await TestData.ScalarAsync("UPDATE users SET org_create_quota = 1 WHERE id = @p0", user.UserId)
        ' Both calls start before either is awaited, so they race on the same quota row.
        Dim both = Task.WhenAll(TestData.Auth.CreateMyOrganizationAsync(user.UserId, TestData.Unique("组织")),
                                TestData.Auth.CreateMyOrganizationAsync(user.UserId, TestData.Unique("组织")))
        ' WhenAll faults if either call fails, so exactly this shape is expected: one creation is
        ' refused with AuthException.
        Await Assert.ThrowsAsync(Of AuthException)(Function() both)
        ' The quota ends at 0 and not at -1, so the allowance was spent only once.
        Assert.Equal(0, (Await TestData.Auth.GetSessionAsync(user.UserId)).OrgCreateQuota)
    End Function

    <Fact>
    Public Async Function JoinRequestIsReviewedByTheOrganisationAdministrator() As Task
        Dim org = Await TestData.NewOrganizationAsync()
        Dim admin = org.Admin.UserId
        ' The applicant is created by the super admin, so it belongs to no organisation and may
        ' ask to join.
        Dim user = Await AccountAsync((Await TestData.SuperAsync()).UserId)
        Assert.Contains(org.OrgId, (Await TestData.Auth.ListJoinableOrganizationsAsync(user)).Select(Function(o) o.Id))
        Await TestData.Auth.ApplyJoinOrganizationAsync(user, org.OrgId, "想加入")
        ' A second request while the first is still pending is refused.
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.ApplyJoinOrganizationAsync(user, org.OrgId, "再来"))
        Dim request = (Await TestData.Auth.ListOrgJoinRequestsAsync(admin)).Single(Function(r) r.UserId = user)
        ' Only the organisation's administrator may review. The applicant reviewing its own
        ' request is refused.
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.ReviewOrgJoinRequestAsync(user, request.Id, True))
        Await TestData.Auth.ReviewOrgJoinRequestAsync(admin, request.Id, True)
        Assert.Contains(org.OrgId, (Await TestData.Auth.GetUserOrganizationsAsync(user)).Select(Function(o) o.Id))
        ' Once reviewed, the request no longer appears in the administrator's pending list.
        Assert.Empty(Await TestData.Auth.ListOrgJoinRequestsAsync(admin))
        Dim managed = Await AccountAsync(admin)
        ' An account created by the organisation's administrator is refused when asking to join
        ' that same organisation.
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.ApplyJoinOrganizationAsync(managed, org.OrgId, "组织内用户"))
    End Function

    <Fact>
    Public Async Function CreatorHandsOverAndAppointsOrClearsTheAdministrator() As Task
        Dim super = Await TestData.SuperAsync()
        Dim org = Await TestData.NewOrganizationAsync()
        Dim creator = Await AccountAsync(super.UserId)
        Dim appointed = Await AccountAsync(super.UserId)
        ' Only the super admin may hand over the creator role; the organisation's administrator is
        ' refused.
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.TransferOrganizationCreatorAsync(org.Admin.UserId, org.OrgId, creator))
        Await TestData.Auth.TransferOrganizationCreatorAsync(super.UserId, org.OrgId, creator)
        Assert.Equal(creator, (Await OrgAsync(super, org.OrgId)).CreatedBy)

        ' After the handover the old administrator may no longer appoint an administrator, because
        ' that right moved with the creator role.
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.SetOrganizationAdministratorAsync(org.Admin.UserId, org.OrgId, appointed))
        Dim managed = Await AccountAsync(org.Admin.UserId)
        ' The creator is refused when appointing an account created by the organisation's
        ' administrator.
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.SetOrganizationAdministratorAsync(creator, org.OrgId, managed))
        Await TestData.Auth.SetOrganizationAdministratorAsync(creator, org.OrgId, appointed)
        Assert.Equal(appointed, (Await OrgAsync(super, org.OrgId)).AdminUserId)
        ' An appointed administrator gets IsAdmin in a freshly read session.
        Assert.True((Await TestData.Auth.GetSessionAsync(appointed)).IsAdmin)
        Assert.Contains(org.OrgId, (Await TestData.Auth.ListMyOrganizationsAsync(creator)).Select(Function(o) o.Id))
        Await TestData.Auth.ClearOrganizationAdministratorAsync(creator, org.OrgId)
        ' Clearing the appointed administrator makes the creator the administrator again.
        Assert.Equal(creator, (Await OrgAsync(super, org.OrgId)).AdminUserId)
    End Function

    <Fact>
    Public Async Function AdministratorOfADissolvedOrganisationGetsTheLiveOne() As Task
        Dim super = Await TestData.SuperAsync()
        Dim admin = Await TestData.NewUserAsync(super, True)
        ' The same admin is set over two organisations in turn. The first is dissolved before the
        ' second is created.
        Dim dissolved = Await TestData.Auth.CreateOrganizationAsync(super.UserId, TestData.Unique("组织"), admin.UserId)
        Await TestData.Auth.DissolveOrganizationAsync(super.UserId, dissolved)
        Dim live = Await TestData.Auth.CreateOrganizationAsync(super.UserId, TestData.Unique("组织"), admin.UserId)
        ' GetMyOrganizationAsync skips the dissolved organisation and returns the live one.
        Assert.Equal(live, (Await TestData.Auth.GetMyOrganizationAsync(admin.UserId)).Id)
    End Function

    <Fact>
    Public Async Function ExpiredOrganisationStopsNewTeamsAndDissolvingIsUndone() As Task
        Dim super = Await TestData.SuperAsync()
        Dim org = Await TestData.NewOrganizationAsync()
        Dim admin = org.Admin.UserId
        Dim managed = Await AccountAsync(admin)
        ' IsActive of the managed account is read through the administrator's user list. This lets
        ' the test watch dissolving and restoring switch it.
        Dim active = Async Function() (Await TestData.Auth.ListUsersAsync(admin)).Single(Function(u) u.Id = managed).IsActive
        ' An expiry one minute in the past makes the organisation expired at once.
        Await TestData.Auth.SetOrganizationExpiryAsync(super.UserId, org.OrgId, DateTime.Now.AddMinutes(-1))
        Assert.True((Await OrgAsync(super, org.OrgId)).IsExpired)
        ' An expired organisation refuses new teams.
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.CreateTeamAsync(admin, TestData.Unique("团队")))
        ' Passing Nothing removes the expiry, and team creation works again.
        Await TestData.Auth.SetOrganizationExpiryAsync(super.UserId, org.OrgId, Nothing)
        Await TestData.Auth.CreateTeamAsync(admin, TestData.Unique("团队"))
        ' The system organisation is found through the super admin's functional team, because only
        ' the system organisation holds those teams.
        Dim systemOrg = super.Teams.First(Function(t) t.IsFunctional).OrgId.Value
        ' The system organisation's expiry cannot be changed.
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.SetOrganizationExpiryAsync(super.UserId, systemOrg, Nothing))
        ' An organisation administrator cannot change its own organisation's expiry.
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.SetOrganizationExpiryAsync(admin, org.OrgId, Nothing))

        ' The administrator did not create the organisation (the super admin did), so it may not dissolve it.
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.DissolveOrganizationAsync(admin, org.OrgId))
        Await TestData.Auth.DissolveOrganizationAsync(super.UserId, org.OrgId)
        Assert.True((Await OrgAsync(super, org.OrgId)).IsDeleted)
        ' Dissolving deactivates the accounts the administrator created.
        Assert.False(Await active())
        Await TestData.Auth.RestoreOrganizationAsync(super.UserId, org.OrgId)
        Assert.False((Await OrgAsync(super, org.OrgId)).IsDeleted)
        ' Restoring the organisation reactivates those accounts.
        Assert.True(Await active())
    End Function

    <Fact>
    Public Async Function TeamLimitAndExtensionRequestsTakeEffectWhenApproved() As Task
        Dim super = Await TestData.SuperAsync()
        Dim org = Await TestData.NewOrganizationAsync()
        Dim admin = org.Admin.UserId
        ' A request for 7 teams is refused while a request for 10 is accepted.
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.ApplyTeamLimitRequestAsync(admin, org.OrgId, 7, "要更多"))
        Await TestData.Auth.ApplyTeamLimitRequestAsync(admin, org.OrgId, 10, "要更多")
        ' While one team-limit request is pending, another for the same organisation is refused.
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.ApplyTeamLimitRequestAsync(admin, org.OrgId, 20, "再要"))
        ' Only the super admin may list team-limit requests.
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.ListTeamLimitRequestsAsync(admin))
        Dim limit = (Await TestData.Auth.ListTeamLimitRequestsAsync(super.UserId)).Single(Function(r) r.OrgId = org.OrgId)
        Await TestData.Auth.ReviewTeamLimitRequestAsync(super.UserId, limit.Id, True)
        ' MaxTeams takes the requested value only once the request is approved.
        Assert.Equal(10, (Await OrgAsync(super, org.OrgId)).MaxTeams)

        ' An extension of zero days is refused.
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.ApplyOrganizationExtensionAsync(admin, org.OrgId, 0, "零天"))
        Await TestData.Auth.ApplyOrganizationExtensionAsync(admin, org.OrgId, 30, "续期")
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.ListExtensionRequestsAsync(admin))
        Dim extension = (Await TestData.Auth.ListExtensionRequestsAsync(super.UserId)).Single(Function(r) r.OrgId = org.OrgId)
        Await TestData.Auth.ReviewExtensionRequestAsync(super.UserId, extension.Id, True)
        ' Approving a 30-day extension puts the expiry about 30 days from now. The window from 29
        ' to 31 days allows for the test's own running time.
        Assert.InRange((Await OrgAsync(super, org.OrgId)).ExpiresAt.Value, DateTime.Now.AddDays(29), DateTime.Now.AddDays(31))
        ' An extension request that was already reviewed cannot be reviewed again.
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.ReviewExtensionRequestAsync(super.UserId, extension.Id, False))
    End Function

    <Fact>
    Public Async Function ApplicationEventIsListedToTheSystemTeamAndHandedOver() As Task
        Dim super = Await TestData.SuperAsync()
        Dim org = Await TestData.NewOrganizationAsync()
        Await TestData.Auth.ApplyOrganizationExtensionAsync(org.Admin.UserId, org.OrgId, 10, "事件")
        ' Applying for an extension records an org_extension_apply event. The super admin sees it,
        ' but the applying administrator does not.
        Dim ev = (Await TestData.Auth.ListVisibleOrgEventsAsync(super.UserId)).First(Function(x) x.EventType = "org_extension_apply")
        Assert.DoesNotContain(ev.Id, (Await TestData.Auth.ListVisibleOrgEventsAsync(org.Admin.UserId)).Select(Function(x) x.Id))

        Dim transfer = New TransferService()
        ' The id of the TestSuper account is read by user name. It is the handover target.
        Dim testSuper = Convert.ToInt64(Await TestData.ScalarAsync("SELECT id FROM users WHERE username = 'TestSuper'"))
        ' TransferService refuses with InvalidOperationException rather than AuthException. Here
        ' the caller is the organisation administrator, who cannot see the event.
        Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() transfer.TransferEventAsync(org.Admin.UserId, ev.Id, testSuper, "", "无权"))
        ' A handover to the organisation administrator, who is outside the system team, is
        ' refused.
        Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() transfer.TransferEventAsync(super.UserId, ev.Id, org.Admin.UserId, "", "外人"))
        Await transfer.TransferEventAsync(super.UserId, ev.Id, testSuper, "", "手动移交")
        ' A successful handover writes the new handler into org_events.handler_user_id.
        Assert.Equal(testSuper, Convert.ToInt64(Await TestData.ScalarAsync("SELECT handler_user_id FROM org_events WHERE id = @p0", ev.Id)))
    End Function

    <Fact>
    Public Async Function LogsAreListedPerOrganisationTeamAndTask() As Task
        Dim super = Await TestData.SuperAsync()
        Dim member = Await TestData.NewUserAsync(super)
        Dim team = Await TestData.NewTeamAsync(member)
        ' The team's organisation is read from the team admin's session, because the member's
        ' session predates the team.
        Dim orgId = team.Admin.Teams.Single(Function(t) t.Id = team.TeamId).OrgId
        Dim title = TestData.Unique("日志事务")
        Await TestData.RepoFor(Await TestData.Auth.GetSessionAsync(member.UserId)).CreateTaskAsync(
            New TaskItem With {.Title = title, .Scope = "team", .TeamId = team.TeamId, .DueAt = DateTime.Now.AddDays(1)})

        ' Wraps the team-log query with the same second argument, 7, for every call. Only the user
        ' and the organisation filter vary.
        Dim teamLogs = Function(userId As Long, filter As Long?) TestData.Auth.ListOrgTeamLogsForUserAsync(userId, 7, filter)
        ' With no filter, the team's admin sees the team_create entry for the team.
        Assert.Contains(Await teamLogs(team.Admin.UserId, Nothing), Function(l) l.TeamId.GetValueOrDefault() = team.TeamId AndAlso l.Action = "team_create")
        Assert.Contains(Await teamLogs(super.UserId, orgId), Function(l) l.TeamId.GetValueOrDefault() = team.TeamId)
        ' Filtering with -1 leaves the new team's entries out of the super admin's results.
        Assert.DoesNotContain(Await teamLogs(super.UserId, -1), Function(l) l.TeamId.GetValueOrDefault() = team.TeamId)
        ' A plain member does not see the team's logs.
        Assert.DoesNotContain(Await teamLogs(member.UserId, Nothing), Function(l) l.TeamId.GetValueOrDefault() = team.TeamId)
        ' Task log entries are matched through TeamName against the task's title. Both the team
        ' admin and the creating member see them.
        Assert.Contains(Await TestData.Auth.ListTaskLogsForUserAsync(team.Admin.UserId, 7), Function(l) l.TeamName = title)
        Assert.Contains(Await TestData.Auth.ListTaskLogsForUserAsync(member.UserId, 7), Function(l) l.TeamName = title)
    End Function
End Class
