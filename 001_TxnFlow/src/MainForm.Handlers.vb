Imports System.Net.Http
Imports System.Text.Json
Imports System.Threading

Partial Public Class MainForm

    Private _showWait As RegisteredWaitHandle

#Region "托盘、状态栏与计时器"

    ''' <summary>
    ''' Exit sets _reallyExit before Close, so OnFormClosing skips the hide-to-tray branch and
    ''' really shuts down. Double-clicking the icon and the first menu item both restore the window
    ''' through ShowFromTray.
    ''' </summary>
    Private Sub InitializeTray()
        _trayMenu = New ContextMenuStrip With {.Font = UiTheme.BaseFont}
        _trayMenu.Items.Add("显示主窗口", Nothing, Sub() ShowFromTray())
        ' CheckOnClick flips Checked before Click fires, so AutoStartClicked reads the state the
        ' user just asked for. The initial tick comes from AutoStart.IsEnabled, not from the
        ' config.
        _autoStartItem = New ToolStripMenuItem("开机自动启动") With {.CheckOnClick = True, .Checked = AutoStart.IsEnabled()}
        AddHandler _autoStartItem.Click, AddressOf AutoStartClicked
        _trayMenu.Items.Add(_autoStartItem)
        _trayMenu.Items.Add(New ToolStripSeparator())
        _trayMenu.Items.Add("退出", Nothing, Sub()
                                               _reallyExit = True
                                               Close()
                                           End Sub)
        _tray = New NotifyIcon With {.Icon = UiTheme.LoadAppIcon(), .Text = "TxnFlow", .ContextMenuStrip = _trayMenu, .Visible = True}
        AddHandler _tray.DoubleClick, Sub() ShowFromTray()
    End Sub

    ''' <summary>
    ''' Applies the already toggled Checked value. If that throws, the tick is read again from
    ''' AutoStart.IsEnabled, so the menu never shows a state that was not applied.
    ''' </summary>
    Private Sub AutoStartClicked(sender As Object, e As EventArgs)
        Try
            AutoStart.SetEnabled(_autoStartItem.Checked)
        Catch ex As Exception
            _autoStartItem.Checked = AutoStart.IsEnabled()
            MessageBox.Show(Me, "设置开机启动失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' The reminder interval is CheckIntervalSeconds in milliseconds with a 10-second floor: 5
    ''' gives 10000 ms and 30 gives 30000 ms. SettingsClicked recomputes it the same way. Neither
    ''' timer starts here; MainForm_Shown starts both.
    ''' </summary>
    Private Sub InitializeTimer()
        _timer = New System.Windows.Forms.Timer With {.Interval = Math.Max(10, _session.CheckIntervalSeconds) * 1000}
        AddHandler _timer.Tick, AddressOf ReminderTick
        _wallpaperTimer = New System.Windows.Forms.Timer With {.Interval = 60 * 1000}
        AddHandler _wallpaperTimer.Tick, AddressOf WallpaperTick
    End Sub

    ''' <summary>
    ''' The reminder label has Spring set, so it takes the leftover width and pushes the identity
    ''' and user labels to the right edge. The server label keeps its connecting text until
    ''' MainForm_Shown replaces it.
    ''' </summary>
    Private Function BuildStatusBar() As Control
        Dim bar As New StatusStrip With {.Dock = DockStyle.Fill, .SizingGrip = False, .BackColor = Color.White, .Font = UiTheme.SmallFont}
        _dbLabel = New ToolStripStatusLabel("服务器：连接中…") With {.ForeColor = UiTheme.TextMuted}
        _summaryLabel = New ToolStripStatusLabel()
        _reminderLabel = New ToolStripStatusLabel() With {.Spring = True, .TextAlign = ContentAlignment.MiddleLeft, .ForeColor = UiTheme.TextMuted}
        _identityLabel = New ToolStripLabel() With {.ForeColor = UiTheme.AccentDark}
        _userLabel = New ToolStripStatusLabel()
        bar.Items.AddRange(New ToolStripItem() {_dbLabel, New ToolStripSeparator(), _summaryLabel, New ToolStripSeparator(), _reminderLabel, _identityLabel, _userLabel})
        Return bar
    End Function

    ''' <summary>
    ''' The first role that holds wins, in the order super admin, admin, team account, normal user.
    ''' A super admin who is also flagged admin therefore shows only as super admin. A read-only
    ''' session appends its reason in brackets.
    ''' </summary>
    Private Sub UpdateIdentityUi()
        Text = $"TxnFlow 事务进度管理 - {_session.DisplayName}（{_session.TeamDisplay}）"
        _userLabel.Text = $"{_session.DisplayName}（{_session.Username}）"
        Dim identity = If(_session.IsSuperAdmin, "超级管理员", If(_session.IsAdmin, "管理员", If(_session.IsTeamOnly, "团队账号", "普通用户")))
        If _session.IsReadOnly Then identity &= "（只读：" & _session.ReadOnlyReason & "）"
        _identityLabel.Text = identity
    End Sub

    ''' <summary>
    ''' The order matters. The tray wait is registered first, the form hides if started minimized,
    ''' and server info loads; a failure there is only shown and logged. Tasks then load, both
    ''' timers start, and each tick runs once at once so nothing waits a full interval.
    ''' </summary>
    Private Async Sub MainForm_Shown(sender As Object, e As EventArgs)
        ' A later launch sets the event; the running copy then comes back from the tray.
        _showWait = ThreadPool.RegisterWaitForSingleObject(_showEvent, Sub(state, timedOut) BeginInvoke(New Action(AddressOf ShowFromTray)), Nothing, Timeout.Infinite, False)
        If _startMinimized Then Hide()
        Try
            _serverInfo = Await _repo.GetServerInfoAsync()
            _dbLabel.Text = _serverInfo
        Catch ex As Exception
            _dbLabel.Text = "服务器连接失败：" & ex.Message
            Logging.WriteError("读取服务器信息失败", ex)
        End Try
        Await RefreshTasksAsync()
        _timer.Start()
        _wallpaperTimer.Start()
        ReminderTick(Nothing, EventArgs.Empty)
        WallpaperTick(Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Does nothing once closing has begun, so a late signal from the wait handle cannot reshow a
    ''' form that is being torn down. A minimized window is restored before it is activated.
    ''' </summary>
    Private Sub ShowFromTray()
        If _closing Then Return
        Show()
        If WindowState = FormWindowState.Minimized Then WindowState = FormWindowState.Normal
        Activate()
        BringToFront()
    End Sub

    ''' <summary>
    ''' Hiding to the tray happens only on a user close, with CloseToTray on and no exit requested
    ''' from the tray menu or by switching user. Any other close reason, such as a system shutdown,
    ''' falls through to a real close. The balloon hint shows once per run.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        If Not _reallyExit AndAlso e.CloseReason = CloseReason.UserClosing AndAlso _config.Ui.CloseToTray Then
            e.Cancel = True
            Hide()
            If Not _trayHintShown Then
                _trayHintShown = True
                _tray.ShowBalloonTip(3000, "TxnFlow", "程序仍在托盘中运行，提醒照常进行。右键托盘图标可退出。", ToolTipIcon.Info)
            End If
            Return
        End If
        ' _closing is set first so ticks and refreshes already queued return early. Then the
        ' timers stop, the wait is unregistered and the reminder window closes. The icon is hidden
        ' before disposal so it does not linger in the notification area.
        _closing = True
        _timer.Stop()
        _wallpaperTimer.Stop()
        If _showWait IsNot Nothing Then _showWait.Unregister(Nothing)
        If _reminderForm IsNot Nothing AndAlso Not _reminderForm.IsDisposed Then _reminderForm.Close()
        _tray.Visible = False
        _tray.Dispose()
        MyBase.OnFormClosing(e)
    End Sub

    ''' <summary>
    ''' _checking stops ticks from overlapping when a check runs longer than the interval, and
    ''' Finally always clears it. Up to 50 due reminders go into one reusable window. Each is marked
    ''' reminded after it has been added, so the next tick does not fetch it again.
    ''' </summary>
    Private Async Sub ReminderTick(sender As Object, e As EventArgs)
        If _checking OrElse _closing Then Return
        _checking = True
        Try
            Dim due = Await _repo.GetDueRemindersAsync(50)
            If due.Count > 0 Then
                ' The window is created on demand and again after the user has closed it. Its
                ' Changed event reloads the list, and its open request restores the main window.
                If _reminderForm Is Nothing OrElse _reminderForm.IsDisposed Then
                    _reminderForm = New ReminderForm(_repo, _config, _session)
                    AddHandler _reminderForm.Changed, AddressOf RefreshClicked
                    AddHandler _reminderForm.OpenMainRequested, Sub() ShowFromTray()
                End If
                _reminderForm.AddTasks(due)
                For Each item In due
                    Await _repo.MarkRemindedAsync(item, "弹窗提醒")
                Next
            End If
            _reminderLabel.Text = $"提醒：到期 {due.Count} 条（{DateTime.Now:HH:mm}）"
            ' Each event is marked notified before its modal box blocks the loop. While a box is
            ' open, _checking stays True, so later ticks skip the whole check instead of stacking
            ' more boxes.
            For Each ev In Await _auth.GetDueRecurringEventsAsync(_session.UserId)
                Await _auth.MarkRecurringNotifiedAsync(ev)
                MessageBox.Show(ev.Content, "周期通知：" & ev.Title, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Next
        Catch ex As Exception
            _reminderLabel.Text = "提醒检查失败：" & ex.Message
            Logging.WriteError("检查提醒失败", ex)
        Finally
            _checking = False
        End Try
    End Sub

    ''' <summary>
    ''' Runs every minute and once after the wallpaper dialog closes. Failures are only logged, so a
    ''' failed change never interrupts the user.
    ''' </summary>
    Private Async Sub WallpaperTick(sender As Object, e As EventArgs)
        If _closing Then Return
        Try
            Await WallpaperService.ApplyLatestAsync(_session.UserId)
        Catch ex As Exception
            Logging.WriteError("更换壁纸失败", ex)
        End Try
    End Sub

#End Region

#Region "列表"

    ''' <summary>
    ''' Nothing when no row is current or the current row is not bound to a TaskItem.
    ''' </summary>
    Private Function SelectedTask() As TaskItem
        If _grid.CurrentRow Is Nothing Then Return Nothing
        Return TryCast(_grid.CurrentRow.DataBoundItem, TaskItem)
    End Function

    ''' <summary>The selected task, or Nothing after telling the user to pick one.</summary>
    Private Function RequireTask() As TaskItem
        Dim task = SelectedTask()
        If task Is Nothing Then MessageBox.Show(Me, "请先选择一条事务。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Return task
    End Function

    Private Async Function RefreshTasksAsync() As Task
        If _refreshing OrElse _closing Then Return
        _refreshing = True
        Try
            Dim status = {"", "todo", "doing", "done", "overdue"}(_statusFilter.SelectedIndex)
            Dim scope = If(_scopeFilter.SelectedItem?.ToString() = "个人", "personal", If(_scopeFilter.SelectedItem?.ToString() = "团队", "team", ""))
            Dim orgFilter As Long? = Nothing
            Dim orgId As Long
            ' The box is free text and filters only when its text parses as a whole number: "12"
            ' gives org 12, while a blank box or "abc" gives no org filter.
            If _orgFilterBox IsNot Nothing AndAlso Long.TryParse(_orgFilterBox.Text.Trim(), orgId) Then orgFilter = orgId
            ' The selection is taken before rebinding, because setting DataSource resets the
            ' current row.
            Dim selectedId = SelectedTask()?.Id
            Dim tasks = Await _repo.ListTasksAsync(status, _searchBox.Text, scope, _showOldDone.Checked, orgFilter, _recentOnly.Checked)
            _grid.DataSource = tasks
            Dim keep = tasks.FindIndex(Function(t) t.Id = selectedId.GetValueOrDefault())
            ' If the previously selected task is still in the new list, its row becomes current
            ' again. Otherwise the grid keeps whatever row the rebinding chose.
            If keep >= 0 Then _grid.CurrentCell = _grid.Rows(keep).Cells(1)
            ' The count is for the rows shown under the current filters; the text after it comes
            ' from the repository's separate summary call.
            _summaryLabel.Text = $"列表 {tasks.Count} 条 · " & (Await _repo.GetSummaryAsync()).DisplayText
        Catch ex As Exception
            _summaryLabel.Text = "加载失败：" & ex.Message
            Logging.WriteError("加载事务失败", ex)
        Finally
            _refreshing = False
        End Try
    End Function

    Private Async Sub RefreshClicked(sender As Object, e As EventArgs)
        Await RefreshTasksAsync()
    End Sub

    Private Async Sub FilterChanged(sender As Object, e As EventArgs)
        Await RefreshTasksAsync()
    End Sub

    Private Async Sub SearchBox_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode <> Keys.Enter Then Return
        e.SuppressKeyPress = True
        Await RefreshTasksAsync()
    End Sub

    ''' <summary>
    ''' F5 works in every session; Ctrl+N and Ctrl+D are ignored when the session is read-only. Only
    ''' keys that were acted on are marked handled; the Else returns so every other key keeps its
    ''' default behaviour.
    ''' </summary>
    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.F5 Then
            RefreshClicked(sender, e)
        ElseIf e.Control AndAlso e.KeyCode = Keys.N AndAlso Not _session.IsReadOnly Then
            NewTaskClicked(sender, e)
        ElseIf e.Control AndAlso e.KeyCode = Keys.D AndAlso Not _session.IsReadOnly Then
            DeferTaskClicked(sender, e)
        Else
            Return
        End If
        e.Handled = True
        e.SuppressKeyPress = True
    End Sub

    ''' <summary>
    ''' In the status and remaining columns, done outranks overdue and overdue outranks deferred.
    ''' For example, an overdue task that is done shows in the success colour, not bold. The
    ''' read-only background applies to every column.
    ''' </summary>
    Private Sub Grid_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
        If e.RowIndex < 0 Then Return
        Dim task = TryCast(_grid.Rows(e.RowIndex).DataBoundItem, TaskItem)
        If task Is Nothing Then Return
        Select Case _grid.Columns(e.ColumnIndex).Name
            Case "colPriority"
                e.CellStyle.ForeColor = UiTheme.PriorityColor(task.Priority)
                If task.Priority = 1 Then e.CellStyle.Font = _boldCellFont
            Case "colStatus", "colRemaining"
                If task.Status = "done" Then
                    e.CellStyle.ForeColor = UiTheme.Success
                ElseIf task.IsOverdue Then
                    e.CellStyle.ForeColor = UiTheme.Danger
                    e.CellStyle.Font = _boldCellFont
                ElseIf task.IsDeferred Then
                    e.CellStyle.ForeColor = UiTheme.TextMuted
                End If
        End Select
        If task.IsReadOnlyTask Then e.CellStyle.BackColor = UiTheme.Surface
    End Sub

    ''' <summary>
    ''' The tooltip is built line by line: the title, then the detail if any, the defer reason only
    ''' for deferred tasks, and a note for tasks that can only be viewed.
    ''' </summary>
    Private Sub Grid_CellToolTipTextNeeded(sender As Object, e As DataGridViewCellToolTipTextNeededEventArgs)
        If e.RowIndex < 0 Then Return
        Dim task = TryCast(_grid.Rows(e.RowIndex).DataBoundItem, TaskItem)
        If task Is Nothing Then Return
        Dim tip = task.Title
        If Not String.IsNullOrWhiteSpace(task.Detail) Then tip &= Environment.NewLine & task.Detail
        If task.IsDeferred AndAlso Not String.IsNullOrWhiteSpace(task.DeferReason) Then tip &= Environment.NewLine & "延后原因：" & task.DeferReason
        If task.IsReadOnlyTask Then tip &= Environment.NewLine & "（已过期，只能查看）"
        e.ToolTipText = tip
    End Sub

    Private Sub Grid_CellMouseDown(sender As Object, e As DataGridViewCellMouseEventArgs)
        ' A right click selects the row first, so the menu acts on the row under the mouse.
        If e.Button = MouseButtons.Right AndAlso e.RowIndex >= 0 Then
            ' Math.Max turns a row-header click (ColumnIndex -1) into column 0, so the cell index
            ' stays in range.
            _grid.CurrentCell = _grid.Rows(e.RowIndex).Cells(Math.Max(0, e.ColumnIndex))
        End If
    End Sub

    Private Sub Grid_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex >= 0 Then ProcessTaskClicked(sender, e)
    End Sub

#End Region

#Region "事务"

    ''' <summary>
    ''' The repository creates the task and returns its id. If the dialog left a workflow in the
    ''' shared LastWorkflowId, an instance is then started for that id. Either failure shows one
    ''' message. The list refreshes after a failure too, but not when the dialog is cancelled.
    ''' </summary>
    Private Async Sub NewTaskClicked(sender As Object, e As EventArgs)
        Using form As New TaskEditForm(Nothing, _config, _session)
            If form.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                Dim taskId = Await _repo.CreateTaskAsync(form.Result)
                If TaskEditForm.LastWorkflowId.HasValue Then
                    Await New WorkflowRepository(_config, _session).CreateInstanceForTaskAsync(TaskEditForm.LastWorkflowId.Value, taskId, form.Result.Title)
                End If
            Catch ex As Exception
                MessageBox.Show(Me, "新建失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
        Await RefreshTasksAsync()
    End Sub

    Private Async Sub EditTaskClicked(sender As Object, e As EventArgs)
        Dim task = RequireTask()
        If task Is Nothing Then Return
        Using form As New TaskEditForm(task, _config, _session)
            If form.ShowDialog(Me) <> DialogResult.OK Then Return
            ' True when the due time or the lead minutes differ. Nullable.Equals treats two empty
            ' due times as equal.
            Dim reminderChanged = Not Nullable.Equals(task.DueAt, form.Result.DueAt) OrElse task.RemindBeforeMinutes <> form.Result.RemindBeforeMinutes
            Try
                Await _repo.UpdateTaskAsync(form.Result, reminderChanged)
            Catch ex As Exception
                MessageBox.Show(Me, "保存失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
        Await RefreshTasksAsync()
    End Sub

    Private Async Sub ProcessTaskClicked(sender As Object, e As EventArgs)
        Dim task = RequireTask()
        If task Is Nothing Then Return
        ' The dialog saves on its own; the list is reloaded only when it returns OK.
        Using form As New ProcessForm(_repo, task, _session)
            If form.ShowDialog(Me) <> DialogResult.OK Then Return
        End Using
        Await RefreshTasksAsync()
    End Sub

    Private Async Sub DeferTaskClicked(sender As Object, e As EventArgs)
        Dim task = RequireTask()
        If task Is Nothing Then Return
        Using form As New DeferForm(_repo, task, _session)
            If form.ShowDialog(Me) <> DialogResult.OK Then Return
        End Using
        Await RefreshTasksAsync()
    End Sub

    Private Async Sub TransferTaskClicked(sender As Object, e As EventArgs)
        Dim task = RequireTask()
        If task Is Nothing Then Return
        Try
            ' The receiver is one of the task team's members; the service refuses any other case
            ' with its own message.
            Dim receiverId As Long? = Nothing
            ' Only a team task asks for a receiver; for any other task receiverId stays Nothing. A
            ' picked entry wins over typed text. Cancelling returns from the Sub, which also skips
            ' the refresh below.
            If task.TeamId.HasValue Then
                Using picker As New UserPickerForm("移交事务", "选择本团队成员作为接收人，或输入用户名", Await _auth.ListTeamMembersAsync(task.TeamId.Value))
                    If picker.ShowDialog(Me) <> DialogResult.OK Then Return
                    receiverId = If(picker.SelectedUser IsNot Nothing, picker.SelectedUser.Id, Await _auth.ResolveUsernameAsync(picker.TypedText.Trim()))
                End Using
            End If
            Await New TransferService().TransferTaskAsync(_session.UserId, task.Id, receiverId, "", "", "手动移交")
            MessageBox.Show(Me, "事务已移交。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(Me, "移交失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        Await RefreshTasksAsync()
    End Sub

    Private Async Sub HistoryClicked(sender As Object, e As EventArgs)
        Dim task = RequireTask()
        If task Is Nothing Then Return
        Try
            Dim steps = Await _repo.GetStepsAsync(task.Id)
            Dim entries = Await _repo.GetProgressAsync(task.Id)
            Using form As New HistoryForm(task, steps, entries)
                form.ShowDialog(Me)
            End Using
        Catch ex As Exception
            MessageBox.Show(Me, "读取进度失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Async Sub DeleteTaskClicked(sender As Object, e As EventArgs)
        Dim task = RequireTask()
        If task Is Nothing Then Return
        ' Button2 (No) is the default, so pressing Enter does not delete. The list is refreshed
        ' even when the delete fails.
        If MessageBox.Show(Me, $"确定删除「{task.Title}」吗？删除后可在回收站恢复。", "TxnFlow", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        Try
            Await _repo.DeleteTaskAsync(task.Id)
        Catch ex As Exception
            MessageBox.Show(Me, "删除失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        Await RefreshTasksAsync()
    End Sub

    Private Sub RecycleBinClicked(sender As Object, e As EventArgs)
        Using form As New RecycleBinForm(_repo, _session)
            ' The main list reloads each time the bin raises Changed, while the dialog is still
            ' open.
            AddHandler form.Changed, AddressOf RefreshClicked
            form.ShowDialog(Me)
        End Using
    End Sub

    Private Sub OldCompletedClicked(sender As Object, e As EventArgs)
        Using form As New OldCompletedForm(_repo)
            form.ShowDialog(Me)
        End Using
    End Sub

#End Region

#Region "管理与系统功能"

    ''' <summary>Opens a management dialog, then reloads the session's teams and the list it may have changed.</summary>
    Private Async Sub ShowAndReload(form As Form)
        ' The dialog is disposed as soon as it closes. The reload then runs whatever the dialog
        ' result was.
        Using form
            form.ShowDialog(Me)
        End Using
        Await ReloadSessionAsync()
    End Sub

    ''' <summary>
    ''' Only teams, organizations, quota and the system-org flag are copied into the live session,
    ''' so its other fields stay as they were. A failure is only logged, and the task list reloads
    ''' either way.
    ''' </summary>
    Private Async Function ReloadSessionAsync() As Task
        Try
            Dim fresh = Await _auth.GetSessionAsync(_session.UserId)
            If fresh IsNot Nothing Then
                _session.Teams = fresh.Teams
                _session.Organizations = fresh.Organizations
                _session.OrgCreateQuota = fresh.OrgCreateQuota
                _session.IsSystemOrgMember = fresh.IsSystemOrgMember
                UpdateIdentityUi()
            End If
        Catch ex As Exception
            Logging.WriteError("刷新账号信息失败", ex)
        End Try
        Await RefreshTasksAsync()
    End Function

    Private Sub TeamAdminClicked(sender As Object, e As EventArgs)
        ShowAndReload(New TeamAdminForm(_auth, _session))
    End Sub

    Private Sub UserAdminClicked(sender As Object, e As EventArgs)
        ShowAndReload(New UserAdminForm(_auth, _session))
    End Sub

    Private Sub OrganizationClicked(sender As Object, e As EventArgs)
        ShowAndReload(New OrganizationForm(_auth, _session))
    End Sub

    Private Sub OrgApplicationsClicked(sender As Object, e As EventArgs)
        ShowAndReload(New SystemEventsForm(_auth, _session))
    End Sub

    Private Sub ExtensionEventsClicked(sender As Object, e As EventArgs)
        ShowAndReload(New SystemEventsForm(_auth, _session))
    End Sub

    Private Sub AdminManageClicked(sender As Object, e As EventArgs)
        ShowAndReload(New AdminManageForm(_auth, _session))
    End Sub

    Private Async Sub TeamRequestClicked(sender As Object, e As EventArgs)
        Using form As New TeamRequestForm(_auth, _session)
            Dim changed = False
            AddHandler form.Changed, Sub() changed = True
            form.ShowDialog(Me)
            ' Reloads only if the form raised Changed at least once while it was open.
            If changed Then Await ReloadSessionAsync()
        End Using
    End Sub

    Private Async Sub OrgEventsClicked(sender As Object, e As EventArgs)
        Using form As New OrgEventsForm(_auth, _session)
            form.ShowDialog(Me)
        End Using
        Await RefreshTasksAsync()
    End Sub

    Private Sub WorkflowClicked(sender As Object, e As EventArgs)
        ShowAndReload(New WorkflowForm(_auth, New WorkflowRepository(_config, _session), _session))
    End Sub

    Private Sub LogsClicked(sender As Object, e As EventArgs)
        Using form As New LogsForm(_auth, _session)
            form.ShowDialog(Me)
        End Using
    End Sub

    Private Sub WallpaperClicked(sender As Object, e As EventArgs)
        Using form As New WallpaperCenterForm(_auth, _session)
            form.ShowDialog(Me)
        End Using
        ' Applies the wallpaper as soon as the dialog closes instead of waiting up to a minute for
        ' the next tick.
        WallpaperTick(sender, e)
    End Sub

    Private Sub RecurringClicked(sender As Object, e As EventArgs)
        Using form As New RecurringForm(_auth, _session)
            form.ShowDialog(Me)
        End Using
    End Sub

    Private Sub SettingsClicked(sender As Object, e As EventArgs)
        Using form As New SettingsForm(_auth, _session)
            ' Recomputed only on OK, with the same 10-second floor as InitializeTimer. A running
            ' timer picks up the new interval.
            If form.ShowDialog(Me) = DialogResult.OK Then _timer.Interval = Math.Max(10, _session.CheckIntervalSeconds) * 1000
        End Using
    End Sub

    ''' <summary>
    ''' The dialog result is ignored; UpdatedName alone decides whether the title and labels change.
    ''' </summary>
    Private Sub SelfAccountClicked(sender As Object, e As EventArgs)
        Using form As New SelfAccountForm(_auth, _session)
            form.ShowDialog(Me)
            ' The name may be saved even when a password change then fails and the dialog is
            ' cancelled.
            If Not String.IsNullOrEmpty(form.UpdatedName) Then
                _session.DisplayName = form.UpdatedName
                UpdateIdentityUi()
            End If
        End Using
    End Sub

    Private Async Sub ApplyAdminClicked(sender As Object, e As EventArgs)
        Using prompt As New PromptForm("申请创建组织权限", "请填写申请理由")
            If prompt.ShowDialog(Me) <> DialogResult.OK Then Return
        End Using
        Try
            ' The reason is read from the shared PromptForm.LastValue after the prompt has been
            ' disposed.
            Await _auth.ApplyForAdminAsync(_session.UserId, PromptForm.LastValue)
            MessageBox.Show(Me, "申请已提交，请等待审批。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(Me, "申请失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the update manifest ({"version": "…", "url": "…"}) and compares its version with this
    ''' program's.
    ''' </summary>
    Private Async Sub CheckUpdateClicked(sender As Object, e As EventArgs)
        If Not _config.Update.Enabled Then
            MessageBox.Show(Me, "检查更新已关闭。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            Dim current = GetType(MainForm).Assembly.GetName().Version
            Dim json As String
            Using http As New HttpClient With {.Timeout = TimeSpan.FromSeconds(15)}
                json = Await http.GetStringAsync(_config.Update.ManifestUrl)
            End Using
            Using doc = JsonDocument.Parse(json)
                ' System.Version compares numerically, part by part, so 1.10.0 counts as newer
                ' than 1.9.0, which a string comparison would get wrong. A missing "version"
                ' property throws and shows the failure message, while a missing "url" only leaves
                ' the link empty.
                Dim latest = Version.Parse(doc.RootElement.GetProperty("version").GetString())
                Dim url As JsonElement
                Dim link = If(doc.RootElement.TryGetProperty("url", url), url.GetString(), "")
                If latest > current Then
                    MessageBox.Show(Me, $"发现新版本 {latest}（当前 {current}）。{Environment.NewLine}下载地址：{link}", "检查更新", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    MessageBox.Show(Me, $"当前已是最新版本（{current}）。", "检查更新", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            End Using
        Catch ex As Exception
            MessageBox.Show(Me, "检查更新失败：" & ex.Message, "检查更新", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' _logoutRequested is left for the code that runs after the form closes. _reallyExit makes
    ''' OnFormClosing close for real instead of hiding to the tray.
    ''' </summary>
    Private Sub SwitchUserClicked(sender As Object, e As EventArgs)
        _logoutRequested = True
        _reallyExit = True
        Close()
    End Sub

    Private Sub AboutClicked(sender As Object, e As EventArgs)
        Using form As New AboutForm()
            form.ShowDialog(Me)
        End Using
    End Sub

#End Region

End Class
