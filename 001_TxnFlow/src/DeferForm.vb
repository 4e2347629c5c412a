''' <summary>
''' 延后处理事务的弹窗：选择延后时长 / 截止时间，以及延后方式（顺延截止为推荐）。
''' 自己不操作数据，通过 TaskRepository 写库，UpdatedTask 回传结果。
''' </summary>
Public Class DeferForm
    Inherits DpiForm

    ''' <summary>
    ''' The repository performs every write, and `_task` is the snapshot that fills the header and
    ''' supplies the Id for both repository calls; `_session` is stored but not read anywhere in
    ''' this class.
    ''' </summary>
    Private ReadOnly _repo As TaskRepository
    Private ReadOnly _task As TaskItem
    Private ReadOnly _session As UserSession

    ''' <summary>
    ''' The days, hours and minutes inputs are combined only through `TotalMinutes`, so any new
    ''' duration unit must be added there as well.
    ''' </summary>
    Private _days As NumericUpDown
    Private _hours As NumericUpDown
    Private _minutes As NumericUpDown
    Private _targetLabel As Label
    Private _extendRadio As RadioButton
    Private _pauseRadio As RadioButton
    Private _reasonBox As TextBox
    Private _errorLabel As Label
    Private _saveButton As Button
    Private _cancelDeferButton As Button
    ''' <summary>
    ''' Shared re-entrancy flag for both async handlers; while one repository call is pending, a
    ''' second click on either Save or Cancel Defer returns at once.
    ''' </summary>
    Private _busy As Boolean

    ''' <summary>
    ''' Hidden from designer serialization; it is set only after a repository call succeeds, so
    ''' callers should read it only when the dialog returns OK.
    ''' </summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property UpdatedTask As TaskItem

    ''' <summary>
    ''' The UI is built immediately from `task`, so `task` must be non-null and fully loaded before
    ''' the form is constructed.
    ''' </summary>
    Public Sub New(repo As TaskRepository, task As TaskItem, session As UserSession)
        _repo = repo
        _task = task
        _session = session
        InitializeUi()
    End Sub

    Private Sub InitializeUi()
        SuspendLayout()
        AutoScaleMode = Windows.Forms.AutoScaleMode.None
        Text = "延后处理"
        Font = UiTheme.BaseFont
        BackColor = Color.White
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(620, 450)
        Icon = UiTheme.LoadAppIcon()

        Dim header As New Panel() With {.Dock = DockStyle.Top, .Height = 130, .BackColor = Color.FromArgb(245, 248, 253)}
        Dim titleLabel As New Label() With {
            .Text = _task.Title,
            .Font = UiTheme.TitleFont,
            .ForeColor = UiTheme.TextPrimary,
            .AutoSize = False,
            .Location = New Point(22, 14),
            .Size = New Size(570, 34),
            .AutoEllipsis = True
        }
        Dim metaLabel As New Label() With {
            .Text = $"类型：{_task.ScopeText}    状态：{_task.StatusText}    处理人：{_task.HandlerDisplay}    截止：{If(_task.DueAt.HasValue, _task.DueAt.Value.ToString("yyyy-MM-dd HH:mm"), "无")}",
            .Font = UiTheme.SmallFont,
            .ForeColor = UiTheme.TextMuted,
            .AutoSize = False,
            .Location = New Point(24, 54),
            .Size = New Size(570, 24)
        }
        ' `DeferredUntil.Value` is read only when `IsDeferred` is true, so a task marked deferred
        ' must carry a `DeferredUntil` value or building the form throws.
        Dim deferInfoLabel As New Label() With {
            .Text = If(_task.IsDeferred,
                        $"当前已延后至 {_task.DeferredUntil.Value:yyyy-MM-dd HH:mm}，原因：{If(String.IsNullOrWhiteSpace(_task.DeferReason), "—", _task.DeferReason)}（累计 {_task.DeferCount} 次）",
                        "当前未延后"),
            .Font = UiTheme.SmallFont,
            .ForeColor = If(_task.IsDeferred, UiTheme.AccentDark, UiTheme.TextMuted),
            .AutoSize = False,
            .Location = New Point(24, 84),
            .Size = New Size(570, 34)
        }
        header.Controls.Add(titleLabel)
        header.Controls.Add(metaLabel)
        header.Controls.Add(deferInfoLabel)

        Dim content As New Panel() With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(22, 12, 22, 8),
            .BackColor = Color.White
        }

        ' The defaults give 1 day, 0 hours, 0 minutes, which is 1440 minutes and matches the
        ' "default 1 day" hint; days go up to 365.
        _days = MakeNumber(0, 365, 1)
        _hours = MakeNumber(0, 23, 0)
        _minutes = MakeNumber(0, 59, 0)
        Dim durationRow As New FlowLayoutPanel() With {
            .Dock = DockStyle.Top,
            .Height = 40,
            .WrapContents = False
        }
        durationRow.Controls.Add(New Label() With {
            .Text = "延后时长",
            .AutoSize = True,
            .ForeColor = UiTheme.TextMuted,
            .Width = 70,
            .Margin = New Padding(0, 8, 12, 0)
        })
        durationRow.Controls.Add(_days)
        durationRow.Controls.Add(MakeUnit("天"))
        durationRow.Controls.Add(_hours)
        durationRow.Controls.Add(MakeUnit("小时"))
        durationRow.Controls.Add(_minutes)
        durationRow.Controls.Add(MakeUnit("分"))
        durationRow.Controls.Add(New Label() With {
            .Text = "（默认 1 天）",
            .AutoSize = True,
            .ForeColor = UiTheme.TextMuted,
            .Font = UiTheme.SmallFont,
            .Margin = New Padding(10, 8, 0, 0)
        })

        ' Starts empty and is filled by `UpdateTarget` with the computed target time or a prompt
        ' to enter a positive duration.
        _targetLabel = New Label() With {
            .Text = "",
            .Dock = DockStyle.Top,
            .Height = 32,
            .Padding = New Padding(90, 2, 0, 0),
            .ForeColor = UiTheme.AccentDark,
            .Font = UiTheme.BoldFont
        }

        Dim methodLabel As New Label() With {
            .Text = "延后方式",
            .Dock = DockStyle.Top,
            .Height = 26,
            .ForeColor = UiTheme.TextMuted
        }
        _extendRadio = New RadioButton() With {
            .Text = "顺延截止时间（推荐）：把截止时间改到延后时间，延后后不再算逾期",
            .AutoSize = True,
            .Checked = True,
            .Dock = DockStyle.Top,
            .Padding = New Padding(0, 2, 0, 0)
        }
        _pauseRadio = New RadioButton() With {
            .Text = "仅暂缓处理：截止时间不变，延后期间不提醒、不算逾期；到期后若仍超期会重新逾期",
            .AutoSize = True,
            .Dock = DockStyle.Top,
            .Padding = New Padding(0, 2, 0, 4)
        }

        Dim reasonLabel As New Label() With {
            .Text = "延后原因（建议填写）",
            .Dock = DockStyle.Top,
            .Height = 24,
            .ForeColor = UiTheme.TextMuted,
            .Padding = New Padding(0, 6, 0, 0)
        }
        _reasonBox = New TextBox() With {
            .Dock = DockStyle.Top,
            .Multiline = True,
            .Height = 68,
            .MaxLength = 500,
            .ScrollBars = ScrollBars.Vertical,
            .Font = UiTheme.BaseFont
        }
        SetPlaceholder(_reasonBox, "例如：等待客户回复、材料未到齐、需要外部确认…")
        _errorLabel = New Label() With {
            .Dock = DockStyle.Top,
            .Height = 28,
            .ForeColor = UiTheme.Danger,
            .Font = UiTheme.SmallFont
        }

        ' With Dock=Top, the control added last is docked first and ends up highest, so these adds
        ' run bottom-to-top: `durationRow` shows at the top and `_errorLabel` at the bottom.
        content.Controls.Add(_errorLabel)
        content.Controls.Add(_reasonBox)
        content.Controls.Add(reasonLabel)
        content.Controls.Add(_pauseRadio)
        content.Controls.Add(_extendRadio)
        content.Controls.Add(methodLabel)
        content.Controls.Add(_targetLabel)
        content.Controls.Add(durationRow)

        ' With right-to-left flow, the first control added sits at the far right, so the order is
        ' Cancel (rightmost), then Cancel Defer, then Save.
        Dim actionBar As New FlowLayoutPanel() With {
            .Dock = DockStyle.Bottom,
            .FlowDirection = FlowDirection.RightToLeft,
            .Height = 56,
            .Padding = New Padding(22, 8, 22, 12),
            .BackColor = Color.White
        }
        Dim cancelButton As New Button() With {
            .Text = "取消",
            .Width = 86,
            .Height = 34,
            .FlatStyle = FlatStyle.System,
            .Margin = New Padding(10, 0, 0, 0),
            .DialogResult = DialogResult.Cancel
        }
        _saveButton = New Button() With {
            .Text = "保存延后",
            .Width = 110,
            .Height = 34,
            .BackColor = UiTheme.Accent,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Margin = New Padding(0)
        }
        _saveButton.FlatAppearance.BorderSize = 0
        AddHandler _saveButton.Click, AddressOf SaveClicked
        _cancelDeferButton = New Button() With {
            .Text = "取消延后",
            .Width = 96,
            .Height = 34,
            .FlatStyle = FlatStyle.System,
            .Visible = _task.IsDeferred,
            .Margin = New Padding(10, 0, 0, 0)
        }
        AddHandler _cancelDeferButton.Click, AddressOf CancelDeferClicked
        actionBar.Controls.Add(cancelButton)
        actionBar.Controls.Add(_cancelDeferButton)
        actionBar.Controls.Add(_saveButton)

        ' The Fill panel is added first so it is docked last and takes only the space left between
        ' the header and the action bar.
        Controls.Add(content)
        Controls.Add(actionBar)
        Controls.Add(header)
        ' Enter runs `SaveClicked`; Esc triggers the plain Cancel button, which closes the dialog
        ' through its DialogResult without touching the repository.
        AcceptButton = _saveButton
        Me.CancelButton = cancelButton

        AddHandler _days.ValueChanged, AddressOf DurationChanged
        AddHandler _hours.ValueChanged, AddressOf DurationChanged
        AddHandler _minutes.ValueChanged, AddressOf DurationChanged
        ' The target is based on DateTime.Now, so it is computed again when the form appears to
        ' account for the time that passed since construction.
        AddHandler Shown, Sub()
                              UpdateTarget()
                          End Sub
        UpdateTarget()
        ResumeLayout(True)
    End Sub

    Private Shared Function MakeNumber(minimum As Integer, maximum As Integer, value As Integer) As NumericUpDown
        Dim n As New NumericUpDown() With {
            .Minimum = minimum,
            .Maximum = maximum,
            .Value = value,
            .Width = 66
        }
        n.Margin = New Padding(0, 2, 4, 0)
        Return n
    End Function

    Private Shared Function MakeUnit(text As String) As Label
        Return New Label() With {
            .Text = text,
            .AutoSize = True,
            .ForeColor = UiTheme.TextMuted,
            .Margin = New Padding(0, 7, 12, 0)
        }
    End Function

    ''' <summary>
    ''' Example: 1 day, 2 hours, 30 minutes gives 1440 + 120 + 30 = 1590; the largest value,
    ''' 365*1440 + 23*60 + 59 = 527039, fits in an Integer.
    ''' </summary>
    Private Function TotalMinutes() As Integer
        Return CInt(_days.Value) * 1440 + CInt(_hours.Value) * 60 + CInt(_minutes.Value)
    End Function

    ''' <summary>
    ''' Computed from the local clock on every call, so the time that is saved is taken at click
    ''' time and can be a few minutes later than the preview shown.
    ''' </summary>
    Private Function TargetTime() As DateTime
        Return DateTime.Now.AddMinutes(TotalMinutes())
    End Function

    Private Sub DurationChanged(sender As Object, e As EventArgs)
        UpdateTarget()
    End Sub

    Private Sub UpdateTarget()
        ' Returns quietly if called before `_targetLabel` has been created.
        If _targetLabel Is Nothing Then
            Return
        End If

        Dim minutes = TotalMinutes()
        ' A duration of 0 days, 0 hours and 0 minutes is the only case that reaches this branch,
        ' because every input has a minimum of 0.
        If minutes <= 0 Then
            _targetLabel.Text = "请设置大于 0 的延后时长"
        Else
            _targetLabel.Text = $"延后至：{TargetTime():yyyy-MM-dd HH:mm}（约 {TaskItem.FormatMinutes(minutes)}后）"
        End If
    End Sub

    ''' <summary>
    ''' Async Sub event handler; validation runs before any state changes, so a zero duration only
    ''' shows an error and leaves Save enabled.
    ''' </summary>
    Private Async Sub SaveClicked(sender As Object, e As EventArgs)
        If _busy Then
            Return
        End If

        If TotalMinutes() <= 0 Then
            _errorLabel.Text = "请设置大于 0 的延后时长。"
            Return
        End If

        _busy = True
        _saveButton.Enabled = False
        _errorLabel.Text = ""

        Try
            Dim deferredUntil = TargetTime()
            ' `_extendRadio.Checked` selects the mode: True moves the due time to the deferral
            ' time, False keeps the due time and only pauses reminders and overdue checks; the
            ' reason text is passed through as typed and may be empty.
            UpdatedTask = Await _repo.DeferTaskAsync(_task.Id, deferredUntil, _extendRadio.Checked, _reasonBox.Text)
            ' Setting OK before Close lets the caller tell success from the plain Cancel path and
            ' pick up `UpdatedTask`.
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            Logging.WriteError("延后处理失败", ex)
            _errorLabel.Text = "延后失败：" & ex.Message
        Finally
            ' Runs after both success and failure, so Save is enabled again when an error is
            ' shown.
            _busy = False
            _saveButton.Enabled = True
        End Try
    End Sub

    Private Async Sub CancelDeferClicked(sender As Object, e As EventArgs)
        ' `OrElse` short-circuits, so the confirmation box is not shown while another operation is
        ' in progress.
        If _busy OrElse MessageBox.Show(Me, "确定取消该事务的延后，恢复正常提醒和逾期判断吗？", "取消延后",
                                        MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            Return
        End If

        ' Only `_busy` guards this path; Save stays enabled, but its handler returns early while
        ' the flag is set.
        _busy = True
        Try
            ' On success the repository's returned task replaces `UpdatedTask`, and the dialog
            ' closes with OK just as it does after a save.
            UpdatedTask = Await _repo.CancelDeferAsync(_task.Id)
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            Logging.WriteError("取消延后失败", ex)
            _errorLabel.Text = "取消失败：" & ex.Message
        Finally
            _busy = False
        End Try
    End Sub

End Class
