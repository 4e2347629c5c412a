' Dialog for the current user to edit three reminder preferences: check interval, overdue repeat
' interval and snooze length. The constructor builds every control up front, seeding each numeric
' input from the session's current values. Saving sends all three values through the auth service
' first. Only if that call succeeds are they copied into the shared session object and the dialog
' closed with OK. A failure logs the exception, shows its message in the dialog and leaves the
' session unchanged, so the user can retry.
Option Strict On
Option Explicit On

Imports System.Drawing
Imports System.Windows.Forms

#Disable Warning IDE1006 ' Naming Styles

Public Class SettingsForm
    Inherits DpiForm

    Private ReadOnly _auth As AuthService
    Private ReadOnly _session As UserSession

    Private _checkInterval As NumericUpDown
    Private _repeat As NumericUpDown
    Private _snooze As NumericUpDown
    Private _errorLabel As Label
    Private _saveButton As Button
    ''' <summary>
    ''' Set for the whole time a save is in flight, so a second click or Enter press is ignored
    ''' while the update is awaited.
    ''' </summary>
    Private _busy As Boolean

    Public Sub New(auth As AuthService, session As UserSession)
        _auth = auth
        _session = session
        InitializeUi()
    End Sub

    Private Sub InitializeUi()
        SuspendLayout()
        ' Automatic scaling is off, so every size and position below is a fixed pixel value.
        AutoScaleMode = AutoScaleMode.None
        Text = "提醒设置"
        Font = UiTheme.BaseFont
        BackColor = Color.White
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(500, 370)
        Icon = UiTheme.LoadAppIcon()

        Dim header As New Panel With {
            .Dock = DockStyle.Top,
            .Height = 84,
            .BackColor = Color.FromArgb(245, 248, 253),
            .Padding = New Padding(22, 14, 22, 8)
        }
        header.Controls.Add(New Label With {.Text = "提醒设置", .Font = UiTheme.TitleFont,
                                            .ForeColor = UiTheme.TextPrimary, .AutoSize = True, .Location = New Point(20, 12)})
        header.Controls.Add(New Label With {
                                            .Text = $"当前用户：{_session.DisplayName}（{_session.TeamDisplay}）",
            .ForeColor = UiTheme.TextMuted,
            .Font = UiTheme.SmallFont,
            .AutoSize = True,
            .Location = New Point(23, 52)
        })

        Dim table As New TableLayoutPanel With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .ColumnCount = 2,
            .Padding = New Padding(22, 16, 22, 4)
        }
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 150))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        ' Allowed ranges are 10–300 seconds for the check interval and 1–1440 minutes (one day)
        ' for repeat and snooze.
        _checkInterval = AddNumberRow(table, 0, "检查间隔（秒）", 10, 300, _session.CheckIntervalSeconds)
        _repeat = AddNumberRow(table, 1, "逾期重复提醒（分钟）", 1, 1440, _session.RepeatRemindMinutes)
        _snooze = AddNumberRow(table, 2, "稍后提醒（分钟）", 1, 1440, _session.SnoozeMinutes)

        Dim note As New Label With {
            .Text = "说明：检查间隔越小提醒越及时；逾期重复提醒可在单个事务里用「重复间隔」覆盖；稍后提醒用于提醒窗口的延后按钮。",
            .Dock = DockStyle.Top,
            .Height = 64,
            .Padding = New Padding(24, 8, 24, 0),
            .ForeColor = UiTheme.TextMuted,
            .Font = UiTheme.SmallFont
        }
        _errorLabel = New Label With {.Dock = DockStyle.Top, .Height = 34,
                                      .Padding = New Padding(24, 0, 24, 0),
                                      .ForeColor = UiTheme.Danger, .Font = UiTheme.SmallFont}
        Dim buttons As New FlowLayoutPanel With {
            .Dock = DockStyle.Bottom,
            .FlowDirection = FlowDirection.RightToLeft,
            .Height = 54,
            .Padding = New Padding(22, 8, 22, 12)
        }
        Dim cancelBtn As New Button With {.Text = "取消", .Width = 88, .Height = 34,
                                          .FlatStyle = FlatStyle.System, .Margin = New Padding(10, 0, 0, 0),
                                          .DialogResult = System.Windows.Forms.DialogResult.Cancel}
        _saveButton = New Button With {.Text = "保存设置", .Width = 110, .Height = 34,
                                       .BackColor = UiTheme.Accent, .ForeColor = Color.White,
                                       .FlatStyle = FlatStyle.Flat, .Margin = New Padding(0)}
        _saveButton.FlatAppearance.BorderSize = 0
        AddHandler _saveButton.Click, AddressOf SaveClicked
        buttons.Controls.Add(cancelBtn)
        buttons.Controls.Add(_saveButton)

        ' Later-added controls dock first, so top-docked controls stack from the top in the order
        ' header, table, note, error label, with the buttons along the bottom.
        Controls.Add(_errorLabel)
        Controls.Add(note)
        Controls.Add(table)
        Controls.Add(header)
        Controls.Add(buttons)
        ' Enter triggers save. Esc uses the cancel button, whose Cancel result closes the dialog
        ' without saving.
        AcceptButton = _saveButton
        CancelButton = cancelBtn
        ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Puts the caption in column 0 and the input in column 1 of the given row. The stored value is
    ''' clamped into range because NumericUpDown rejects an out-of-range Value; for example, a
    ''' session interval of 5 shows as 10. Minimum and Maximum are set before Value so the clamped
    ''' value always fits.
    ''' </summary>
    Private Shared Function AddNumberRow(table As TableLayoutPanel, row As Integer, label As String, minimum As Integer, maximum As Integer, value As Integer, Optional increment As Integer = 1) As NumericUpDown
        table.Controls.Add(New Label With {.Text = label, .AutoSize = True, .ForeColor = UiTheme.TextMuted,
                                           .Margin = New Padding(0, 9, 8, 0)}, 0, row)
        Dim numeric As New NumericUpDown With {.Minimum = minimum, .Maximum = maximum,
                                               .Value = Math.Min(maximum, Math.Max(minimum, value)),
                                               .Increment = increment,
                                               .Width = 110}
        numeric.Margin = New Padding(0, 6, 0, 8)
        table.Controls.Add(numeric, 1, row)
        Return numeric
    End Function

    Private Async Sub SaveClicked(sender As Object, e As EventArgs)
        If _busy Then Return
        _busy = True
        _saveButton.Enabled = False
        _errorLabel.Text = ""
        Try
            Dim interval As Integer = Convert.ToInt32(_checkInterval.Value)
            Dim repeat As Integer = Convert.ToInt32(_repeat.Value)
            Dim snooze As Integer = Convert.ToInt32(_snooze.Value)
            ' The service takes the values in the order repeat, snooze, interval, which differs
            ' from the field order on the form.
            Await _auth.UpdatePreferencesAsync(_session.UserId, repeat, snooze, interval)
            ' The session is changed only after the persisted update succeeds, so it never holds
            ' values that failed to save.
            _session.CheckIntervalSeconds = interval
            _session.RepeatRemindMinutes = repeat
            _session.SnoozeMinutes = snooze
            DialogResult = System.Windows.Forms.DialogResult.OK
            Close()
        Catch ex As Exception
            Logging.WriteError("保存提醒设置失败", ex)
            _errorLabel.Text = "保存失败：" & ex.Message
        Finally
            _busy = False
            _saveButton.Enabled = True
        End Try
    End Sub
End Class
