''' <summary>Workflows: defining them (job 80), starting one with a new task (18) or alone, and working a run (81).</summary>
Public Class WorkflowTests

    ''' <summary>
    ''' Each call builds a fresh repository on the shared test configuration, so a test switches
    ''' user just by passing another session.
    ''' </summary>
    Private Shared Function Wf(session As UserSession) As WorkflowRepository
        Return New WorkflowRepository(TestData.Config, session)
    End Function

    ''' <summary>Step 1 is filler's (may add rows), step 2 reviewer's (may review and print).</summary>
    Private Shared Function Steps(filler As Long, reviewer As Long) As List(Of WorkflowStepDraft)
        ' The order of this list becomes the step order, with the filler on step 1 and the
        ' reviewer on step 2; the tests below rely on step 1 being able to add rows but not review
        ' or print, and on step 2 being the opposite.
        Return New List(Of WorkflowStepDraft) From {
            New WorkflowStepDraft With {.Name = "填写", .UserIds = New List(Of Long) From {filler}, .CanCreateTable = True},
            New WorkflowStepDraft With {.Name = "审核", .UserIds = New List(Of Long) From {reviewer}, .CanReviewTable = True, .CanPrint = True}}
    End Function

    ''' <summary>A new organisation whose team has members A and B, and its two-step workflow defined by the administrator.</summary>
    Private Shared Async Function TwoStepAsync() As Task(Of (Admin As WorkflowRepository, A As UserSession, B As UserSession, OrgId As Long, TeamId As Long, WorkflowId As Long))
        Dim a = Await TestData.NewUserAsync()
        Dim b = Await TestData.NewUserAsync()
        Dim t = Await TestData.NewTeamAsync(a, b)
        ' The team result carries no organisation id, so it is read back from the teams table to
        ' scope the workflow and the later listings.
        Dim orgId = Convert.ToInt64(Await TestData.ScalarAsync("SELECT org_id FROM teams WHERE id=@p0", t.TeamId))
        Dim admin = Wf(t.Admin)
        ' Only the team's administrator session can define workflows, so the repository used from
        ' here on runs as that administrator.
        Dim wfId = Await admin.CreateWorkflowAsync(orgId, "报销", "", Steps(a.UserId, b.UserId))
        ' A and B come back as sessions fetched after the team exists, not as the values
        ' NewUserAsync returned.
        Return (admin, Await TestData.Auth.GetSessionAsync(a.UserId), Await TestData.Auth.GetSessionAsync(b.UserId), orgId, t.TeamId, wfId)
    End Function

    Private Shared Async Function TeamTaskAsync(w As (Admin As WorkflowRepository, A As UserSession, B As UserSession, OrgId As Long, TeamId As Long, WorkflowId As Long)) As Task(Of Long)
        ' The task is scoped to the team and created by A, so A's task repository can later read
        ' its status and progress.
        Return Await TestData.RepoFor(w.A).CreateTaskAsync(New TaskItem With {.Title = "差旅", .Scope = "team", .TeamId = w.TeamId})
    End Function

    <Fact>
    Public Async Function OrganisationAdminDefinesChangesAndDeletesWorkflowsOthersCannot() As Task
        Dim w = Await TwoStepAsync()
        Dim listed = Assert.Single(Await w.Admin.ListWorkflowsAsync(w.OrgId))
        ' The workflow belongs to its organisation's default team, the one its runs are listed under.
        Assert.Equal((w.WorkflowId, "默认团队-" & w.OrgId, 2), (listed.Id, listed.TeamName, listed.StepCount))
        Dim saved = Await w.Admin.GetWorkflowStepsAsync(w.WorkflowId)
        ' Single fails if a step has more or fewer than one assignee, so this checks both the
        ' operators and their order.
        Assert.Equal({w.A.UserId, w.B.UserId}, saved.Select(Function(s) s.AssigneeIds.Single()))
        ' Each tuple holds the add-rows, review and print flags, read in step order.
        Assert.Equal({(True, False, False), (False, True, True)}, saved.Select(Function(s) (s.CanCreateTable, s.CanReviewTable, s.CanPrint)))

        ' A member may neither define nor change; a step with nobody on it saves nothing; another
        ' organisation's administrator may neither change nor delete.
        Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() Wf(w.A).CreateWorkflowAsync(w.OrgId, "成员的", "", Steps(w.A.UserId, w.B.UserId)))
        Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() Wf(w.A).UpdateWorkflowAsync(w.WorkflowId, "成员改", "", Steps(w.A.UserId, w.B.UserId)))
        Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() w.Admin.CreateWorkflowAsync(w.OrgId, "无人", "", New List(Of WorkflowStepDraft) From {New WorkflowStepDraft With {.Name = "空"}}))
        ' Other is the administrator of a separate, newly created team and is used as an outsider
        ' to this organisation.
        Dim other = Wf((Await TestData.NewTeamAsync()).Admin)
        Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() other.UpdateWorkflowAsync(w.WorkflowId, "别家改", "", Steps(w.A.UserId, w.B.UserId)))
        Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() other.DeleteWorkflowAsync(w.WorkflowId))

        ' Swapping the arguments and keeping only the first draft leaves one step that B operates
        ' and that may add rows.
        Await w.Admin.UpdateWorkflowAsync(w.WorkflowId, "报销二", "", Steps(w.B.UserId, w.A.UserId).Take(1).ToList())
        listed = Assert.Single(Await w.Admin.ListWorkflowsAsync(w.OrgId))
        Assert.Equal(("报销二", 1), (listed.Name, listed.StepCount))
        ' With a single step, B is the operator of the first step and may start and fill the run;
        ' completing that step finishes it.
        Dim run = Await Wf(w.B).CreateInstanceAsync(w.WorkflowId, "收尾")
        Await Wf(w.B).AddTableRowAsync(run, New Dictionary(Of String, String) From {{"项目", "纸"}})
        Await Wf(w.B).CompleteStepAsync(run)
        Await w.Admin.DeleteWorkflowAsync(w.WorkflowId)
        Assert.Empty(Await w.Admin.ListWorkflowsAsync(w.OrgId))
        ' The delete takes the steps, their operators, the finished run, its rows and its log with it.
        Assert.Equal(0L, Convert.ToInt64(Await TestData.ScalarAsync(
            "SELECT (SELECT COUNT(*) FROM workflow_steps WHERE workflow_id = @p0) + (SELECT COUNT(*) FROM workflow_step_users WHERE user_id = @p1) + " &
            "(SELECT COUNT(*) FROM workflow_instances WHERE id = @p2) + (SELECT COUNT(*) FROM workflow_table_rows WHERE instance_id = @p2) + " &
            "(SELECT COUNT(*) FROM workflow_logs WHERE instance_id = @p2)", w.WorkflowId, w.B.UserId, run)))
    End Function

    <Fact>
    Public Async Function TheRunningStepGetsTheVariablesItsDesignerSaved() As Task
        Dim w = Await TwoStepAsync()
        Dim drafts = Steps(w.A.UserId, w.B.UserId)
        drafts(0).AffectedVariables = New List(Of String) From {"物品", "数量"}
        ' Only step 1 gets affected variables, and the update also stores a table template built
        ' from three column names.
        Await w.Admin.UpdateWorkflowAsync(w.WorkflowId, "领用", TableTemplateInfo.Parse("物品,数量,备注").ToJson(), drafts)
        Dim run = Await Wf(w.A).CreateInstanceAsync(w.WorkflowId, "领用")
        ' A new run starts on step 1, so its current step reports the variables saved on step 1's
        ' draft.
        Assert.Equal({"物品", "数量"}, (Await Wf(w.A).GetCurrentStepInfoAsync(run)).AffectedVariables)
    End Function

    <Fact>
    Public Async Function TemplateSavedByTheAdminIsListedForItsOrganisation() As Task
        Dim w = Await TwoStepAsync()
        Dim definition = TableTemplateInfo.Parse("品名,金额").ToJson()
        Dim id = Await w.Admin.SaveTableTemplateAsync(w.OrgId, "报销单", definition)
        ' A plain member may list the organisation's templates, and the stored definition comes
        ' back unchanged.
        Dim listed = Assert.Single(Await Wf(w.A).ListTableTemplatesAsync(w.OrgId))
        Assert.Equal((id, "报销单", definition), (listed.Id, listed.Name, listed.Definition))
        ' Saving a template is reserved for the administrator, as with defining workflows.
        Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() Wf(w.A).SaveTableTemplateAsync(w.OrgId, "成员的", definition))
    End Function

    <Fact>
    Public Async Function RunsStartedWithATaskAndAloneAreBothListedInTheOrganisationOnly() As Task
        Dim w = Await TwoStepAsync()
        Dim withTask = Await Wf(w.A).CreateInstanceForTaskAsync(w.WorkflowId, Await TeamTaskAsync(w), "差旅")
        Dim alone = Await Wf(w.A).CreateInstanceAsync(w.WorkflowId, "办公用品")
        Dim runs = Await Wf(w.B).ListInstancesAsync()
        ' The run started alone was created second but is listed first, so listings put the newest
        ' run first.
        Assert.Equal({alone, withTask}, runs.Select(Function(r) r.Id))
        ' Both runs are still on step 1, whether or not they were started with a task.
        Assert.All(runs, Sub(r) Assert.Equal(("报销", "默认团队-" & w.OrgId, "进行中", "填写"), (r.WorkflowName, r.TeamName, r.StatusText, r.CurrentStepName)))

        Dim outsider = Wf((Await TestData.NewTeamAsync()).Admin)
        ' Runs are listed by organisation, so another organisation's administrator sees none of
        ' them.
        Assert.Empty(Await outsider.ListInstancesAsync())
        Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() outsider.CreateInstanceAsync(w.WorkflowId, "外人"))
    End Function

    <Fact>
    Public Async Function RowsAreAddedAndReviewedOnlyAsTheCurrentStepAllows() As Task
        Dim w = Await TwoStepAsync()
        Dim run = Await Wf(w.A).CreateInstanceAsync(w.WorkflowId, "采购")
        Dim data As New Dictionary(Of String, String) From {{"项目", "纸"}, {"数量", "3"}}
        Await Wf(w.A).AddTableRowAsync(run, data)
        ' B is not the operator of step 1, so B may not add rows yet.
        Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() Wf(w.B).AddTableRowAsync(run, data))
        Dim row = Assert.Single(Await Wf(w.B).GetTableRowsAsync(run))
        ' A new row starts as "pending" and records its creator's display name.
        Assert.Equal(("纸", "pending", w.A.DisplayName), (row.Data("项目"), row.Status, row.CreatedByName))
        ' Step 1 may add rows but not review them, so even its operator is refused.
        Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() Wf(w.A).ReviewTableRowAsync(run, row.Id, True))

        Await Wf(w.A).CompleteStepAsync(run)
        ' Step 2 has no add-rows permission, so once the run moves on nobody may add rows.
        Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() Wf(w.B).AddTableRowAsync(run, data))
        Await Wf(w.B).ReviewTableRowAsync(run, row.Id, True)
        ' A row that has already been reviewed cannot be reviewed again, even with the opposite
        ' verdict, so the first approval stands.
        Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() Wf(w.B).ReviewTableRowAsync(run, row.Id, False))
        row = Assert.Single(Await Wf(w.A).GetTableRowsAsync(run))
        Assert.Equal(("approved", w.B.DisplayName), (row.Status, row.ReviewedByName))
    End Function

    <Fact>
    Public Async Function CompletingAStepMovesTheRunOnAndTheLastClosesItWithItsTask() As Task
        Dim w = Await TwoStepAsync()
        Dim taskId = Await TeamTaskAsync(w)
        Dim run = Await Wf(w.A).CreateInstanceForTaskAsync(w.WorkflowId, taskId, "差旅")
        ' False means the run moved on to another step; True is returned only when the last step
        ' closes the run.
        Assert.False(Await Wf(w.A).CompleteStepAsync(run))
        Dim listed = Assert.Single(Await Wf(w.A).ListInstancesAsync())
        Assert.Equal((2, "审核"), (listed.CurrentStepOrder, listed.CurrentStepName))
        ' After step 1 is completed, A is no longer the current operator and cannot complete step
        ' 2.
        Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() Wf(w.A).CompleteStepAsync(run))

        Assert.True(Await Wf(w.B).CompleteStepAsync(run))
        listed = Assert.Single(Await Wf(w.A).ListInstancesAsync())
        Assert.Equal(("已完成", True), (listed.StatusText, listed.CompletedAt.HasValue))
        ' Closing the run through its last step also marks the linked task "done".
        Assert.Equal("done", (Await TestData.RepoFor(w.A).GetTaskAsync(taskId)).Status)
        ' A finished run has no current step left to complete.
        Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() Wf(w.B).CompleteStepAsync(run))
    End Function

    <Fact>
    Public Async Function TheLogListsNotesAndCompletedStepsAndTheTaskGetsThemToo() As Task
        Dim w = Await TwoStepAsync()
        Dim taskId = Await TeamTaskAsync(w)
        Dim run = Await Wf(w.A).CreateInstanceForTaskAsync(w.WorkflowId, taskId, "差旅")
        Await Wf(w.A).AddLogAsync(run, "已交发票")
        Await Wf(w.A).CompleteStepAsync(run)
        Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() Wf(w.A).AddLogAsync(run, "越过"))
        Await Wf(w.B).CompleteStepAsync(run)

        Dim log = Await Wf(w.B).ListLogsAsync(run)
        ' The log lists entries oldest first; a completed step is logged with its action text
        ' repeated as the note.
        Assert.Equal({("填写", w.A.DisplayName, "操作记录", "已交发票"), ("填写", w.A.DisplayName, "完成步骤", "完成步骤"), ("审核", w.B.DisplayName, "完成步骤", "完成步骤")},
                     log.Select(Function(l) (l.StepName, l.UserName, l.ActionText, l.Note)))
        Dim progress = Await TestData.RepoFor(w.A).GetProgressAsync(taskId)
        ' The task's progress entries tagged "workflow" come back newest first, so review
        ' completion precedes fill completion and the note.
        Assert.Equal({"完成流程步骤：审核", "完成流程步骤：填写", "流程操作：已交发票"}, progress.Where(Function(p) p.Action = "workflow").Select(Function(p) p.Note))
    End Function

    <Fact>
    Public Async Function PrintingIsAllowedOnlyToTheOperatorOfAStepThatMayPrint() As Task
        Dim w = Await TwoStepAsync()
        Dim run = Await Wf(w.A).CreateInstanceAsync(w.WorkflowId, "打印")
        ' A operates step 1, which may not print, so the answer is False rather than an exception.
        Assert.False(Await Wf(w.A).GetPrintPermissionAsync(run))
        ' B operates no current step yet, so asking at all throws instead of returning False.
        Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() Wf(w.B).GetPrintPermissionAsync(run))
        Await Wf(w.A).CompleteStepAsync(run)
        ' Once the run reaches step 2, which may print, its operator B is allowed.
        Assert.True(Await Wf(w.B).GetPrintPermissionAsync(run))
    End Function

End Class
