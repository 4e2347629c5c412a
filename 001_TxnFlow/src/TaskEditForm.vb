' Modal dialog for creating a new task or editing an existing one. The constructor builds every
' control and then fills them, either with defaults or from the given item. Saving validates the
' input and builds a fresh TaskItem from the control values, carrying over the original's status,
' owner, handler and timestamps. It stores that item in Result and in the shared LastResult,
' together with any chosen workflow id, then closes with OK. The scope combo's items are added in
' the same order as _scopeOptions, and SelectedScope relies on that to map the combo index back to
' an option.
Imports System.ComponentModel

Public Class TaskEditForm

    ''' <summary>
    ''' Nothing means a new item. This decides the window title, whether the workflow button exists,
    ''' the default status and owner, and whether the overdue prompt is shown.
    ''' </summary>
    Private ReadOnly _original As TaskItem
    Private ReadOnly _config As AppConfig
    Private ReadOnly _session As UserSession
    ''' <summary>
    ''' Created on the first workflow click that gets past the personal-scope check, then reused for
    ''' later clicks.
    ''' </summary>
    Private _workflowRepo As WorkflowRepository
    ''' <summary>
    ''' Built once in InitializeUi. Each index matches the same index in _scopeCombo.Items, so combo
    ''' positions can be used directly as list positions.
    ''' </summary>
    Private ReadOnly _scopeOptions As New List(Of ScopeOption)()

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Result As TaskItem
    ''' <summary>
    ''' Shared across instances and overwritten by every successful save. A cancelled dialog leaves
    ''' the previous values in place.
    ''' </summary>
    Public Shared Property LastResult As TaskItem
    Public Shared Property LastWorkflowId As Long?
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property SelectedWorkflowId As Long?

    ''' <summary>
    ''' InitializeUi must run before Populate, because Populate writes into controls that
    ''' InitializeUi creates.
    ''' </summary>
    Public Sub New(task As TaskItem, config As AppConfig, session As UserSession)
        _original = task
        _config = config
        _session = session
        InitializeUi()
        Populate(task)
    End Sub

    Private Sub InitializeUi()
        SuspendLayout()
        AutoScaleMode = AutoScaleMode.None
        Text = If(_original Is Nothing, "新建事务", "编辑事务")
        Font = UiTheme.BaseFont
        BackColor = Color.White
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ' AutoScaleMode is None, so these pixel sizes and the column and row sizes below are used
        ' unscaled.
        ClientSize = New Size(660, 480)
        Icon = UiTheme.LoadAppIcon()

        Dim grid As New TableLayoutPanel()
        grid.Dock = DockStyle.Fill
        grid.ColumnCount = 2
        ' Rows 0 to 5 hold title, detail (fixed 128 px), priority and scope, due time,
        ' remind-before and repeat. Row 6 is a percent row that takes up the leftover height.
        grid.RowCount = 7
        grid.Padding = New Padding(20, 16, 20, 8)
        With grid
            .ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 106))
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            .RowStyles.Add(New RowStyle(SizeType.AutoSize))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 128))
            .RowStyles.Add(New RowStyle(SizeType.AutoSize))
            .RowStyles.Add(New RowStyle(SizeType.AutoSize))
            .RowStyles.Add(New RowStyle(SizeType.AutoSize))
            .RowStyles.Add(New RowStyle(SizeType.AutoSize))
            .RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        End With

        grid.Controls.Add(MakeLabel("标题 *"), 0, 0)
        _titleBox = New TextBox() With {
            .Dock = DockStyle.Fill,
            .MaxLength = 200,
            .Margin = New Padding(0, 4, 0, 10),
            .Font = UiTheme.BaseFont
        }
        grid.Controls.Add(_titleBox, 1, 0)

        grid.Controls.Add(MakeLabel("说明"), 0, 1)
        _detailBox = New TextBox() With {
            .Dock = DockStyle.Fill,
            .Multiline = True,
            .ScrollBars = ScrollBars.Vertical,
            .AcceptsReturn = True,
            .Margin = New Padding(0, 4, 0, 10),
            .Font = UiTheme.BaseFont
        }
        grid.Controls.Add(_detailBox, 1, 1)

        grid.Controls.Add(MakeLabel("优先级 / 范围"), 0, 2)
        Dim priorityScope As New FlowLayoutPanel()
        priorityScope.Dock = DockStyle.Fill
        priorityScope.AutoSize = True
        priorityScope.Margin = New Padding(0, 0, 0, 6)
        priorityScope.WrapContents = False
        _priorityCombo = New ComboBox() With {
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Width = 80,
            .Font = UiTheme.BaseFont,
            .Margin = New Padding(0, 0, 22, 0)
        }
        ' Index 0 to 2 maps to Priority 1 to 3 on save (index + 1). The default index 1 means
        ' medium.
        _priorityCombo.Items.AddRange(New Object() {"高", "中", "低"})
        _priorityCombo.SelectedIndex = 1
        priorityScope.Controls.Add(_priorityCombo)
        priorityScope.Controls.Add(New Label() With {.Text = "范围", .AutoSize = True, .ForeColor = UiTheme.TextMuted, .Margin = New Padding(0, 6, 6, 0)})
        _scopeCombo = New ComboBox() With {
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Width = 210,
            .Font = UiTheme.BaseFont
        }
        ' Options are listed personal first (left out for team-only sessions), then organizations,
        ' then teams. The first of these becomes the default scope.
        If Not _session.IsTeamOnly Then _scopeOptions.Add(New ScopeOption With {.Kind = "personal", .Label = "个人"})
        For Each org In _session.Organizations
            _scopeOptions.Add(New ScopeOption With {.Kind = "organization", .Id = org.Id, .Label = "组织：" & org.Name})
        Next
        For Each team As TeamInfo In _session.Teams
            _scopeOptions.Add(New ScopeOption With {.Kind = "team", .Id = team.Id, .Label = "团队：" & team.Name})
        Next
        For Each [option] In _scopeOptions
            _scopeCombo.Items.Add([option])
        Next
        ' This selection happens before the handler is attached, so it does not raise
        ' ScopeChanged. The handler first runs when Populate or the user changes the index.
        If _scopeCombo.Items.Count > 0 Then _scopeCombo.SelectedIndex = 0
        AddHandler _scopeCombo.SelectedIndexChanged, AddressOf ScopeChanged
        priorityScope.Controls.Add(_scopeCombo)
        ' Only new items get a workflow button. In edit mode _workflowButton stays Nothing, and
        ' ScopeChanged then only clears SelectedWorkflowId.
        If _original Is Nothing Then
            _workflowButton = New Button() With {.Text = "流程：无", .AutoSize = True, .Margin = New Padding(8, 0, 0, 0)}
            AddHandler _workflowButton.Click, AddressOf WorkflowClicked
            priorityScope.Controls.Add(_workflowButton)
            _workflowButton.Enabled = False
        End If
        _statusLabel = New Label() With {.Text = "", .AutoSize = True, .ForeColor = UiTheme.TextMuted, .Font = UiTheme.SmallFont, .Margin = New Padding(14, 7, 0, 0)}
        priorityScope.Controls.Add(_statusLabel)
        grid.Controls.Add(priorityScope, 1, 2)

        grid.Controls.Add(MakeLabel("截止时间"), 0, 3)
        Dim dueRow As New FlowLayoutPanel()
        dueRow.Dock = DockStyle.Fill
        dueRow.AutoSize = True
        dueRow.Margin = New Padding(0, 0, 0, 6)
        dueRow.WrapContents = False
        ' Checked starts True while the pickers start disabled. Populate calls DueCheckChanged to
        ' bring the enabled states in line with the box.
        _dueCheck = New CheckBox() With {.Text = "设置截止", .AutoSize = True, .Checked = True, .Margin = New Padding(0, 6, 12, 0)}
        AddHandler _dueCheck.CheckedChanged, AddressOf DueCheckChanged
        dueRow.Controls.Add(_dueCheck)
        _dueDate = New DateTimePicker() With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "yyyy-MM-dd", .Width = 130, .Enabled = False, .Margin = New Padding(0, 3, 10, 0)}
        dueRow.Controls.Add(_dueDate)
        _dueTime = New DateTimePicker() With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "HH:mm", .ShowUpDown = True, .Width = 78, .Enabled = False, .Margin = New Padding(0, 3, 0, 0)}
        dueRow.Controls.Add(_dueTime)
        grid.Controls.Add(dueRow, 1, 3)

        grid.Controls.Add(MakeLabel("提前提醒"), 0, 4)
        Dim beforeRow As New FlowLayoutPanel()
        beforeRow.Dock = DockStyle.Fill
        beforeRow.AutoSize = True
        beforeRow.Margin = New Padding(0, 0, 0, 4)
        beforeRow.WrapContents = False
        ' Day, hour and minute limits match the carry in Populate (1440 and 60). A new item
        ' defaults to 15 minutes before the due time.
        _days = MakeNumber(0, 365, 0)
        _hours = MakeNumber(0, 23, 0)
        _minutes = MakeNumber(0, 59, 15)
        beforeRow.Controls.Add(_days)
        beforeRow.Controls.Add(MakeUnitLabel("天"))
        beforeRow.Controls.Add(_hours)
        beforeRow.Controls.Add(MakeUnitLabel("小时"))
        beforeRow.Controls.Add(_minutes)
        beforeRow.Controls.Add(MakeUnitLabel("分"))
        _totalLabel = New Label() With {.Text = "", .AutoSize = True, .ForeColor = UiTheme.TextMuted, .Font = UiTheme.SmallFont, .Margin = New Padding(14, 7, 0, 0)}
        beforeRow.Controls.Add(_totalLabel)
        grid.Controls.Add(beforeRow, 1, 4)

        grid.Controls.Add(MakeLabel("重复提醒"), 0, 5)
        Dim repeatRow As New FlowLayoutPanel()
        repeatRow.Dock = DockStyle.Fill
        repeatRow.AutoSize = True
        repeatRow.Margin = New Padding(0, 0, 0, 4)
        repeatRow.WrapContents = False
        ' 0 is saved as a null repeat interval, which the label below describes as falling back to
        ' the user's own setting. The upper limit is one day in minutes.
        _repeat = New NumericUpDown() With {.Minimum = 0, .Maximum = 1440, .Width = 78}
        _repeat.Margin = New Padding(0, 2, 8, 0)
        repeatRow.Controls.Add(_repeat)
        repeatRow.Controls.Add(New Label() With {.Text = $"分钟（0 = 使用个人设置 {_session.RepeatRemindMinutes} 分钟）", .AutoSize = True, .ForeColor = UiTheme.TextMuted, .Font = UiTheme.SmallFont, .Margin = New Padding(0, 7, 0, 0)})
        grid.Controls.Add(repeatRow, 1, 5)

        _errorLabel = New Label() With {.Dock = DockStyle.Bottom, .Height = 34, .Padding = New Padding(20, 0, 20, 0), .ForeColor = UiTheme.Danger, .Font = UiTheme.SmallFont}
        Dim footer As New FlowLayoutPanel()
        footer.Dock = DockStyle.Bottom
        footer.FlowDirection = FlowDirection.RightToLeft
        footer.AutoSize = True
        footer.Padding = New Padding(20, 8, 20, 14)
        Dim cancelBtn = New Button() With {.Text = "取消", .DialogResult = DialogResult.Cancel, .Width = 92, .Height = 32, .Margin = New Padding(8, 0, 0, 0), .FlatStyle = FlatStyle.System}
        Dim saveButton = New Button() With {.Text = "保存", .Width = 92, .Height = 32, .BackColor = UiTheme.Accent, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Margin = New Padding(0)}
        saveButton.FlatAppearance.BorderSize = 0
        AddHandler saveButton.Click, AddressOf SaveClicked
        AddHandler _days.ValueChanged, AddressOf RemindValueChanged
        AddHandler _hours.ValueChanged, AddressOf RemindValueChanged
        AddHandler _minutes.ValueChanged, AddressOf RemindValueChanged
        footer.Controls.Add(cancelBtn)
        footer.Controls.Add(saveButton)

        ' The grid is added first and the bottom-docked controls after it. Docking lays out the
        ' later controls first, so the footer sits lowest, the error label sits above it, and the
        ' grid fills what remains.
        Controls.Add(grid)
        Controls.Add(_errorLabel)
        Controls.Add(footer)
        ' Enter runs SaveClicked. Esc and the cancel button close the dialog through their
        ' DialogResult without running SaveClicked, so Result stays Nothing.
        AcceptButton = saveButton
        CancelButton = cancelBtn
        ResumeLayout(True)
    End Sub

    Private Shared Function MakeLabel(caption As String) As Label
        Return New Label() With {.Text = caption, .AutoSize = True, .ForeColor = UiTheme.TextMuted, .Margin = New Padding(0, 10, 8, 0), .TextAlign = ContentAlignment.MiddleLeft}
    End Function

    Private Shared Function MakeUnitLabel(caption As String) As Label
        Return New Label() With {.Text = caption, .AutoSize = True, .ForeColor = UiTheme.TextMuted, .Margin = New Padding(0, 7, 12, 0)}
    End Function

    ''' <summary>
    ''' Minimum and Maximum are assigned before Value in the initializer, so a start value above the
    ''' default maximum of 100 is accepted.
    ''' </summary>
    Private Shared Function MakeNumber(minimum As Integer, maximum As Integer, value As Integer) As NumericUpDown
        Dim n As New NumericUpDown() With {.Minimum = minimum, .Maximum = maximum, .Value = value, .Width = 66}
        n.Margin = New Padding(0, 2, 4, 0)
        Return n
    End Function

    ''' <summary>
    ''' A workflow belongs to one organization, so any scope change drops the current choice. The
    ''' button is enabled only for organization and team scopes.
    ''' </summary>
    Private Sub ScopeChanged(sender As Object, e As EventArgs)
        SelectedWorkflowId = Nothing
        If _workflowButton IsNot Nothing Then
            _workflowButton.Text = "流程：无"
            Dim scope = SelectedScope()
            _workflowButton.Enabled = (scope IsNot Nothing AndAlso scope.Kind <> "personal")
        End If
    End Sub

    ''' <summary>
    ''' Works out the organization id for the chosen scope and opens the picker for it. An
    ''' organization scope uses its own Id; a team scope uses the OrgId of the matching session
    ''' team.
    ''' </summary>
    Private Sub WorkflowClicked(sender As Object, e As EventArgs)
        Dim scope = SelectedScope()
        If scope Is Nothing OrElse scope.Kind = "personal" Then
            MessageBox.Show(Me, "流程只适用于组织/团队事务，请先选择组织或团队范围。", "流程", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If _workflowRepo Is Nothing Then _workflowRepo = New WorkflowRepository(_config, _session)
        ' Determine org id for the chosen scope
        Dim chosen = SelectedScope()
        Dim orgId As Long = 0
        If chosen IsNot Nothing AndAlso chosen.Kind = "organization" Then
            orgId = chosen.Id
        ElseIf chosen IsNot Nothing AndAlso chosen.Kind = "team" Then
            Dim teamEntry = _session.Teams.FirstOrDefault(Function(x) x.Id = chosen.Id)
            ' A team missing from the session, or one with no OrgId, leaves orgId at 0 and is
            ' rejected by the check below.
            If teamEntry IsNot Nothing Then orgId = teamEntry.OrgId.GetValueOrDefault()
        End If
        If orgId = 0 Then
            MessageBox.Show(Me, "无法确定组织，请先选择组织或团队事务。", "流程", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Using pick As New WorkflowPickForm(_workflowRepo, orgId)
            ' Closing the picker with anything other than OK keeps the earlier SelectedWorkflowId
            ' and button text.
            If pick.ShowDialog(Me) <> DialogResult.OK Then Return
            SelectedWorkflowId = pick.SelectedWorkflowId
            _workflowButton.Text = If(SelectedWorkflowId.HasValue, "流程：已选择", "流程：无")
        End Using
    End Sub

    ''' <summary>
    ''' For a new item the due time defaults to 18:00 today, or 18:00 tomorrow if that has passed.
    ''' For example, opening at 19:30 gives tomorrow 18:00, while opening at 17:59 gives today
    ''' 18:00.
    ''' </summary>
    Private Sub Populate(task As TaskItem)
        If task Is Nothing Then
            Dim today = DateTime.Today
            Dim due = today.AddHours(18)
            If due <= DateTime.Now Then
                today = DateTime.Today
                today = today.AddDays(1)
                due = today.AddHours(18)
            End If
            ' Both pickers get the same value. One shows only the date and the other only the
            ' time, and SaveClicked joins the date of the first with the time of the second.
            _dueDate.Value = due
            _dueTime.Value = due
            _statusLabel.Text = "新建后状态：待处理"
            ' Checked was set in the initializer before any handler was attached, so no event
            ' fired. This call enables the due pickers for the new-item default.
            DueCheckChanged(Me, EventArgs.Empty)
            UpdateTotalLabel()
            Return
        End If

        _titleBox.Text = task.Title
        _detailBox.Text = task.Detail
        ' Clamps Priority into index 0 to 2. For example, Priority 0 or below shows 高, and
        ' Priority 5 shows 低.
        _priorityCombo.SelectedIndex = Math.Min(2, Math.Max(0, task.Priority - 1))
        ' Any scope value other than team or organization is treated as personal.
        Dim scope As String = If(task.Scope = "team", "team", If(task.Scope = "organization", "organization", "personal"))
        Dim referenceId As Long = If(task.Scope = "team", task.TeamId.GetValueOrDefault(), If(task.Scope = "organization", task.OrgId.GetValueOrDefault(), 0))
        ' The personal option matches without an Id check. Organization and team options must also
        ' match the item's TeamId or OrgId, with null read as 0.
        Dim scopeIndex = _scopeOptions.FindIndex(Function(x) x.Kind = scope AndAlso (x.Kind = "personal" OrElse x.Id = referenceId))
        ' If the item's organization or team is not in this session, the first option is shown
        ' instead, and saving then stores that scope. An empty list is left with nothing selected.
        If _scopeCombo.Items.Count > 0 Then _scopeCombo.SelectedIndex = If(scopeIndex >= 0, scopeIndex, 0)
        _statusLabel.Text = $"当前状态：{task.StatusText}（通过「处理」变更）"
        _repeat.Value = If(task.RepeatRemindMinutes.HasValue, task.RepeatRemindMinutes.Value, 0)

        If task.DueAt.HasValue Then
            _dueCheck.Checked = True
            _dueDate.Value = task.DueAt.Value.Date
            ' Only the time of day is read back from this picker, so the date part is today.
            _dueTime.Value = DateTime.Today.Add(task.DueAt.Value.TimeOfDay)
            ' Splits the stored minutes into days, hours and minutes. For example, 1500 gives 1
            ' day (1500 \ 1440), 1 hour ((1500 mod 1440) \ 60) and 0 minutes. Negative values
            ' become 0, and more than 365 days is capped at 365.
            Dim before = Math.Max(0, task.RemindBeforeMinutes)
            _days.Value = Math.Min(_days.Maximum, before \ 1440)
            _hours.Value = Math.Min(_hours.Maximum, (before Mod 1440) \ 60)
            _minutes.Value = Math.Min(_minutes.Maximum, before Mod 60)
        Else
            _dueCheck.Checked = False
        End If
        ' Called explicitly because assigning an unchanged Checked value raises no CheckedChanged
        ' event, which would leave the pickers in their initial disabled state.
        DueCheckChanged(Me, EventArgs.Empty)
        UpdateTotalLabel()
    End Sub

    ''' <summary>
    ''' The repeat interval is switched together with the due fields, since it only matters when a
    ''' due time is set.
    ''' </summary>
    Private Sub DueCheckChanged(sender As Object, e As EventArgs)
        Dim isEnabled = _dueCheck.Checked
        _dueDate.Enabled = isEnabled
        _dueTime.Enabled = isEnabled
        _days.Enabled = isEnabled
        _hours.Enabled = isEnabled
        _minutes.Enabled = isEnabled
        _repeat.Enabled = isEnabled
    End Sub

    Private Sub RemindValueChanged(sender As Object, e As EventArgs)
        UpdateTotalLabel()
    End Sub

    Private Sub UpdateTotalLabel()
        ' Skips the update if the label has not been created yet.
        If _totalLabel Is Nothing Then Return
        _totalLabel.Text = $"合计提前 {TaskItem.FormatMinutes(TotalRemindMinutes())}"
    End Sub

    Private Function TotalRemindMinutes() As Integer
        ' For example, 1 day, 2 hours and 15 minutes gives 1440 + 120 + 15 = 1575.
        Return CInt(_days.Value) * 1440 + CInt(_hours.Value) * 60 + CInt(_minutes.Value)
    End Function

    Private Function SelectedScope() As ScopeOption
        ' SelectedIndex is -1 when the option list is empty or nothing is selected, and the result
        ' is then Nothing.
        If _scopeCombo.SelectedIndex < 0 OrElse _scopeCombo.SelectedIndex >= _scopeOptions.Count Then Return Nothing
        Return _scopeOptions(_scopeCombo.SelectedIndex)
    End Function

    ''' <summary>
    ''' Validates, builds Result and closes with OK. An empty title or a declined overdue prompt
    ''' returns early, leaving the dialog open and Result unchanged.
    ''' </summary>
    Private Sub SaveClicked(sender As Object, e As EventArgs)
        Dim title = _titleBox.Text.Trim()
        If title.Length = 0 Then
            MessageBox.Show(Me, "请填写事务标题。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
            _titleBox.Focus()
            Return
        End If

        Dim due As DateTime? = Nothing
        If _dueCheck.Checked Then
            ' Joins the date from one picker with the time of day from the other.
            due = _dueDate.Value.Date.Add(_dueTime.Value.TimeOfDay)
            ' A due time in the past asks for confirmation, with No as the default button. Editing
            ' an item whose status is "done" skips the prompt.
            If due.Value < DateTime.Now AndAlso (_original Is Nothing OrElse _original.Status <> "done") Then
                If MessageBox.Show(Me, "截止时间已经过去，保存后会立即进入提醒。是否继续？", "TxnFlow", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
            End If
        End If

        Dim chosenScope = SelectedScope()
        ' The chosen option is matched again against the session lists. If neither a team nor an
        ' organization is found, the item is saved as personal with null team and organization
        ' ids.
        Dim team = If(chosenScope IsNot Nothing AndAlso chosenScope.Kind = "team", _session.Teams.FirstOrDefault(Function(x) x.Id = chosenScope.Id), Nothing)
        Dim organization = If(chosenScope IsNot Nothing AndAlso chosenScope.Kind = "organization", _session.Organizations.FirstOrDefault(Function(x) x.Id = chosenScope.Id), Nothing)
        Dim scope As String = If(team IsNot Nothing, "team", If(organization IsNot Nothing, "organization", "personal"))
        Dim repeatMinutes As Integer? = Nothing
        If _repeat.Value > 0 Then repeatMinutes = CInt(_repeat.Value)

        Result = New TaskItem() With {
            .Id = If(_original Is Nothing, 0, _original.Id),
            .Title = title,
            .Detail = _detailBox.Text.Trim(),
            .Priority = _priorityCombo.SelectedIndex + 1,
            .Scope = scope,
            .TeamId = If(team IsNot Nothing, CType(team.Id, Long?), Nothing),
            .TeamName = If(team Is Nothing, "", team.Name),
            .OrgId = If(organization IsNot Nothing, CType(organization.Id, Long?), Nothing),
            .OrgName = If(organization Is Nothing, "", organization.Name),
            .Status = If(_original Is Nothing, "todo", _original.Status),
            .OwnerId = If(_original Is Nothing, _session.UserId, _original.OwnerId),
            .OwnerName = If(_original Is Nothing, _session.DisplayName, _original.OwnerName),
            .HandlerId = If(_original Is Nothing, CType(_session.UserId, Long?), _original.HandlerId),
            .HandlerName = If(_original Is Nothing, _session.DisplayName, _original.HandlerName),
            .LastProcessedAt = If(_original Is Nothing, Nothing, _original.LastProcessedAt),
            .DueAt = due,
            .RemindBeforeMinutes = If(due.HasValue, TotalRemindMinutes(), 0),
            .RepeatRemindMinutes = repeatMinutes,
            .NextRemindAt = If(_original Is Nothing, Nothing, _original.NextRemindAt),
            .CreatedAt = If(_original Is Nothing, DateTime.Now, _original.CreatedAt),
            .UpdatedAt = DateTime.Now
        }
        ' The shared copies are written before Close, so code that holds no reference to this
        ' instance can read the last saved item and workflow.
        LastWorkflowId = SelectedWorkflowId
        LastResult = Result
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
