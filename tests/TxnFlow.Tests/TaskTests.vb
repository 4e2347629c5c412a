''' <summary>The task jobs of the main window and its reminder timer, through TaskRepository and TransferService.</summary>
Public Class TaskTests

    ''' <summary>Two members of one team (the first its manager when asked) and an outsider, with fresh sessions.</summary>
    Private Shared Async Function TeamOfTwoAsync(Optional firstManages As Boolean = False) As Task(Of (Alice As UserSession, Bob As UserSession, Carol As UserSession, TeamId As Long, Admin As UserSession))
        Dim alice = Await TestData.NewUserAsync()
        Dim bob = Await TestData.NewUserAsync()
        Dim carol = Await TestData.NewUserAsync()
        Dim team = Await TestData.NewTeamAsync(alice, bob)
        ' The grant has to be made by the team's admin, and it happens before the sessions are
        ' read again.
        If firstManages Then Await TestData.Auth.GrantTeamManagerAsync(team.Admin.UserId, team.TeamId, alice.UserId)
        ' Alice and Bob get fresh sessions that include the team and Alice's manager role. Carol
        ' keeps her original session and stays outside the team.
        Return (Await TestData.Auth.GetSessionAsync(alice.UserId), Await TestData.Auth.GetSessionAsync(bob.UserId), carol, team.TeamId, team.Admin)
    End Function

    <Fact>
    Public Async Function TeamTasksAreSeenByTheTeamAndPersonalOnesByTheOwner() As Task
        Dim t = Await TeamOfTwoAsync()
        Dim aliceRepo = TestData.RepoFor(t.Alice)
        Dim teamTask = Await aliceRepo.CreateTaskAsync(New TaskItem With {.Title = "团队事务", .Scope = "team", .TeamId = t.TeamId})
        Dim ownTask = Await aliceRepo.CreateTaskAsync(New TaskItem With {.Title = "个人事务"})
        Assert.NotNull(Await TestData.RepoFor(t.Bob).GetTaskAsync(teamTask))
        ' A personal task is visible only to its owner, even to a teammate.
        Assert.Null(Await TestData.RepoFor(t.Bob).GetTaskAsync(ownTask))
        Assert.Null(Await TestData.RepoFor(t.Carol).GetTaskAsync(teamTask))
        ' Creating a task in a team you do not belong to is refused.
        Await Assert.ThrowsAsync(Of InvalidOperationException)(
            Function() TestData.RepoFor(t.Carol).CreateTaskAsync(New TaskItem With {.Title = "越权", .Scope = "team", .TeamId = t.TeamId}))
    End Function

    <Fact>
    Public Async Function OthersMayEditATeamTaskButNotMoveItsScope() As Task
        Dim t = Await TeamOfTwoAsync()
        Dim id = Await TestData.RepoFor(t.Alice).CreateTaskAsync(New TaskItem With {.Title = "旧标题", .Scope = "team", .TeamId = t.TeamId, .DueAt = DateTime.Now.AddDays(2)})
        Dim bobRepo = TestData.RepoFor(t.Bob)
        Dim task = Await bobRepo.GetTaskAsync(id)
        task.Title = "新标题"
        task.DueAt = DateTime.Now.AddDays(3)
        ' The second argument to UpdateTaskAsync is True here and False in the call that is
        ' refused below.
        Await bobRepo.UpdateTaskAsync(task, True)
        Dim saved = Await bobRepo.GetTaskAsync(id)
        Assert.Equal("新标题", saved.Title)
        ' Changing DueAt recalculates NextRemindAt as DueAt minus RemindBeforeMinutes.
        Assert.Equal(saved.DueAt.Value.AddMinutes(-saved.RemindBeforeMinutes), saved.NextRemindAt.Value)
        saved.Scope = "personal"
        ' A teammate may edit the content of a team task but may not move it to personal scope.
        Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() bobRepo.UpdateTaskAsync(saved, False))
    End Function

    <Fact>
    Public Async Function StepsMoveInOrderUnlessTheTeamIsManagedByTheStepper() As Task
        Dim t = Await TeamOfTwoAsync(firstManages:=True)
        Dim bobRepo = TestData.RepoFor(t.Bob)
        Dim id = Await bobRepo.CreateTaskAsync(New TaskItem With {.Title = "按序推进", .Scope = "team", .TeamId = t.TeamId})
        Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() bobRepo.AddStepAsync(id, "直接完成", "done"))
        Assert.Equal("doing", (Await bobRepo.AddStepAsync(id, "开始", "doing")).Status)
        Dim done = Await bobRepo.AddStepAsync(id, "完成", "done")
        ' Finishing the task makes the stepper its handler.
        Assert.Equal(("done", t.Bob.UserId), (done.Status, done.HandlerId.Value))
        Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() bobRepo.AddStepAsync(id, "回退", "todo"))
        ' The team's manager may skip a stage.
        Dim other = Await bobRepo.CreateTaskAsync(New TaskItem With {.Title = "跳过", .Scope = "team", .TeamId = t.TeamId})
        ' Alice manages the team, so she may jump a new task straight to done.
        Await TestData.RepoFor(t.Alice).AddStepAsync(other, "管理者直接完成", "done")

        Dim steps = Await bobRepo.GetStepsAsync(id)
        Assert.Equal({"todo>doing", "doing>done"}, steps.Select(Function(s) s.StatusBefore & ">" & s.StatusAfter).Reverse())
        Dim entries = Await bobRepo.GetProgressAsync(id)
        Assert.Contains(entries, Function(p) p.Action = "create")
        ' There are at least three progress entries: the create entry plus one for each of the two
        ' steps.
        Assert.True(entries.Count >= 3)
    End Function

    <Fact>
    Public Async Function DeferMovesTheDueTimeUntilCancelledAndNotForDoneTasks() As Task
        Dim user = Await TestData.NewUserAsync()
        Dim repo = TestData.RepoFor(user)
        Dim due = DateTime.Now.AddHours(-1)
        Dim id = Await repo.CreateTaskAsync(New TaskItem With {.Title = "要延后", .DueAt = due})
        ' The task was due an hour ago, so it counts as overdue before the deferral.
        Assert.Equal(1, (Await repo.GetSummaryAsync()).Overdue)
        Dim deferred = Await repo.DeferTaskAsync(id, DateTime.Now.AddDays(1), True, "等材料")
        Assert.True(deferred.IsDeferred)
        Assert.True(deferred.DueAt.Value > DateTime.Now)
        ' Deferring to tomorrow moves the task from Overdue to Deferred, giving 0 and 1.
        Assert.Equal((0, 1), ((Await repo.GetSummaryAsync()).Overdue, (Await repo.GetSummaryAsync()).Deferred))
        Assert.False((Await repo.CancelDeferAsync(id)).IsDeferred)
        ' Deferring to a time already past is rejected as a bad argument, not as a refused
        ' operation.
        Await Assert.ThrowsAsync(Of ArgumentException)(Function() repo.DeferTaskAsync(id, DateTime.Now.AddMinutes(-1), False, ""))
        Dim doneId = Await repo.CreateTaskAsync(New TaskItem With {.Title = "已完成", .Status = "done"})
        ' A task that is already done cannot be deferred.
        Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() repo.DeferTaskAsync(doneId, DateTime.Now.AddDays(1), True, ""))
    End Function

    <Fact>
    Public Async Function TransferGoesOnlyFromTheManagerToAMemberOfTheSameTeam() As Task
        Dim t = Await TeamOfTwoAsync(firstManages:=True)
        Dim id = Await TestData.RepoFor(t.Alice).CreateTaskAsync(New TaskItem With {.Title = "移交我", .Scope = "team", .TeamId = t.TeamId})
        Dim transfer As New TransferService()
        ' Bob is not the manager, so he cannot hand over the task, not even to himself.
        Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() transfer.TransferTaskAsync(t.Bob.UserId, id, t.Bob.UserId, "", "", ""))
        ' Carol is outside the team, so a handover to her is refused even from the manager.
        Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() transfer.TransferTaskAsync(t.Alice.UserId, id, t.Carol.UserId, "", "", ""))
        Await transfer.TransferTaskAsync(t.Alice.UserId, id, t.Bob.UserId, "", "", "手动移交")
        Assert.Equal(t.Bob.UserId, (Await TestData.RepoFor(t.Bob).GetTaskAsync(id)).HandlerId.Value)
        Dim own = Await TestData.RepoFor(t.Alice).CreateTaskAsync(New TaskItem With {.Title = "个人"})
        ' A personal task cannot be handed over.
        Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() transfer.TransferTaskAsync(t.Alice.UserId, own, t.Bob.UserId, "", "", ""))
    End Function

    <Fact>
    Public Async Function RoleTaskWithoutATeamIsRefusedWithAMessage() As Task
        Dim org = Await TestData.NewOrganizationAsync()
        Dim member = Await TestData.NewUserAsync()
        Dim roleId = Await TestData.Auth.CreateOrgRoleAsync(org.Admin.UserId, org.OrgId, TestData.Unique("角色"))
        Await TestData.Auth.AddOrgRoleMemberAsync(org.Admin.UserId, roleId, member.UserId)
        Dim id = Await TestData.RepoFor(member).CreateTaskAsync(New TaskItem With {.Title = "角色事务"})
        ' The scope is switched to role directly in SQL, because the repository call created a
        ' personal task.
        Await TestData.ScalarAsync("UPDATE tasks SET scope = 'role', role_id = @p0 WHERE id = @p1", roleId, id)
        Dim ex = Await Assert.ThrowsAsync(Of InvalidOperationException)(
            Function() New TransferService().TransferTaskAsync(member.UserId, id, org.Admin.UserId, "", "", ""))
        ' A task without a team is refused with this exact message.
        Assert.Equal("事件不属于团队，不能移交。", ex.Message)
    End Function

    <Fact>
    Public Async Function DeletedTasksAreRestoredByTheOwnerAndPurgedBySuperAdmins() As Task
        Dim t = Await TeamOfTwoAsync()
        Dim aliceRepo = TestData.RepoFor(t.Alice)
        Dim id = Await aliceRepo.CreateTaskAsync(New TaskItem With {.Title = "删了再恢复", .Scope = "team", .TeamId = t.TeamId})
        ' Bob may not delete Alice's team task.
        Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() TestData.RepoFor(t.Bob).DeleteTaskAsync(id))
        Await aliceRepo.DeleteTaskAsync(id)
        ' A deleted task disappears from GetTaskAsync but is still listed among deleted tasks
        ' until it is restored.
        Assert.Null(Await aliceRepo.GetTaskAsync(id))
        Assert.Contains(Await aliceRepo.ListDeletedTasksAsync(), Function(x) x.Id = id)
        Await aliceRepo.RestoreTaskAsync(id)
        Assert.NotNull(Await aliceRepo.GetTaskAsync(id))

        Await aliceRepo.DeleteTaskAsync(id)
        ' The owner may restore but not purge. Purging is left to the super admin.
        Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() aliceRepo.PurgeDeletedTaskAsync(id))
        Await TestData.RepoFor(Await TestData.SuperAsync()).PurgeDeletedTaskAsync(id)
        Assert.Null(Await TestData.ScalarAsync("SELECT id FROM tasks WHERE id = @p0", id))
        ' The purge takes the task's steps and progress with it.
        Assert.Null(Await TestData.ScalarAsync("SELECT task_id FROM task_progress WHERE task_id = @p0 UNION SELECT task_id FROM task_steps WHERE task_id = @p0", id))

        Dim old = Await aliceRepo.CreateTaskAsync(New TaskItem With {.Title = "一年前删除"})
        Await aliceRepo.DeleteTaskAsync(old)
        ' The deletion is backdated two years so that it falls outside the period purging keeps.
        Await TestData.ScalarAsync("UPDATE tasks SET deleted_at = DATE_SUB(NOW(), INTERVAL 2 YEAR) WHERE id = @p0", old)
        ' The count is checked with ≥1 because deleted tasks left by other tests may also be
        ' purged.
        Assert.True(Await aliceRepo.PurgeExpiredDeletedAsync() >= 1)
        Assert.Null(Await TestData.ScalarAsync("SELECT id FROM tasks WHERE id = @p0", old))
        Assert.Null(Await TestData.ScalarAsync("SELECT task_id FROM task_progress WHERE task_id = @p0", old))
    End Function

    <Fact>
    Public Async Function TasksDoneMoreThanTwoMonthsAgoAreListedApart() As Task
        Dim user = Await TestData.NewUserAsync()
        Dim repo = TestData.RepoFor(user)
        Dim id = Await repo.CreateTaskAsync(New TaskItem With {.Title = "早已完成", .Status = "done"})
        ' Backdating completed_at by three months puts the task past the two-month cut-off.
        Await TestData.ScalarAsync("UPDATE tasks SET completed_at = DATE_SUB(NOW(), INTERVAL 3 MONTH) WHERE id = @p0", id)
        Assert.Empty(Await repo.ListTasksAsync("", "", ""))
        Assert.Single(Await repo.ListTasksAsync("", "", "", includeOldDone:=True))
        ' With onlyOldDone the list gives exactly that one old done task.
        Assert.Equal(id, Assert.Single(Await repo.ListTasksAsync("done", "", "", False, Nothing, False, onlyOldDone:=True)).Id)
    End Function

    <Fact>
    Public Async Function DueReminderIsRaisedOnceThenSnoozed() As Task
        Dim user = Await TestData.NewUserAsync()
        Dim repo = TestData.RepoFor(user)
        ' A task due a minute ago with RepeatRemindMinutes 30 is due for a reminder at once.
        Dim id = Await repo.CreateTaskAsync(New TaskItem With {.Title = "马上到期", .DueAt = DateTime.Now.AddMinutes(-1), .RepeatRemindMinutes = 30})
        Dim due = Assert.Single(Await repo.GetDueRemindersAsync(10))
        Await repo.MarkRemindedAsync(due, "弹窗提醒")
        Assert.Empty(Await repo.GetDueRemindersAsync(10))
        ' Marking the reminder moves NextRemindAt about 30 minutes ahead, between 29 and 31.
        Assert.InRange((Await repo.GetTaskAsync(id)).NextRemindAt.Value, DateTime.Now.AddMinutes(29), DateTime.Now.AddMinutes(31))

        ' Resetting next_remind_at to now makes the reminder due again, so the test can snooze it.
        Await TestData.ScalarAsync("UPDATE tasks SET next_remind_at = NOW() WHERE id = @p0", id)
        Assert.Single(Await repo.GetDueRemindersAsync(10))
        Await repo.SnoozeAsync({id}, 10, "稍后")
        Assert.Empty(Await repo.GetDueRemindersAsync(10))
        ' Snoozing clears the task from the due reminders and marks it as deferred.
        Assert.True((Await repo.GetTaskAsync(id)).IsDeferred)
    End Function
End Class
