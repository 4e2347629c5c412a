' Modal dialog that records one processing step on a task. The header shows the task's title,
' scope, owner, status, due time and last handler. The body collects step text and a result
' status. Save sends these to the repository's AddStepAsync. Defer opens a nested DeferForm.
' Either path stores the returned task in UpdatedTask and closes with OK, so a caller should read
' UpdatedTask only after an OK result. Cancel leaves it Nothing.
Imports System.ComponentModel

Public Class ProcessForm
    Inherits DpiForm

    Private ReadOnly _repo As TaskRepository
    Private ReadOnly _task As TaskItem
    Private ReadOnly _session As UserSession
    Private _contentBox As TextBox
    Private _statusCombo As ComboBox
    Private _errorLabel As Label
    Private _saveButton As Button
    ''' <summary>
    ''' Set while a save is awaiting, so repeated clicks or Enter presses are ignored until the save
    ''' finishes.
    ''' </summary>
    Private _busy As Boolean

    ''' <summary>
    ''' Hidden from designer serialization because the property is only set at run time, on the OK
    ''' paths.
    ''' </summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property UpdatedTask As TaskItem

    Public Sub New(repo As TaskRepository, task As TaskItem, session As UserSession)
        _repo = repo
        _task = task
        _session = session
        InitializeUi()
    End Sub

    Private Sub InitializeUi()
        SuspendLayout()
        ' Automatic scaling is off, so the fixed pixel sizes below are used exactly as written.
        AutoScaleMode = AutoScaleMode.None
        Text = "处理事务"
        Font = UiTheme.BaseFont
        BackColor = Color.White
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(560, 520)
        Icon = UiTheme.LoadAppIcon()

        Dim headerPanel As New Panel With {
            .Dock = DockStyle.Top,
            .Height = 132,
            .BackColor = Color.FromArgb(245, 248, 253),
            .Padding = New Padding(22, 14, 22, 8)
        }

        Dim titleLabel As New Label With {
            .Text = _task.Title,
            .Font = UiTheme.TitleFont,
            .ForeColor = UiTheme.TextPrimary,
            .AutoSize = False,
            .Dock = DockStyle.Top,
            .Height = 36,
            .AutoEllipsis = True
        }

        Dim infoLabel As New Label With {
            .Text = $"类型：{_task.ScopeText}    创建人：{_task.OwnerName}    当前状态：{_task.StatusText}    " &
                    $"截止：{If(_task.DueAt.HasValue, _task.DueAt.Value.ToString("yyyy-MM-dd HH:mm"), "无")}",
            .Font = UiTheme.SmallFont,
            .ForeColor = UiTheme.TextMuted,
            .AutoSize = False,
            .Dock = DockStyle.Bottom,
            .Height = 44,
            .TextAlign = ContentAlignment.TopLeft
        }

        Dim lastProcLabel As New Label With {
            .Text = $"最后处理：{_task.HandlerDisplay}  {_task.LastProcessedText}",
            .Font = UiTheme.SmallFont,
            .ForeColor = UiTheme.TextMuted,
            .AutoSize = False,
            .Dock = DockStyle.Bottom,
            .Height = 20
        }
        ' Docked controls are laid out from the last added to the first. TitleLabel therefore
        ' takes the top edge, lastProcLabel the bottom edge, and infoLabel sits just above it.
        headerPanel.Controls.Add(infoLabel)
        headerPanel.Controls.Add(lastProcLabel)
        headerPanel.Controls.Add(titleLabel)

        Dim bodyPanel As New Panel With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(22, 14, 22, 10),
            .BackColor = Color.White
        }

        Dim contentLabel As New Label With {
            .Text = "处理步骤 *（本次做了什么、结果如何）",
            .AutoSize = True,
            .ForeColor = UiTheme.TextMuted,
            .Dock = DockStyle.Top,
            .Height = 24
        }

        _contentBox = New TextBox With {
            .Multiline = True,
            .ScrollBars = ScrollBars.Vertical,
            .AcceptsReturn = True,
            .MaxLength = 1000,
            .Dock = DockStyle.Top,
            .Height = 170,
            .Font = UiTheme.BaseFont
        }

        Dim statusPanel As New Panel With {
            .Dock = DockStyle.Top,
            .Height = 58,
            .Padding = New Padding(0, 10, 0, 0)
        }

        Dim statusLabel As New Label With {
            .Text = "处理结果状态",
            .AutoSize = True,
            .ForeColor = UiTheme.TextMuted,
            .Location = New Point(0, 14)
        }
        statusPanel.Controls.Add(statusLabel)

        _statusCombo = New ComboBox With {
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Width = 140,
            .Font = UiTheme.BaseFont,
            .Location = New Point(110, 10)
        }
        _statusCombo.Items.AddRange(New Object() {"待处理", "进行中", "已完成"})
        _statusCombo.SelectedIndex =
            If(_task.Status = "todo", 1,
                If(_task.Status = "done", 2, 1))
        statusPanel.Controls.Add(_statusCombo)

        _errorLabel = New Label With {
            .Dock = DockStyle.Top,
            .Height = 34,
            .ForeColor = UiTheme.Danger,
            .Font = UiTheme.SmallFont
        }

        Dim handlerLabel As New Label With {
            .Text = $"处理人：{_session.DisplayName}（{_session.TeamDisplay}）　处理时间由系统自动记录",
            .Dock = DockStyle.Top,
            .Height = 30,
            .ForeColor = UiTheme.TextMuted,
            .Font = UiTheme.SmallFont
        }

        ' Added in reverse of the visual order, so contentLabel ends up topmost and handlerLabel
        ' lowest among the top-docked controls.
        bodyPanel.Controls.Add(handlerLabel)
        bodyPanel.Controls.Add(_errorLabel)
        bodyPanel.Controls.Add(statusPanel)
        bodyPanel.Controls.Add(_contentBox)
        bodyPanel.Controls.Add(contentLabel)

        Dim footerPanel As New FlowLayoutPanel With {
            .Dock = DockStyle.Bottom,
            .FlowDirection = FlowDirection.RightToLeft,
            .Height = 54,
            .Padding = New Padding(22, 8, 22, 12),
            .BackColor = Color.White
        }

        ' Its DialogResult closes the dialog without a handler, and as CancelButton it also
        ' answers Esc.
        Dim cancelBtn As New Button With {
            .Text = "取消",
            .Width = 88,
            .Height = 34,
            .FlatStyle = FlatStyle.System,
            .Margin = New Padding(10, 0, 0, 0),
            .DialogResult = DialogResult.Cancel
        }

        ' It has no DialogResult, so the dialog closes only after SaveClicked's await succeeds.
        _saveButton = New Button With {
            .Text = "保存处理记录",
            .Width = 126,
            .Height = 34,
            .BackColor = UiTheme.Accent,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Margin = New Padding(0)
        }
        _saveButton.FlatAppearance.BorderSize = 0
        AddHandler _saveButton.Click, AddressOf SaveClicked

        Dim deferButton As New Button With {
            .Text = "延后处理",
            .Width = 100,
            .Height = 34,
            .FlatStyle = FlatStyle.System,
            .Margin = New Padding(10, 0, 0, 0)
        }
        AddHandler deferButton.Click, AddressOf DeferClicked

        footerPanel.Controls.Add(cancelBtn)
        footerPanel.Controls.Add(_saveButton)
        footerPanel.Controls.Add(deferButton)

        ' BodyPanel is added first so it is docked last and fills the space left between the
        ' header and the footer.
        Controls.Add(bodyPanel)
        Controls.Add(footerPanel)
        Controls.Add(headerPanel)

        ' Enter inside the multiline content box inserts a newline because AcceptsReturn is set.
        ' Elsewhere, Enter triggers Save.
        AcceptButton = _saveButton
        CancelButton = cancelBtn
        ' Focus is set on Shown because a control cannot take focus before the form is visible.
        AddHandler Shown, Sub(s, e)
                              _contentBox.Focus()
                          End Sub

        ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Opens DeferForm owned by this dialog. Only on its OK result does this dialog adopt its
    ''' updated task and close with OK. Otherwise this dialog stays open.
    ''' </summary>
    Private Sub DeferClicked(sender As Object, e As EventArgs)
        Using dlg As New DeferForm(_repo, _task, _session)
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                UpdatedTask = dlg.UpdatedTask
                DialogResult = DialogResult.OK
                Close()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Async Sub event handler. The _busy flag and the disabled button together block a second
    ''' submission during the await.
    ''' </summary>
    Private Async Sub SaveClicked(sender As Object, e As EventArgs)
        If _busy Then Return
        Dim content = _contentBox.Text.Trim()
        ' Because the text is trimmed, whitespace-only input is rejected here as empty.
        If content.Length = 0 Then
            _errorLabel.Text = "请填写处理步骤内容。"
            _contentBox.Focus()
            Return
        End If
        Dim newStatus As String
        ' Reverse of the mapping used when the combo is filled. Case Else covers index 1 and an
        ' unselected -1, both saved as "doing".
        Select Case _statusCombo.SelectedIndex
            Case 0
                newStatus = "todo"
            Case 2
                newStatus = "done"
            Case Else
                newStatus = "doing"
        End Select

        _busy = True
        _saveButton.Enabled = False
        _errorLabel.Text = ""
        Try
            ' Setting DialogResult after the await closes the modal dialog. Close is a further
            ' explicit request.
            UpdatedTask = Await _repo.AddStepAsync(_task.Id, content, newStatus)
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            Logging.WriteError("保存处理步骤失败", ex)
            _errorLabel.Text = "保存失败：" & ex.Message
        Finally
            _busy = False
            _saveButton.Enabled = True
        End Try
    End Sub
End Class
