''' <summary>团队管理 and 团队申请: the team jobs through AuthService as TeamAdminForm, TeamMembersForm and TeamRequestForm call it.</summary>
Public Class TeamTests

    ''' <summary>An account created by creatorId (not logged in): its id and username.</summary>
    Private Shared Async Function AccountAsync(creatorId As Long) As Task(Of (Id As Long, Name As String))
        Dim name = TestData.Unique("u")
        Return (Await TestData.Auth.CreateUserAsync(creatorId, name, "用户" & name, TestData.Password, False), name)
    End Function

    Private Shared Async Function IsMemberAsync(teamId As Long, userId As Long) As Task(Of Boolean)
        Return (Await TestData.Auth.GetTeamMemberIdsAsync(teamId)).Contains(userId)
    End Function

    <Fact>
    Public Async Function TeamIsCreatedRenamedDeletedAndRestored() As Task
        ' Each test builds a fresh organisation through NewOrganizationAsync, so team names, team
        ' limits and members cannot collide with those of other tests or earlier runs.
        Dim org = Await TestData.NewOrganizationAsync()
        Dim admin = org.Admin.UserId
        Dim name = TestData.Unique("团队")
        Dim teamId = Await TestData.Auth.CreateTeamAsync(admin, name)
        ' A second CreateTeamAsync call by the same admin with the same name must raise
        ' AuthException, so duplicate team names are expected to be rejected.
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.CreateTeamAsync(admin, name))
        Await TestData.Auth.RenameTeamAsync(admin, teamId, name & "改")
        ' This is wrapped in a lambda so that each assertion below re-reads the list after the
        ' preceding rename, delete or restore.
        Dim listed = Function() TestData.Auth.ListTeamsForOrgAdminAsync(admin)
        Assert.Equal(name & "改", (Await listed()).Single(Function(t) t.Id = teamId).Name)
        Await TestData.Auth.DeleteTeamAsync(admin, teamId)
        ' Deletion is soft: the team stays in the admin's list and only IsDeleted flips, which is
        ' what lets RestoreTeamAsync bring the same id back.
        Assert.True((Await listed()).Single(Function(t) t.Id = teamId).IsDeleted)
        Await TestData.Auth.RestoreTeamAsync(admin, teamId)
        Assert.False((Await listed()).Single(Function(t) t.Id = teamId).IsDeleted)

        Dim super = Await TestData.SuperAsync()
        ' The super admin's session carries the system teams, and the first functional one is used
        ' to show that not even the super admin may delete it.
        Dim systemTeam = super.Teams.First(Function(t) t.IsFunctional)
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.DeleteTeamAsync(super.UserId, systemTeam.Id))
    End Function

    <Fact>
    Public Async Function TeamLimitStopsNewTeamsWithAQuotaMessage() As Task
        Dim org = Await TestData.NewOrganizationAsync()
        Dim admin = org.Admin.UserId
        Dim super = Await TestData.SuperAsync()
        ' A new organisation is below its limit, so GetTeamQuotaMessageAsync returns Nothing
        ' rather than a message.
        Assert.Null(Await TestData.Auth.GetTeamQuotaMessageAsync(admin))
        ' Only the super admin may change an organisation's team limit, and the organisation's own
        ' admin gets AuthException.
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.SetOrganizationTeamLimitAsync(admin, org.OrgId, 5))
        ' The organisation's default team counts: a limit of 2 leaves room for one more.
        Await TestData.Auth.SetOrganizationTeamLimitAsync(super.UserId, org.OrgId, 2)
        Await TestData.Auth.CreateTeamAsync(admin, TestData.Unique("团队"))
        ' Once the count equals the limit, GetTeamQuotaMessageAsync returns text containing 已达上限,
        ' and the next CreateTeamAsync call must fail.
        Assert.Contains("已达上限", Await TestData.Auth.GetTeamQuotaMessageAsync(admin))
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.CreateTeamAsync(admin, TestData.Unique("团队")))
    End Function

    <Fact>
    Public Async Function ManagerRightsGoToAMemberWhoMayThenRenameTheTeam() As Task
        Dim member = Await TestData.NewUserAsync()
        ' NewTeamAsync puts member in through an approved join request, so member starts as a
        ' plain member without manager rights.
        Dim team = Await TestData.NewTeamAsync(member)
        ' Before the grant, a plain member who tries to rename the team is refused.
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.RenameTeamAsync(member.UserId, team.TeamId, TestData.Unique("未授权")))
        Await TestData.Auth.GrantTeamManagerAsync(team.Admin.UserId, team.TeamId, member.UserId)
        Assert.Contains(member.UserId, Await TestData.Auth.ListTeamManagerIdsAsync(team.TeamId))
        Await TestData.Auth.RenameTeamAsync(member.UserId, team.TeamId, TestData.Unique("经理改名"))
        ' Granting manager rights to the admin who already runs the team is refused.
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.GrantTeamManagerAsync(team.Admin.UserId, team.TeamId, team.Admin.UserId))
        ' A super admin already holds management rights: the grant is refused and adds no member.
        Dim super = (Await TestData.SuperAsync()).UserId
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.GrantTeamManagerAsync(team.Admin.UserId, team.TeamId, super))
        Assert.False(Await IsMemberAsync(team.TeamId, super))
    End Function

    <Fact>
    Public Async Function MembersOfTheOrganisationAreAddedAndRemovedDirectly() As Task
        Dim org = Await TestData.NewOrganizationAsync()
        Dim admin = org.Admin.UserId
        Dim teamId = Await TestData.Auth.CreateTeamAsync(admin, TestData.Unique("团队"))
        ' The account is created by the organisation's admin, which is why it can be added below
        ' without an invitation or request.
        Dim inOrg = Await AccountAsync(admin)
        Await TestData.Auth.AddTeamMemberDirectAsync(admin, teamId, inOrg.Id)
        Assert.True(Await IsMemberAsync(teamId, inOrg.Id))
        ' The member is made a manager first, so the assertion two lines later can show that
        ' removal also takes away manager rights.
        Await TestData.Auth.GrantTeamManagerAsync(admin, teamId, inOrg.Id)
        Await TestData.Auth.RemoveTeamMemberAsync(admin, teamId, inOrg.Id)
        Assert.False(Await IsMemberAsync(teamId, inOrg.Id))
        Assert.DoesNotContain(inOrg.Id, Await TestData.Auth.ListTeamManagerIdsAsync(teamId))
        ' The admin cannot remove themselves from the team.
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.RemoveTeamMemberAsync(admin, teamId, admin))
        ' Accounts created by the super admin are outside this organisation, and direct adding of
        ' such an account must fail, leaving only invitation or request as ways in.
        Dim outsider = Await AccountAsync((Await TestData.SuperAsync()).UserId)
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.AddTeamMemberDirectAsync(admin, teamId, outsider.Id))
    End Function

    <Fact>
    Public Async Function JoiningNeedsBothSidesAndMembersMayLeave() As Task
        Dim org = Await TestData.NewOrganizationAsync()
        Dim admin = org.Admin.UserId
        Dim teamName = TestData.Unique("团队")
        Dim teamId = Await TestData.Auth.CreateTeamAsync(admin, teamName)
        ' A second team receives the declined invitation and the refused and withdrawn requests,
        ' so none of them can affect membership checks on teamId.
        Dim other = Await TestData.Auth.CreateTeamAsync(admin, TestData.Unique("团队"))
        Dim managed = Await AccountAsync(admin)
        Dim super = Await TestData.SuperAsync()
        ' The account managed was created by the organisation's admin, while plain was created by
        ' the super admin, and the two are treated differently when leaving.
        Dim plain = Await AccountAsync(super.UserId)

        ' Invitation → the invited user accepts (nobody else can).
        Dim invite = Await TestData.Auth.InviteUserToTeamByKeyAsync(admin, teamId, managed.Name)
        ' The invitation is pending: it appears in the user's invite list, but the user is not yet
        ' a member.
        Assert.Contains(invite, (Await TestData.Auth.ListTeamInvitesForUserAsync(managed.Id)).Select(Function(r) r.Id))
        Assert.False(Await IsMemberAsync(teamId, managed.Id))
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.AcceptTeamInviteAsync(plain.Id, invite))
        Await TestData.Auth.AcceptTeamInviteAsync(managed.Id, invite)
        Assert.True(Await IsMemberAsync(teamId, managed.Id))
        ' A second accept on the same invitation is refused, because it was consumed by the first
        ' one.
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.AcceptTeamInviteAsync(managed.Id, invite))
        ' Invitations can be made by username (…ByKeyAsync) or by user id, as here, and the same
        ' pairing holds for requests and leaving.
        Dim declined = Await TestData.Auth.InviteUserToTeamAsync(admin, other, managed.Id)
        Await TestData.Auth.RejectTeamInviteAsync(managed.Id, declined)
        Assert.False(Await IsMemberAsync(other, managed.Id))

        ' Request → only the team's owner approves or rejects; the requester may cancel.
        Dim request = Await TestData.Auth.RequestJoinTeamByKeyAsync(plain.Id, teamName)
        Assert.Contains(request, (Await TestData.Auth.ListTeamRequestsForAdminAsync(admin)).Select(Function(r) r.Id))
        Await TestData.Auth.ApproveJoinRequestAsync(admin, request)
        Assert.True(Await IsMemberAsync(teamId, plain.Id))
        Dim refused = Await TestData.Auth.RequestJoinTeamAsync(plain.Id, other)
        ' The super admin is refused here too, so the right comes from owning the team rather than
        ' from rank.
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.RejectJoinRequestAsync(super.UserId, refused))
        Await TestData.Auth.RejectJoinRequestAsync(admin, refused)
        Dim withdrawn = Await TestData.Auth.RequestJoinTeamAsync(plain.Id, other)
        Await TestData.Auth.CancelTeamRequestAsync(plain.Id, withdrawn)
        ' After the requester cancels, the admin can no longer approve the request.
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.ApproveJoinRequestAsync(admin, withdrawn))
        Dim mine = Await TestData.Auth.ListMyTeamRequestsAsync(plain.Id)
        ' Closed requests stay listed for their requester, each with its final status as a
        ' lowercase string in this order.
        Assert.Equal({"approved", "rejected", "cancelled"}, {request, refused, withdrawn}.Select(Function(id) mine.Single(Function(r) r.Id = id).Status))
        Assert.False(Await IsMemberAsync(other, plain.Id))

        ' Leaving: a member may; an organisation-managed account may not.
        Await TestData.Auth.LeaveTeamByKeyAsync(plain.Id, teamName)
        Assert.False(Await IsMemberAsync(teamId, plain.Id))
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.LeaveTeamAsync(managed.Id, teamId))
    End Function

    <Fact>
    Public Async Function FunctionTeamIsMadeInTheSystemOrganisationWhoseMissingTeamsAreRemade() As Task
        Dim super = Await TestData.SuperAsync()
        ' Passing True makes an ordinary admin account, and only the super admin may create
        ' functional teams.
        Dim admin = Await TestData.NewUserAsync(super, True)
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.CreateFunctionalTeamAsync(admin.UserId, TestData.Unique("功能"), "account"))
        ' A function type the service does not know is refused even for the super admin.
        Await Assert.ThrowsAsync(Of AuthException)(Function() TestData.Auth.CreateFunctionalTeamAsync(super.UserId, TestData.Unique("功能"), "nonsense"))
        ' As in a database set up before that function team existed.
        Await TestData.ScalarAsync("DELETE FROM teams WHERE function_type = 'team_limit'")

        ' Creating any functional team is expected to recreate the system organisation's missing
        ' ones, so the deleted team_limit team reappears.
        Dim teamId = Await TestData.Auth.CreateFunctionalTeamAsync(super.UserId, TestData.Unique("账号团队"), "account")
        Dim teams = (Await TestData.Auth.GetSessionAsync(super.UserId)).Teams
        Dim made = teams.Single(Function(t) t.Id = teamId)
        Assert.Equal("account", made.FunctionType)
        ' OrgId is nullable, and a functional team must belong to the system organisation.
        Assert.True(Await TestData.Auth.IsSystemOrganizationAsync(made.OrgId.Value))
        ' Assert.Single checks both that team_limit was remade and that approval, which already
        ' existed, was not duplicated.
        Assert.Single(teams, Function(t) t.FunctionType = "team_limit")
        Assert.Single(teams, Function(t) t.FunctionType = "approval")
    End Function
End Class
