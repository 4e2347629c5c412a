''' <summary>
''' Shows a topmost tool window in the bottom-right corner that lists due tasks, which callers feed
''' in through AddTasks. Repeated calls merge by Id into the in-memory _tasks list, and RefreshList
''' redraws that list with every row checked. Done and Snooze act on the checked rows, falling back
''' to the selected rows. Each calls the repository, drops the handled tasks from _tasks, raises
''' Changed so the owner can reload, and closes the window once nothing is left. Process opens a
''' dialog for the first selected row only, and _busy keeps the two async handlers from overlapping
''' while a repository call is awaited.
''' </summary>
Public Class ReminderForm
    Inherits DpiForm

    Private ReadOnly _repo As TaskRepository
    Private ReadOnly _config As AppConfig
    Private ReadOnly _session As UserSession
    ''' <summary>
    ''' _tasks is the source of truth for the rows: the ListView is rebuilt from it in full, and
    ''' each item's Tag holds the matching TaskItem.
    ''' </summary>
    Private ReadOnly _tasks As New List(Of TaskItem)
    ''' <summary>
    ''' Set only while DoneClicked or SnoozeClicked awaits the repository; a second click on either
    ''' button during that time returns without doing anything.
    ''' </summary>
    Private _busy As Boolean

    ''' <summary>
    ''' Raised after any task is completed, processed or snoozed, including after a partial failure
    ''' in DoneClicked.
    ''' </summary>
    Public Event Changed As EventHandler
    Public Event OpenMainRequested As EventHandler

    Public Sub New(repo As TaskRepository, config As AppConfig, session As UserSession)
        _repo = repo
        _config = config
        _session = session
        InitializeUi()
    End Sub

    Private Sub InitializeUi()
        SuspendLayout()
        ' Automatic scaling is off, so the fixed pixel sizes below are used as given.
        AutoScaleMode = AutoScaleMode.None
        Text = "事务提醒"
        Font = UiTheme.BaseFont
        BackColor = Color.White
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        ShowInTaskbar = False
        ' TopMost with no taskbar button keeps the reminder above other windows without adding a
        ' taskbar entry.
        TopMost = True
        StartPosition = FormStartPosition.Manual
        ClientSize = New Size(720, 420)
        Icon = UiTheme.LoadAppIcon()

        Dim header As New Panel() With {
            .Dock = DockStyle.Top,
            .Height = 70,
            .BackColor = UiTheme.AccentDark,
            .Padding = New Padding(18, 12, 18, 8)
        }
        Dim titleLabel As New Label() With {
            .Text = "事务提醒",
            .ForeColor = Color.White,
            .Font = UiTheme.TitleFont,
            .AutoSize = True,
            .Location = New Point(18, 10)
        }
        _countLabel = New Label() With {
            .Text = "",
            .ForeColor = Color.FromArgb(220, 232, 255),
            .Font = UiTheme.SmallFont,
            .AutoSize = True,
            .Location = New Point(20, 44)
        }
        header.Controls.Add(titleLabel)
        header.Controls.Add(_countLabel)

        _list = New ListView() With {
            .Dock = DockStyle.Fill,
            .View = View.Details,
            .CheckBoxes = True,
            .FullRowSelect = True,
            .MultiSelect = True,
            .HideSelection = False,
            .GridLines = False,
            .HeaderStyle = ColumnHeaderStyle.Nonclickable,
            .Font = UiTheme.BaseFont,
            .BorderStyle = BorderStyle.None
        }
        _list.Columns.Add("事务", 220)
        _list.Columns.Add("范围", 60)
        _list.Columns.Add("截止时间", 120)
        _list.Columns.Add("处理人", 110)
        _list.Columns.Add("剩余", 130)

        ' RightToLeft flow puts the first added button at the right edge, so Close ends up
        ' rightmost and Done leftmost.
        Dim bottom As New FlowLayoutPanel() With {
            .Dock = DockStyle.Bottom,
            .FlowDirection = FlowDirection.RightToLeft,
            .AutoSize = True,
            .Padding = New Padding(12, 10, 12, 12),
            .BackColor = Color.FromArgb(248, 250, 253)
        }
        Dim closeButton As Button = MakeButton("关闭", 82)
        AddHandler closeButton.Click, Sub(s, e) Close()
        bottom.Controls.Add(closeButton)

        Dim openMainButton As Button = MakeButton("打开主窗口", 104)
        AddHandler openMainButton.Click, AddressOf OpenMainClicked
        bottom.Controls.Add(openMainButton)

        Dim snoozeButton As Button = MakeButton($"稍后 {_session.SnoozeMinutes} 分钟", 118)
        AddHandler snoozeButton.Click, AddressOf SnoozeClicked
        bottom.Controls.Add(snoozeButton)

        Dim processButton As Button = MakeButton("处理选中", 96)
        AddHandler processButton.Click, AddressOf ProcessSelectedClicked
        bottom.Controls.Add(processButton)

        Dim doneButton As Button = MakeButton("完成选中", 96)
        doneButton.BackColor = UiTheme.Accent
        doneButton.ForeColor = Color.White
        doneButton.FlatStyle = FlatStyle.Flat
        doneButton.FlatAppearance.BorderSize = 0
        AddHandler doneButton.Click, AddressOf DoneClicked
        bottom.Controls.Add(doneButton)

        ' The fill list is added first and the docked panels after it; WinForms docks from the
        ' back of the z-order, so header and bottom claim their edges before the list fills the
        ' rest.
        Controls.Add(_list)
        Controls.Add(bottom)
        Controls.Add(header)

        AddHandler Shown, AddressOf ReminderForm_Shown
        ResumeLayout(True)
    End Sub

    Private Shared Function MakeButton(text As String, width As Integer) As Button
        Return New Button() With {
            .Text = text,
            .Width = width,
            .Height = 32,
            .Margin = New Padding(8, 0, 0, 0),
            .FlatStyle = FlatStyle.System,
            .Font = UiTheme.BaseFont
        }
    End Function

    ''' <summary>
    ''' Positioning waits until Shown, when Width and Height hold the final window size.
    ''' </summary>
    Private Sub ReminderForm_Shown(sender As Object, e As EventArgs)
        PositionBottomRight()
        Activate()
        _list.Focus()
    End Sub

    Private Sub OpenMainClicked(sender As Object, e As EventArgs)
        RaiseEvent OpenMainRequested(Me, EventArgs.Empty)
    End Sub

    Private Sub PositionBottomRight()
        ' Uses the primary screen's working area, which excludes the taskbar; with Right at 1920
        ' and a Width of 740, Left becomes 1920 - 740 - 16 = 1164.
        Dim area As Rectangle = Screen.PrimaryScreen.WorkingArea
        Location = New Point(area.Right - Width - 16, area.Bottom - Height - 16)
    End Sub

    ''' <summary>
    ''' A task whose Id is already listed replaces the old entry in place, keeping its row position;
    ''' new Ids are appended. An empty input still redraws the list, but the window is only shown
    ''' and raised when at least one task remains.
    ''' </summary>
    Public Sub AddTasks(tasks As IEnumerable(Of TaskItem))
        For Each task As TaskItem In tasks
            Dim existingIndex As Integer = _tasks.FindIndex(Function(t) t.Id = task.Id)
            If existingIndex >= 0 Then
                _tasks(existingIndex) = task
            Else
                _tasks.Add(task)
            End If
        Next
        RefreshList()
        If _tasks.Count > 0 Then
            If Not Visible Then Show()
            ' Restoring Normal brings back a window the user minimized.
            WindowState = FormWindowState.Normal
            Activate()
            BringToFront()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds every row between BeginUpdate and EndUpdate so the list repaints once; the user's
    ''' checks and selection are lost on each refresh.
    ''' </summary>
    Private Sub RefreshList()
        _list.BeginUpdate()
        Try
            _list.Items.Clear()
            For Each task As TaskItem In _tasks
                Dim item As New ListViewItem(task.Title) With {.Tag = task}
                item.SubItems.Add(task.ScopeText)
                item.SubItems.Add(task.DueText)
                item.SubItems.Add(task.HandlerDisplay)
                item.SubItems.Add(task.RemainingText)
                item.ToolTipText = If(String.IsNullOrWhiteSpace(task.Detail), task.Title, task.Detail)
                If task.IsOverdue Then item.ForeColor = UiTheme.Danger
                _list.Items.Add(item)
                ' Every row comes back checked, so Done and Snooze act on all listed tasks unless
                ' the user unchecks some.
                item.Checked = True
            Next
        Finally
            _list.EndUpdate()
        End Try
        _countLabel.Text = $"{_tasks.Count} 项事务需要处理（{DateTime.Now:HH:mm}）"
    End Sub

    ''' <summary>
    ''' Checked rows take priority; only when none are checked are the highlighted rows used. Rows
    ''' whose Tag is not a TaskItem are dropped, so the result can be empty.
    ''' </summary>
    Private Function TargetTasks() As List(Of TaskItem)
        Dim checkedTasks As List(Of TaskItem) = _list.CheckedItems.Cast(Of ListViewItem)().Select(Function(item) TryCast(item.Tag, TaskItem)).Where(Function(task) task IsNot Nothing).ToList()
        If checkedTasks.Count > 0 Then Return checkedTasks
        Return _list.SelectedItems.Cast(Of ListViewItem)().Select(Function(item) TryCast(item.Tag, TaskItem)).Where(Function(task) task IsNot Nothing).ToList()
    End Function

    ''' <summary>
    ''' Works on one task even when several rows are checked; if the dialog does not return OK, the
    ''' list is left untouched.
    ''' </summary>
    Private Sub ProcessSelectedClicked(sender As Object, e As EventArgs)
        Dim task As TaskItem = SelectedTask()
        If task Is Nothing Then Return
        Using dlg As New ProcessForm(_repo, task, _session)
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                _tasks.RemoveAll(Function(x) x.Id = task.Id)
                RaiseEvent Changed(Me, EventArgs.Empty)
                RefreshList()
                If _tasks.Count = 0 Then Close()
            End If
        End Using
    End Sub

    Private Function SelectedTask() As TaskItem
        If _list.SelectedItems.Count = 0 Then
            MessageBox.Show(Me, "请先选择一条事务。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return Nothing
        End If
        ' When several rows are selected, only the first is used.
        Return TryCast(_list.SelectedItems(0).Tag, TaskItem)
    End Function

    Private Async Sub DoneClicked(sender As Object, e As EventArgs)
        ' Ignores clicks while a Done or Snooze call is still being awaited.
        If _busy Then Return
        Dim pending As List(Of TaskItem) = TargetTasks()
        If pending.Count = 0 Then
            MessageBox.Show(Me, "请先勾选或选中要完成的事务。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        _busy = True
        Try
            ' Steps are recorded one at a time; a failure stops the loop, and tasks recorded
            ' before it are already removed from _tasks, so the failure path rebuilds the list too.
            For Each task As TaskItem In pending
                ' The continuation resumes on the UI thread, so _tasks and the list are only
                ' touched from there.
                Await _repo.AddStepAsync(task.Id, "从提醒窗口标记完成", "done")
                _tasks.RemoveAll(Function(t) t.Id = task.Id)
            Next
            RaiseEvent Changed(Me, EventArgs.Empty)
            RefreshList()
            If _tasks.Count = 0 Then Close()
        Catch ex As Exception
            ' Raised here as well because some tasks may already have been recorded before the
            ' failure.
            RaiseEvent Changed(Me, EventArgs.Empty)
            RefreshList()
            MessageBox.Show(Me, "完成任务失败：" + ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            ' Cleared in Finally so that a thrown repository call does not leave both action
            ' buttons ignored for good.
            _busy = False
        End Try
    End Sub

    Private Async Sub SnoozeClicked(sender As Object, e As EventArgs)
        If _busy Then Return
        Dim pending As List(Of TaskItem) = TargetTasks()
        If pending.Count = 0 Then
            MessageBox.Show(Me, "请先勾选或选中要稍后提醒的事务。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        _busy = True
        Try
            ' All ids go into one repository call, so on failure nothing is removed from _tasks
            ' and the list stays as it was.
            Dim ids As List(Of Long) = pending.Select(Function(t) t.Id).ToList()
            ' The session's snooze length is used both as the delay and inside the note text,
            ' matching the button caption.
            Await _repo.SnoozeAsync(ids, _session.SnoozeMinutes, $"稍后 {_session.SnoozeMinutes} 分钟提醒")
            For Each task As TaskItem In pending
                _tasks.RemoveAll(Function(t) t.Id = task.Id)
            Next
            RaiseEvent Changed(Me, EventArgs.Empty)
            RefreshList()
            If _tasks.Count = 0 Then Close()
        Catch ex As Exception
            MessageBox.Show(Me, "设置稍后提醒失败：" + ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            ' Released in Finally so a failed snooze still lets the user retry.
            _busy = False
        End Try
    End Sub
End Class
