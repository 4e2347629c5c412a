' Runs an end-to-end check of the task and account logic against the configured database. It
' creates throwaway users, organizations, teams and tasks under a run-specific suffix, then drives
' AuthService and one TaskRepository per logged-in user through login, team membership, task
' visibility, reminders, deferral, the recycle bin, expiry and the organization lifecycle, passing
' each outcome to Check. The steps must run in this order because later checks reuse ids and
' states from earlier ones. Created ids are gathered in the _orgIds, _teamIds and _userIds lists
' and the _adminId, _orgId, _teamId and _team2Id fields so that CleanupAsync can remove them
' afterwards, even after an unexpected exception.
Imports System.IO
Imports System.Text

Partial Public NotInheritable Class SelfTest

    ''' <summary>
    ''' The returned Integer is 1 when _fail is non-zero and 0 otherwise. Only the test body sits
    ''' inside the Try, so cleanup, the summary and writing the log file run after a failure as
    ''' well.
    ''' </summary>
    Public Async Function RunAsync() As Task(Of Integer)
        Dim auth As New AuthService(_config)
        ' The suffix is HHmmss plus a number from 1000 to 9998, since the upper bound of Next is
        ' exclusive. For example, 14:30:05 with 4821 gives "1430054821", which makes names like
        ' "st_alice_1430054821" unlikely to repeat across runs.
        Dim suffix As String = DateTime.Now.ToString("HHmmss") & New Random().Next(1000, 9999).ToString()
        Say("TxnFlow 自检开始（v7：团队双向同意 / 回收站 / 多团队）")
        Say($"目标：{_config.ConnectionSummary}")
        Say($"时间：{DateTime.Now:yyyy-MM-dd HH:mm:ss}")
        Say("")

        Try
            ' The session with UserId 0 exists only so a repository can be built for
            ' GetServerInfoAsync. The connection check passes when the returned text contains the
            ' configured database name.
            Dim probeSession As New UserSession() With {
                .UserId = 0,
                .DisplayName = "自检"
            }
            Dim serverInfo As String = Await New TaskRepository(_config, probeSession).GetServerInfoAsync()
            Check("连接数据库", serverInfo.Contains(_config.Database.Name), serverInfo)

            ' This admin is the actor for most of the run. The two checks below expect
            ' organizations it creates to have neither a team limit nor an expiry.
            _adminId = Await InsertUserAsync("st_admin_" & suffix, "测试-管理员", Nothing, True, True)
            _orgId = Await auth.CreateOrganizationAsync(_adminId, "自检组织-" & suffix, _adminId)
            ' Every organization, team and extra user id is recorded as soon as it exists, so
            ' CleanupAsync sees it even if a later step throws.
            _orgIds.Add(_orgId)
            Dim orgs = Await auth.ListOrganizationsAsync(_adminId)
            Check("超级管理员新建组织无团队上限", orgs.Any(Function(o) o.Id = _orgId AndAlso o.TeamLimit Is Nothing), "无限制")
            Check("超级管理员新建组织无有效期", orgs.Any(Function(o) o.Id = _orgId AndAlso o.ExpiresAt Is Nothing), "永久")
            ' The limit is set well above the number of teams this run creates. Otherwise the
            ' CreateTeamAsync calls below could hit it before the deliberate limit test.
            Await auth.SetOrganizationTeamLimitAsync(_adminId, _orgId, 50)
            ' Teams created by _adminId are expected to count against _orgId. The team-limit check
            ' further down sets the limit to this organization's TeamCount and expects the next
            ' CreateTeamAsync to fail.
            _teamId = Await auth.CreateTeamAsync(_adminId, "自检团队A-" & suffix)
            _team2Id = Await auth.CreateTeamAsync(_adminId, "自检团队B-" & suffix)
            _teamIds.Add(_teamId)
            _teamIds.Add(_team2Id)
            ' This session is kept for adminRepo, which tests deleting and restoring another
            ' user's task.
            Dim adminSession As UserSession = Await auth.LoginAsync("st_admin_" & suffix, "Test@12345")

            ' Membership layout: Alice is in teams A and B, Bob is only in A and Carol is only in
            ' B. The visibility checks below depend on exactly this split.
            Dim aliceId As Long = Await InsertUserAsync("st_alice_" & suffix, "测试-甲", _adminId, False, False)
            Dim bobId As Long = Await InsertUserAsync("st_bob_" & suffix, "测试-乙", _adminId, False, False)
            Dim carolId As Long = Await InsertUserAsync("st_carol_" & suffix, "测试-丙", _adminId, False, False)
            Await AddMemberAsync(_teamId, aliceId)
            Await AddMemberAsync(_team2Id, aliceId)
            Await AddMemberAsync(_teamId, bobId)
            Await AddMemberAsync(_team2Id, carolId)

            Dim alice As UserSession = Await auth.LoginAsync("st_alice_" & suffix, "Test@12345")
            ' Alice must come back with exactly two teams, matching the two AddMemberAsync calls
            ' for her.
            Check("密码登录", alice.UserId = aliceId AndAlso alice.Teams.Count = 2, $"{alice.DisplayName} / {alice.TeamDisplay}")

            Dim wrongRejected As Boolean = False
            ' Only an AuthException counts as a rejection. Any other exception type escapes to the
            ' outer Catch and stops the whole run.
            Try
                Await auth.LoginAsync("st_alice_" & suffix, "wrong-password")
            Catch ex As AuthException
                wrongRejected = True
            End Try
            Check("错误密码被拒绝", wrongRejected, "AuthException")

            ' Token login takes the username together with the token. The check passes when a
            ' session for Alice comes back, and fails if the result is Nothing or belongs to
            ' another user.
            Dim token As String = Await auth.CreateAutoLoginTokenAsync(aliceId, False)
            Dim tokenSession As UserSession = Await auth.LoginWithTokenAsync("st_alice_" & suffix, token)
            Check("自动登录令牌", tokenSession IsNot Nothing AndAlso tokenSession.UserId = aliceId, If(tokenSession IsNot Nothing, tokenSession.Username, "无效"))

            Dim bob As UserSession = Await auth.LoginAsync("st_bob_" & suffix, "Test@12345")
            Dim carol As UserSession = Await auth.LoginAsync("st_carol_" & suffix, "Test@12345")
            ' Each repository is bound to one session. The visibility checks compare what the same
            ' task id returns through different users' repositories, where Nothing means the task
            ' is hidden.
            Dim aliceRepo As New TaskRepository(_config, alice)
            Dim bobRepo As New TaskRepository(_config, bob)
            Dim carolRepo As New TaskRepository(_config, carol)
            Check("用户可属于多个团队", alice.Teams.Count = 2 AndAlso alice.Teams.Any(Function(t) t.Id = _teamId) AndAlso alice.Teams.Any(Function(t) t.Id = _team2Id), alice.TeamDisplay)

            ' 1500 minutes is 24 × 60 + 60, so FormatMinutes is expected to render it as "1 天 1
            ' 小时". The value must also survive a round trip through the database unchanged.
            Dim personalTaskId As Long = Await aliceRepo.CreateTaskAsync(New TaskItem() With {
                .Title = "自检-个人事务",
                .Detail = "仅创建人可见",
                .Priority = 2,
                .Status = "todo",
                .Scope = "personal",
                .DueAt = DateTime.Now.AddHours(2),
                .RemindBeforeMinutes = 1500
            })
            Dim personalTask As TaskItem = Await aliceRepo.GetTaskAsync(personalTaskId)
            Check("提前提醒支持天/时/分", personalTask IsNot Nothing AndAlso personalTask.RemindBeforeMinutes = 1500 AndAlso TaskItem.FormatMinutes(1500) = "1 天 1 小时", TaskItem.FormatMinutes(1500))
            ' Invisibility shows up here as GetTaskAsync returning Nothing, not as an exception.
            Check("个人事务对他人不可见", (Await bobRepo.GetTaskAsync(personalTaskId)) Is Nothing, "乙不应看到")
            Dim bobList = Await bobRepo.ListTasksAsync("", "", "", False, Nothing, False, False)
            Check("个人事务不出现在他人列表", Not bobList.Any(Function(t) t.Id = personalTaskId), $"乙看到 {bobList.Count} 条")

            ' The due time one minute ago plus RemindBeforeMinutes 15 makes the reminder due
            ' at once, which the GetDueRemindersAsync checks need. RepeatRemindMinutes 3
            ' drives the rescheduling check below.
            Dim teamTaskId As Long = Await aliceRepo.CreateTaskAsync(New TaskItem() With {
                .Title = "自检-团队事务",
                .Detail = "同团队可见，处理人跟踪",
                .Priority = 1,
                .Status = "todo",
                .Scope = "team",
                .TeamId = _teamId,
                .DueAt = DateTime.Now.AddMinutes(-1),
                .RemindBeforeMinutes = 15,
                .RepeatRemindMinutes = 3
            })
            ' Bob shares team A with Alice and sees the task. Carol is only in team B and must get
            ' Nothing.
            Check("团队事务同团队可见", (Await bobRepo.GetTaskAsync(teamTaskId)) IsNot Nothing, "乙应看到")
            Check("团队事务跨团队不可见", (Await carolRepo.GetTaskAsync(teamTaskId)) Is Nothing, "丙不应看到")

            ' Alice can create in team B because she belongs to both teams. Bob (A only) and Carol
            ' (B only) then prove the task is limited to team B.
            Dim teamBTaskId As Long = Await aliceRepo.CreateTaskAsync(New TaskItem() With {
                .Title = "自检-团队B事务",
                .Detail = "多团队成员可在B团队建事务",
                .Priority = 2,
                .Status = "todo",
                .Scope = "team",
                .TeamId = _team2Id,
                .DueAt = DateTime.Now.AddHours(4),
                .RemindBeforeMinutes = 30
            })
            Check("多团队用户可在B团队建事务", teamBTaskId > 0, "已创建")
            Check("仅A团队成员看不到B团队事务", (Await bobRepo.GetTaskAsync(teamBTaskId)) Is Nothing, "乙不应看到")
            Check("B团队成员能看到B团队事务", (Await carolRepo.GetTaskAsync(teamBTaskId)) IsNot Nothing, "丙应看到")

            Dim teamCId As Long = Await auth.CreateTeamAsync(_adminId, "自检团队C-" & suffix)
            _teamIds.Add(teamCId)
            ' The invite is looked up by username. The checks after it show that an invite alone
            ' does not add Bob to team C.
            Await auth.InviteUserToTeamByKeyAsync(_adminId, teamCId, "st_bob_" & suffix)
            Dim bobTeams = Await auth.GetUserTeamsAsync(bobId)
            Dim invites = Await auth.ListTeamInvitesForUserAsync(bobId)
            ' First throws InvalidOperationException when no invite matches. A missing invite
            ' therefore ends the run through the outer Catch rather than failing only this check.
            Dim invite = invites.First(Function(r) r.TeamId = teamCId)
            Check("管理员邀请需用户同意", invite IsNot Nothing AndAlso bobTeams.All(Function(t) t.Id <> teamCId), "未入队")
            Await auth.AcceptTeamInviteAsync(bobId, invite.Id)
            Dim bobSession As UserSession = Await auth.GetSessionAsync(bobId)
            ' Bob should now have two teams, A and C. He was never added to B.
            Check("用户同意后加入团队", bobSession.Teams.Count = 2 AndAlso bobSession.Teams.Any(Function(t) t.Id = teamCId), bobSession.TeamDisplay)

            ' The join request is keyed by team name. The team stays out of Carol's list until the
            ' admin approves it.
            Await auth.RequestJoinTeamByKeyAsync(carolId, "自检团队A-" & suffix)
            Dim carolTeams = Await auth.GetUserTeamsAsync(carolId)
            Dim requests = Await auth.ListTeamRequestsForAdminAsync(_adminId)
            Dim joinRequest = requests.First(Function(r) r.UserId = carolId)
            Check("用户申请需管理员同意", joinRequest IsNot Nothing AndAlso carolTeams.All(Function(t) t.Id <> _teamId), "未入队")
            Await auth.ApproveJoinRequestAsync(_adminId, joinRequest.Id)
            Dim teamsAfterJoin = Await auth.GetUserTeamsAsync(carolId)
            Check("管理员同意后用户入队", teamsAfterJoin.Any(Function(t) t.Id = _teamId), "已入队")
            ' Leaving puts Carol back to team B only. This matters later, because the team-A task
            ' checks assume she is not a member.
            Await auth.LeaveTeamAsync(carolId, _teamId)
            Dim teamsAfterLeave = Await auth.GetUserTeamsAsync(carolId)
            Check("用户可以自行退出团队", teamsAfterLeave.All(Function(t) t.Id <> _teamId), "已退出")

            Dim memberCreateRejected As Boolean = False
            Try
                ' Bob is a plain member at this point, so CreateTeamAsync must throw
                ' AuthException. Later he gains manager and org-admin rights.
                Await auth.CreateTeamAsync(bobId, "成员不能建团队-" & suffix)
            Catch ex As AuthException
                memberCreateRejected = True
            End Try
            Check("普通成员不能新建团队", memberCreateRejected, "已拒绝")

            Dim applicantId As Long = Await InsertUserAsync("st_applicant_" & suffix, "测试-申请管理员", _adminId, False, False)
            _userIds.Add(applicantId)
            ' The approved application is expected to grant a quota of exactly one organization.
            ' CreateMyOrganizationAsync then uses it up and makes the applicant an admin.
            Await auth.ApplyForAdminAsync(applicantId, "申请管理员")
            Dim applications = Await auth.ListAdminApplicationsAsync(_adminId)
            Dim adminApplication = applications.First(Function(a) a.UserId = applicantId)
            Await auth.ReviewAdminApplicationAsync(_adminId, adminApplication.Id, True)
            Dim applicant As UserSession = Await auth.GetSessionAsync(applicantId)
            Check("普通用户可申请创建组织权限", applicant.OrgCreateQuota = 1, "已授予 1 个")
            Dim applicantOrgId As Long = Await auth.CreateMyOrganizationAsync(applicantId, "申请者组织-" & suffix)
            _orgIds.Add(applicantOrgId)
            Dim applicantAfter As UserSession = Await auth.GetSessionAsync(applicantId)
            Check("创建组织消耗数量并成为创建者", applicantAfter.OrgCreateQuota = 0 AndAlso applicantAfter.IsAdmin, "数量 0，已成为组织创建者")

            ' Bob's step makes him the current handler. From then on only he gets the team
            ' reminder, not Alice as creator.
            Dim stepResult As TaskItem = Await bobRepo.AddStepAsync(teamTaskId, "已联系客户，等待回复", "doing")
            ' "测试-乙" is Bob's display name from his InsertUserAsync call, so the handler recorded
            ' on the task is the user who added the step.
            Check("处理步骤记录处理人", stepResult.HandlerName = "测试-乙", $"{stepResult.HandlerName} / {stepResult.StatusText}")
            Check("处理步骤更新最后处理时间", stepResult.LastProcessedAt.HasValue, If(stepResult.LastProcessedAt?.ToString("yyyy-MM-dd HH:mm:ss"), "NULL"))
            Dim creatorView As TaskItem = Await aliceRepo.GetTaskAsync(teamTaskId)
            Check("创建人看到团队处理人", creatorView.HandlerName = "测试-乙", creatorView.HandlerDisplay)
            Dim steps = Await aliceRepo.GetStepsAsync(teamTaskId)
            Check("处理步骤可追溯", steps.Count = 1 AndAlso steps(0).UserName = "测试-乙", $"{steps.Count} 条，处理人 {If(steps.Count > 0, steps(0).UserName, "—")}")

            ' The team task has been due since a minute before creation with a 15-minute lead, so
            ' it is already inside its reminder window. It must be listed for Bob, the handler,
            ' and not for Alice.
            Dim bobDue = Await bobRepo.GetDueRemindersAsync(50)
            Check("当前处理人收到团队提醒", bobDue.Any(Function(t) t.Id = teamTaskId), $"命中 {bobDue.Count} 条")
            Dim aliceDue = Await aliceRepo.GetDueRemindersAsync(50)
            Check("非处理人不重复提醒", Not aliceDue.Any(Function(t) t.Id = teamTaskId), $"命中 {aliceDue.Count} 条")
            Dim bobDueTask = bobDue.First(Function(t) t.Id = teamTaskId)
            ' Marking the reminder should push NextRemindAt forward by the task's
            ' RepeatRemindMinutes of 3. The check uses 2 minutes as a margin: marked at 10:00:00,
            ' the next reminder at 10:03:00 is later than 10:02:00.
            Await bobRepo.MarkRemindedAsync(bobDueTask, "自检提醒")
            Dim due As TaskItem = Await bobRepo.GetTaskAsync(teamTaskId)
            Check("提醒按事务重复间隔顺延", due IsNot Nothing AndAlso due.NextRemindAt.HasValue AndAlso due.NextRemindAt.Value > DateTime.Now.AddMinutes(2), If(due?.NextRemindAt?.ToString("yyyy-MM-dd HH:mm:ss"), "NULL"))

            ' Alice finishing the task must set CompletedAt and take over as handler, replacing
            ' Bob.
            Dim doneTask As TaskItem = Await aliceRepo.AddStepAsync(teamTaskId, "客户确认，处理完成", "done")
            Check("完成事务", doneTask.Status = "done" AndAlso doneTask.CompletedAt.HasValue, doneTask.StatusText)
            Check("完成人自动更新", doneTask.HandlerName = "测试-甲", doneTask.HandlerDisplay)

            ' This task starts an hour overdue, so each deferral check can show its effect against
            ' a past due time.
            Dim deferTaskId As Long = Await aliceRepo.CreateTaskAsync(New TaskItem() With {
                .Title = "自检-延后处理",
                .Detail = "验证暂缓/顺延/取消",
                .Priority = 2,
                .Status = "todo",
                .Scope = "personal",
                .DueAt = DateTime.Now.AddHours(-1),
                .RemindBeforeMinutes = 15
            })
            ' With False, the deferral keeps the original DueAt, which is still in the past. The
            ' task is marked deferred, counted in the summary, and left out of both the overdue
            ' list and the reminders.
            Dim deferredTask As TaskItem = Await aliceRepo.DeferTaskAsync(deferTaskId, DateTime.Now.AddHours(2), False, "等待外部回复")
            Check("暂缓处理不改变截止", deferredTask.IsDeferred AndAlso deferredTask.DueAt.HasValue AndAlso deferredTask.DueAt.Value < DateTime.Now, deferredTask.DeferredText)
            Dim summary As TaskSummary = Await aliceRepo.GetSummaryAsync()
            Check("延后数量统计", summary.Deferred >= 1, summary.DisplayText)
            Dim overdueList = Await aliceRepo.ListTasksAsync("overdue", "", "", False, Nothing, False, False)
            Check("暂缓期间不算逾期", Not overdueList.Any(Function(t) t.Id = deferTaskId), $"逾期列表 {overdueList.Count} 条")
            Dim reminders = Await aliceRepo.GetDueRemindersAsync(50)
            Check("暂缓期间不提醒", Not reminders.Any(Function(t) t.Id = deferTaskId), $"待提醒 {reminders.Count} 条")
            ' Cancelling the deferral must put the unchanged past DueAt back into effect, so the
            ' task reappears in the overdue list.
            Dim canceledTask As TaskItem = Await aliceRepo.CancelDeferAsync(deferTaskId)
            Check("取消延后恢复逾期", Not canceledTask.IsDeferred AndAlso canceledTask.DueAt.Value < DateTime.Now, canceledTask.RemainingText)
            Dim overdueAgain = Await aliceRepo.ListTasksAsync("overdue", "", "", False, Nothing, False, False)
            Check("取消后回到逾期列表", overdueAgain.Any(Function(t) t.Id = deferTaskId), $"逾期列表 {overdueAgain.Count} 条")
            Dim newDue As DateTime = DateTime.Now.AddHours(3)
            ' With True, the deferral moves DueAt itself. The check accepts a stored value up to
            ' one minute below newDue.
            Dim rescheduled As TaskItem = Await aliceRepo.DeferTaskAsync(deferTaskId, newDue, True, "正式延期")
            Check("顺延截止时间", rescheduled.IsDeferred AndAlso rescheduled.DueAt.HasValue AndAlso rescheduled.DueAt.Value >= newDue.AddMinutes(-1), rescheduled.DeferredText)

            Dim snoozeTaskId As Long = Await aliceRepo.CreateTaskAsync(New TaskItem() With {
                .Title = "自检-稍后提醒",
                .Detail = "验证稍后提醒暂缓逾期",
                .Priority = 2,
                .Status = "todo",
                .Scope = "personal",
                .DueAt = DateTime.Now.AddHours(-1),
                .RemindBeforeMinutes = 15
            })
            ' Snoozing an overdue task for 10 minutes must mark it deferred and stop it counting
            ' as overdue, without a separate DeferTaskAsync call.
            Await aliceRepo.SnoozeAsync(New Long() {snoozeTaskId}, 10, "稍后提醒")
            Dim snoozed As TaskItem = Await aliceRepo.GetTaskAsync(snoozeTaskId)
            Check("稍后提醒暂缓逾期", snoozed.IsDeferred AndAlso Not snoozed.IsOverdue, snoozed.DeferredText)

            Dim deleteRejected As Boolean = False
            Try
                ' Bob is not the creator, so the delete must throw InvalidOperationException.
                ' teamTaskId stays live for the later admin and progress checks.
                Await bobRepo.DeleteTaskAsync(teamTaskId)
            Catch ex As InvalidOperationException
                deleteRejected = True
            End Try
            Check("非创建人不能删除", deleteRejected, "已拒绝")

            ' The admin starts with an expiry one hour ahead, so it can still create the
            ' organization, team, user and task below. The expiry is moved into the past only
            ' afterwards.
            Dim expAdminId As Long = Await auth.CreateAdminAsync(_adminId, "st_expadmin_" & suffix, "测试-过期管理员", "Test@12345", DateTime.Now.AddHours(1))
            _userIds.Add(expAdminId)
            Dim expOrgId As Long = Await auth.CreateOrganizationAsync(_adminId, "自检过期组织-" & suffix, expAdminId)
            _orgIds.Add(expOrgId)
            Dim expTeamId As Long = Await auth.CreateTeamAsync(expAdminId, "自检过期团队-" & suffix)
            _teamIds.Add(expTeamId)
            Dim expUserId As Long = Await InsertUserAsync("st_expuser_" & suffix, "测试-过期用户", expAdminId, False, False)
            Await AddMemberAsync(expTeamId, expUserId)
            Dim expUserLogin As UserSession = Await auth.LoginAsync("st_expuser_" & suffix, "Test@12345")
            Dim expUserRepo As New TaskRepository(_config, expUserLogin)
            Dim expiredTaskId As Long = Await expUserRepo.CreateTaskAsync(New TaskItem() With {
                .Title = "自检-过期团队事务",
                .Detail = "过期后只读且停止提醒",
                .Priority = 2,
                .Status = "todo",
                .Scope = "team",
                .TeamId = expTeamId,
                .DueAt = DateTime.Now.AddMinutes(-1),
                .RemindBeforeMinutes = 15
            })
            ' Expiry is set one second in the past after the task exists. Login still succeeds,
            ' but the session must be read-only, and so must the session of a user created by that
            ' admin.
            Await auth.SetAdminExpiryAsync(_adminId, expAdminId, DateTime.Now.AddSeconds(-1))
            Dim expAdminSession As UserSession = Await auth.LoginAsync("st_expadmin_" & suffix, "Test@12345")
            Check("管理员过期后会话只读", expAdminSession.IsReadOnly AndAlso expAdminSession.IsAdminExpired, expAdminSession.ReadOnlyReason)
            Dim expUserSession As UserSession = Await auth.LoginAsync("st_expuser_" & suffix, "Test@12345")
            Check("下属用户跟随只读", expUserSession.IsReadOnly, expUserSession.ReadOnlyReason)

            Dim expCreateRejected As Boolean = False
            Try
                ' An expired admin must get AuthException when creating a team.
                Await auth.CreateTeamAsync(expAdminId, "过期后不应创建-" & suffix)
            Catch ex As AuthException
                expCreateRejected = True
            End Try
            Check("过期管理员不能新建团队", expCreateRejected, "已拒绝")

            Dim expStepRejected As Boolean = False
            Dim expRepo As New TaskRepository(_config, expUserSession)
            Try
                ' The task is already due, so reminders would otherwise fire. Here both the step
                ' and the reminder are refused because the owning admin has expired.
                Await expRepo.AddStepAsync(expiredTaskId, "过期后处理", "doing")
            Catch ex As InvalidOperationException
                expStepRejected = True
            End Try
            Check("过期团队事务不能处理", expStepRejected, "已拒绝")
            Dim expReminders = Await expRepo.GetDueRemindersAsync(50)
            Check("过期团队停止提醒", Not expReminders.Any(Function(t) t.Id = expiredTaskId), $"待提醒 {expReminders.Count} 条")

            Dim recycleTaskId As Long = Await aliceRepo.CreateTaskAsync(New TaskItem() With {
                .Title = "自检-回收站",
                .Detail = "软删除与恢复",
                .Priority = 2,
                .Status = "todo",
                .Scope = "personal",
                .DueAt = DateTime.Now.AddHours(3),
                .RemindBeforeMinutes = 15
            })
            ' A deleted task must show up in ListDeletedTasksAsync while GetTaskAsync returns
            ' Nothing, which is how a soft delete is told apart from a hard one.
            Await aliceRepo.DeleteTaskAsync(recycleTaskId)
            Dim deletedList = Await aliceRepo.ListDeletedTasksAsync()
            Check("删除为软删除并进入回收站", deletedList.Any(Function(t) t.Id = recycleTaskId) AndAlso (Await aliceRepo.GetTaskAsync(recycleTaskId)) Is Nothing, $"回收站 {deletedList.Count} 条")
            Await aliceRepo.RestoreTaskAsync(recycleTaskId)
            Check("创建人可恢复删除事务", (Await aliceRepo.GetTaskAsync(recycleTaskId)) IsNot Nothing, "已恢复")
            ' The task is deleted again so the purge attempt below has something in the recycle
            ' bin to refuse.
            Await aliceRepo.DeleteTaskAsync(recycleTaskId)

            Dim purgeRejected As Boolean = False
            Try
                ' A plain user must not be able to permanently remove a task, even their own.
                Await aliceRepo.PurgeDeletedTaskAsync(recycleTaskId)
            Catch ex As InvalidOperationException
                purgeRejected = True
            End Try
            Check("普通用户不能彻底删除", purgeRejected, "已拒绝")

            Dim adminRepo As New TaskRepository(_config, adminSession)
            ' The admin restores the task straight away, because teamTaskId is used again
            ' below.
            Await adminRepo.DeleteTaskAsync(teamTaskId)
            ' The admin is neither creator nor handler of this team task, yet may soft-delete and
            ' restore it.
            Check("管理员可删除他人事务", (Await adminRepo.GetTaskAsync(teamTaskId)) Is Nothing, "已软删除")
            Await adminRepo.RestoreTaskAsync(teamTaskId)
            Check("管理员可恢复删除事务", (Await adminRepo.GetTaskAsync(teamTaskId)) IsNot Nothing, "已恢复")

            Dim oldDeletedId As Long = Await aliceRepo.CreateTaskAsync(New TaskItem() With {
                .Title = "自检-自动清理",
                .Detail = "删除超过一年",
                .Priority = 2,
                .Status = "todo",
                .Scope = "personal",
                .DueAt = DateTime.Now.AddHours(4),
                .RemindBeforeMinutes = 15
            })
            Await aliceRepo.DeleteTaskAsync(oldDeletedId)
            ' deleted_at is moved back 400 days, past one year, so PurgeExpiredDeletedAsync should
            ' remove the row. The raw COUNT(*) bypasses the repository's soft-delete filtering, so
            ' 0 means the row is gone.
            Await ExecuteAsync($"UPDATE tasks SET deleted_at = DATE_SUB(NOW(), INTERVAL 400 DAY) WHERE id = {oldDeletedId}")
            Await aliceRepo.PurgeExpiredDeletedAsync()
            Dim remaining As Object = Await ExecuteScalarAsync($"SELECT COUNT(*) FROM tasks WHERE id = {oldDeletedId}")
            Check("删除超过一年自动清理", Convert.ToInt32(remaining) = 0, "已清理")

            ' Nothing as expiry gives an admin without a time limit. Its user and assignable lists
            ' must leave out _adminId.
            Dim normAdminId As Long = Await auth.CreateAdminAsync(_adminId, "st_normadmin_" & suffix, "测试-普通管理员", "Test@12345", Nothing)
            _userIds.Add(normAdminId)
            Await auth.LoginAsync("st_normadmin_" & suffix, "Test@12345")
            Dim users = Await auth.ListUsersAsync(normAdminId)
            Check("超级管理员对其他账号隐藏", users.All(Function(u) u.Id <> _adminId), $"看到 {users.Count} 个用户")
            Dim assignable = Await auth.ListAssignableUsersAsync(normAdminId)
            Check("分配列表隐藏超级管理员", assignable.All(Function(u) u.Id <> _adminId), $"看到 {assignable.Count} 个用户")

            Dim orgId As Long = _orgId
            Dim orgTeamId As Long = Await auth.CreateTeamAsync(_adminId, "自检组织团队-" & suffix)
            _teamIds.Add(orgTeamId)
            ' Soft-deleted teams stay in ListTeamsForOrgAdminAsync with IsDeleted set, which lets
            ' the same list confirm both the delete and the restore.
            Await auth.DeleteTeamAsync(_adminId, orgTeamId)
            Dim teamsAfterDelete = Await auth.ListTeamsForOrgAdminAsync(_adminId)
            Check("团队可软删除", teamsAfterDelete.Any(Function(t) t.Id = orgTeamId AndAlso t.IsDeleted), "已删除")
            Await auth.RestoreTeamAsync(_adminId, orgTeamId)
            Dim teamsAfterRestore = Await auth.ListTeamsForOrgAdminAsync(_adminId)
            Check("团队可恢复", teamsAfterRestore.Any(Function(t) t.Id = orgTeamId AndAlso Not t.IsDeleted), "已恢复")
            ' This check passes whenever GrantTeamManagerAsync returns without throwing.
            Await auth.GrantTeamManagerAsync(_adminId, orgTeamId, bobId)
            Check("可授予团队管理权", True, "已授予")

            Dim orgCreateRejected As Boolean = False
            Try
                ' Bob has no organization quota, so being a team manager does not let him create
                ' an organization.
                Await auth.CreateMyOrganizationAsync(bobId, "普通用户组织-" & suffix)
            Catch ex As AuthException
                orgCreateRejected = True
            End Try
            Check("普通用户不能新建组织", orgCreateRejected, "已拒绝")

            Dim orgList = Await auth.ListOrganizationsAsync(_adminId)
            Dim org As OrganizationInfo = orgList.First(Function(o) o.Id = orgId)
            ' The limit is set to the current team count, so one more team is over the limit. For
            ' example, with 6 teams a limit of 6 blocks the next create, and raising it to 7 lets
            ' exactly one more through.
            Await auth.SetOrganizationTeamLimitAsync(_adminId, orgId, org.TeamCount)

            Dim limitBlocked As Boolean = False
            Try
                ' The id is recorded inside the Try so that, if the create succeeds when it should
                ' not, CleanupAsync still removes the team.
                Dim extraTeamId As Long = Await auth.CreateTeamAsync(_adminId, "超限团队-" & suffix)
                _teamIds.Add(extraTeamId)
            Catch ex As AuthException
                limitBlocked = True
            End Try
            Check("组织内团队达到上限后被阻止", limitBlocked, "已阻止")
            Await auth.SetOrganizationTeamLimitAsync(_adminId, orgId, org.TeamCount + 1)
            Dim team4Id As Long = Await auth.CreateTeamAsync(_adminId, "自检组织团队4-" & suffix)
            _teamIds.Add(team4Id)
            Check("超级管理员可调整团队上限", True, $"已调整为 {org.TeamCount + 1}")

            Dim orgsBeforeExtension = Await auth.ListOrganizationsAsync(_adminId)
            ' The result is discarded. First throws if the organization is missing, so this line
            ' only asserts that it exists before the extension request.
            orgsBeforeExtension.First(Function(o) o.Id = orgId)
            Await auth.ApplyOrganizationExtensionAsync(_adminId, orgId, 30, "测试延期", Nothing, Nothing)
            Dim extRequests = Await auth.ListExtensionRequestsAsync(_adminId)
            Dim extRequest = extRequests.First(Function(r) r.OrgId = orgId)
            ' Approving the request found by OrgId only has to leave the organization listed. The
            ' check does not compare expiry dates.
            Await auth.ReviewExtensionRequestAsync(_adminId, extRequest.Id, True)
            Dim orgsAfterExtension = Await auth.ListOrganizationsAsync(_adminId)
            Dim extendedOrg As OrganizationInfo = orgsAfterExtension.First(Function(o) o.Id = orgId)
            Check("组织延期申请事件按组织 ID 完成", extendedOrg IsNot Nothing, "已处理")
            ' Yesterday as expiry must make IsExpired true for the organization.
            Await auth.SetOrganizationExpiryAsync(_adminId, orgId, DateTime.Now.AddDays(-1))
            Dim orgsWithExpiry = Await auth.ListOrganizationsAsync(_adminId)
            Check("组织有效期可设置并判定过期", orgsWithExpiry.Any(Function(o) o.Id = orgId AndAlso o.IsExpired), "已设置")
            ' The limit is raised again so that only the expiry can refuse the next team.
            Await auth.SetOrganizationTeamLimitAsync(_adminId, orgId, 50)

            Dim expiredOrgBlocked As Boolean = False
            Try
                ' The id is added only if the create succeeds, which it should not once the
                ' organization has expired.
                _teamIds.Add(Await auth.CreateTeamAsync(_adminId, "过期组织团队-" & suffix))
            Catch ex As AuthException
                expiredOrgBlocked = True
            End Try
            Check("组织过期后不能新建团队", expiredOrgBlocked, "已阻止")

            ' Nothing means no expiry, matching the permanent organization checked at the start.
            Await auth.SetOrganizationExpiryAsync(_adminId, orgId, Nothing)
            ' A dissolved organization stays listed with IsDeleted set, which lets the restore
            ' below find it.
            Await auth.DissolveOrganizationAsync(_adminId, orgId)
            Dim dissolvedOrgs = Await auth.ListOrganizationsAsync(_adminId)
            Check("组织可解散", dissolvedOrgs.Any(Function(o) o.Id = orgId AndAlso o.IsDeleted), "已解散")

            Dim restoreRejected As Boolean = False
            Try
                ' Bob is an ordinary user here, so restoring must throw AuthException. The admin's
                ' restore right after it must succeed.
                Await auth.RestoreOrganizationAsync(bobId, orgId)
            Catch ex As AuthException
                restoreRejected = True
            End Try
            Check("组织恢复仅超级管理员", restoreRejected, "已拒绝")
            Await auth.RestoreOrganizationAsync(_adminId, orgId)
            Dim restoredOrgs = Await auth.ListOrganizationsAsync(_adminId)
            Check("组织可恢复", restoredOrgs.Any(Function(o) o.Id = orgId AndAlso Not o.IsDeleted), "已恢复")

            Dim logs = Await auth.ListOrgTeamLogsAsync(30)
            ' By now the run has changed both organizations and teams, so the log must hold
            ' entries of both target types.
            Check("组织团队操作有独立日志", logs.Any(Function(l) l.TargetType = "organization") AndAlso logs.Any(Function(l) l.TargetType = "team"), $"{logs.Count} 条")

            ' The three numbers map, as the check shows, to RepeatRemindMinutes, SnoozeMinutes and
            ' CheckIntervalSeconds, and are read back through a fresh session.
            Await auth.UpdatePreferencesAsync(aliceId, 5, 7, 15)
            Dim prefs As UserSession = Await auth.GetSessionAsync(aliceId)
            Check("提醒间隔可修改", prefs.RepeatRemindMinutes = 5 AndAlso prefs.SnoozeMinutes = 7 AndAlso prefs.CheckIntervalSeconds = 15, $"重复 {prefs.RepeatRemindMinutes} 分 / 稍后 {prefs.SnoozeMinutes} 分 / 检查 {prefs.CheckIntervalSeconds} 秒")
            Dim visibleSummary As TaskSummary = Await aliceRepo.GetSummaryAsync()
            Check("统计按可见范围", visibleSummary.Todo + visibleSummary.Doing + visibleSummary.Done >= 2, visibleSummary.DisplayText)
            ' By now the team task has been created, stepped twice, reminded, deleted and
            ' restored. The check requires only four entries.
            Dim progress = Await aliceRepo.GetProgressAsync(teamTaskId)
            Check("操作流水记录", progress.Count >= 4, $"{progress.Count} 条")

            Dim regUserId As Long = Await auth.RegisterForTestAsync("st_reg_" & suffix, "测试-注册", "Test@12345")
            _userIds.Add(regUserId)
            Dim regSession As UserSession = Await auth.LoginAsync("st_reg_" & suffix, "Test@12345")
            ' A self-registered user starts with no teams.
            Check("用户可自助注册并登录", regSession.UserId = regUserId AndAlso regSession.Teams.Count = 0, "个人用户")
            ' created_at and last_login_at are moved back two years so PurgeInactiveUsersAsync
            ' treats the account as inactive. The login afterwards must fail because the account
            ' is gone.
            Await ExecuteAsync($"UPDATE users SET created_at = DATE_SUB(NOW(), INTERVAL 2 YEAR), last_login_at = DATE_SUB(NOW(), INTERVAL 2 YEAR) WHERE id = {regUserId}")
            Dim purgedCount As Integer = Await auth.PurgeInactiveUsersAsync()
            Dim regLoginRejected As Boolean = False
            Try
                Await auth.LoginAsync("st_reg_" & suffix, "Test@12345")
            Catch ex As AuthException
                regLoginRejected = True
            End Try
            Check("一年未登录账号自动清理", purgedCount >= 1 AndAlso regLoginRejected, "已清理")

            ' Making Bob an organization admin is what lets him create the account below.
            Await auth.AddOrgAdminAsync(_adminId, _orgId, bobId)
            Dim orgAdmins = Await auth.ListOrgAdminsAsync(_orgId)
            Check("组织可增加管理员", orgAdmins.Any(Function(u) u.Id = bobId), "已增加")
            Dim teamOnlyId As Long = Await auth.CreateUserAsync(bobId, "st_teamonly_" & suffix, "测试-团队账号", "Test@12345", False)
            _userIds.Add(teamOnlyId)
            Dim teamOnly As Integer = Convert.ToInt32(Await ExecuteScalarAsync($"SELECT is_team_only FROM users WHERE id = {teamOnlyId}"))
            Check("组织管理员新建的账号仅团队事件", teamOnly = 1, "仅团队")

            ' "extension" is the functional kind passed through as given. The team only has to
            ' appear in the admin's team list.
            Dim functionalTeamId As Long = Await auth.CreateFunctionalTeamAsync(_adminId, "延期功能团队-" & suffix, "extension")
            _teamIds.Add(functionalTeamId)
            Dim allTeams = Await auth.ListTeamsForOrgAdminAsync(_adminId)
            Check("超级管理员可建立功能团队", allTeams.Any(Function(t) t.Id = functionalTeamId), "延期团队")

            Dim deleteUserId As Long = Await InsertUserAsync("st_delete_" & suffix, "测试-删除", _adminId, False, False)
            _userIds.Add(deleteUserId)
            ' The deleted user is created by _adminId, and afterwards its login must throw
            ' AuthException.
            Await auth.DeleteUserAsync(_adminId, deleteUserId)
            Dim deletedLoginRejected As Boolean = False
            Try
                Await auth.LoginAsync("st_delete_" & suffix, "Test@12345")
            Catch ex As AuthException
                deletedLoginRejected = True
            End Try
            Check("管理员可删除自己创建的用户", deletedLoginRejected, "已删除")

            ' Frequency is daily. The weekday, day-of-month and month fields are still filled with
            ' 1, and the check looks the event up only by title.
            Dim recurringEvent As New RecurringEventInfo() With {
                .UserId = aliceId,
                .Title = "每日提醒测试",
                .Content = "周期通知",
                .Frequency = "daily",
                .TimeOfDay = New TimeSpan(9, 0, 0),
                .Weekday = 1,
                .DayOfMonth = 1,
                .MonthOfYear = 1
            }
            Await auth.SaveRecurringEventAsync(recurringEvent)
            Dim recurringEvents = Await auth.ListRecurringEventsAsync(aliceId)
            Check("个人可设置周期通知", recurringEvents.Any(Function(ev) ev.Title = "每日提醒测试"), $"{recurringEvents.Count} 条")

            Dim recoverUserId As Long = Await InsertUserAsync("st_recover_" & suffix, "测试-找回", _adminId, False, False)
            _userIds.Add(recoverUserId)
            ' The token is issued before the forced recovery, so the check can confirm that
            ' recovery invalidates tokens that already existed.
            Dim oldToken As String = Await auth.CreateAutoLoginTokenAsync(recoverUserId, False)
            Await auth.ForceRecoverAccountAsync(_adminId, "st_recover_" & suffix, "NewPass@123", True)
            Dim recoveredSession As UserSession = Await auth.LoginAsync("st_recover_" & suffix, "NewPass@123")
            Dim oldPasswordRejected As Boolean = False
            Try
                Await auth.LoginAsync("st_recover_" & suffix, "Test@12345")
            Catch ex As AuthException
                oldPasswordRejected = True
            End Try
            Dim oldTokenRejected As Boolean = False
            Try
                ' A rejected token counts whether LoginWithTokenAsync returns Nothing or throws
                ' any exception.
                Dim tokenResult As UserSession = Await auth.LoginWithTokenAsync("st_recover_" & suffix, oldToken)
                oldTokenRejected = (tokenResult Is Nothing)
            Catch ex As Exception
                oldTokenRejected = True
            End Try
            Check("超级管理员可强制找回账号", recoveredSession.UserId = recoverUserId AndAlso oldPasswordRejected AndAlso oldTokenRejected, "新密码可登录，旧令牌失效")

            ' An expiry two years back must still leave the organization listed after
            ' PurgeExpiredOrganizationsAsync.
            Await auth.SetOrganizationExpiryAsync(_adminId, orgId, DateTime.Now.AddYears(-2))
            Await auth.PurgeExpiredOrganizationsAsync(_adminId)
            Dim keptOrgs = Await auth.ListOrganizationsAsync(_adminId)
            Check("过期组织保留等待后续处理", keptOrgs.Any(Function(o) o.Id = orgId), "保留")

            ' The system organization is recorded for cleanup. First throws if no organization has
            ' IsSystem set, which ends the run.
            Await auth.EnsureSystemSetupAsync(_adminId)
            Dim systemOrgs = Await auth.ListOrganizationsAsync(_adminId)
            Dim systemOrg As OrganizationInfo = systemOrgs.First(Function(o) o.IsSystem)
            _orgIds.Add(systemOrg.Id)
            Check("超级管理员默认建立系统管理组织", Not systemOrg.ExpiresAt.HasValue, "永久有效")
            Dim systemTeams = Await auth.ListTeamsForOrgAdminAsync(_adminId)
            ' The system organization must own at least two of the teams the admin can list.
            Check("系统管理组织包含功能团队", systemTeams.Where(Function(t) t.OrgId = systemOrg.Id).Count() >= 2, "延期/审批")

            ' This counts the TestSuper test account directly in the database and expects exactly
            ' one row.
            Dim testSuper As Integer = Convert.ToInt32(Await ExecuteScalarAsync("SELECT COUNT(*) FROM users WHERE username = 'TestSuper' AND is_test_account = 1"))
            Check("默认测试超级管理员存在", testSuper = 1, "TestSuper")

            ' Deleting the first task last means every earlier step could still use it.
            Await aliceRepo.DeleteTaskAsync(personalTaskId)
            Check("删除个人事务", (Await aliceRepo.GetTaskAsync(personalTaskId)) Is Nothing, "查询应为空")
        Catch ex As Exception
            ' An unexpected exception counts as one failure and skips every check after it. Both
            ' the message and the full exception text go to the log.
            _fail += 1
            Say($"[FAIL] 自检异常：{ex.GetType().Name}: {ex.Message}")
            Say(ex.ToString())
        End Try

        ' Cleanup runs after both success and failure, removing what the recorded id lists and
        ' fields point to.
        Await CleanupAsync()
        Say("")
        Say($"自检完成：通过 {_pass} 项，失败 {_fail} 项")
        Say($"日志文件：{_logPath}")
        Try
            ' The logs folder is created before writing. Any error while writing the file is
            ' swallowed, so it never changes the returned result.
            Directory.CreateDirectory(Path.Combine(AppContext.BaseDirectory, "logs"))
            File.WriteAllText(_logPath, _lines.ToString(), Encoding.UTF8)
        Catch ex As Exception
        End Try
        Return If(_fail <> 0, 1, 0)
    End Function

End Class
