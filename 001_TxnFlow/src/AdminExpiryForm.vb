' Modal dialog that edits one administrator's expiry: either permanent (no expiry) or a future
' date and time picked to the minute. The constructor builds every control from the given user.
' The checkbox switches the picker on or off, and the save handler validates the choice and
' publishes it through the shared LastExpiresAt before closing with OK. Callers show the dialog
' and read LastExpiresAt only when the result is OK, because cancelling leaves it as any earlier
' use set it.
Imports System.Drawing
Imports System.Windows.Forms

Public Class AdminExpiryForm
    Inherits DpiForm

    ''' <summary>
    ''' Source of the initial state; it is read only while the UI is built and never changed here.
    ''' </summary>
    Private ReadOnly _admin As UserInfo
    Private _permanentCheck As CheckBox
    Private _picker As DateTimePicker
    Private _errorLabel As Label
    Private _saveButton As Button

    ' 回传给调用方：Nothing = 长期有效，否则为到期时间。
    Public Shared Property LastExpiresAt As DateTime?

    Public Sub New(admin As UserInfo)
        _admin = admin
        InitializeUi()
    End Sub

    Private Sub InitializeUi()
        SuspendLayout()
        AutoScaleMode = AutoScaleMode.None
        Text = "设置有效期"
        Font = UiTheme.BaseFont
        BackColor = Color.White
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(460, 300)
        Icon = UiTheme.LoadAppIcon()

        Dim title As New Label With {
            .Text = $"管理员：{_admin.DisplayName}（{_admin.Username}）",
            .Font = UiTheme.BoldFont,
            .AutoSize = True,
            .Location = New Point(24, 20)
        }
        Controls.Add(title)

        ' Starts checked exactly when the admin has no expiry value. Checked is set in the
        ' initializer before the handler is attached, so the handler cannot run while _picker is
        ' still Nothing.
        _permanentCheck = New CheckBox With {
            .Text = "长期有效（不过期）",
            .AutoSize = True,
            .Location = New Point(26, 64),
            .Checked = Not _admin.AdminExpiresAt.HasValue
        }
        AddHandler _permanentCheck.CheckedChanged, Sub(s, e) _picker.Enabled = Not _permanentCheck.Checked

        ' Starts at the stored expiry if it is still in the future, otherwise at one year from
        ' now. For example, an expiry that passed yesterday opens showing today plus one year, so
        ' saving it unchanged passes the check in SaveClicked.
        _picker = New DateTimePicker With {
            .Format = DateTimePickerFormat.Custom,
            .CustomFormat = "yyyy-MM-dd HH:mm",
            .Location = New Point(26, 100),
            .Width = 260,
            .Value = If(_admin.AdminExpiresAt.HasValue AndAlso _admin.AdminExpiresAt.Value > DateTime.Now,
                        _admin.AdminExpiresAt.Value, DateTime.Now.AddYears(1)),
            .Enabled = Not _permanentCheck.Checked,
            .Font = UiTheme.BaseFont
        }

        Dim hint As New Label With {
            .Text = "有效期到达后，该管理员及其用户/团队自动变为只读，事务提醒停止。",
            .ForeColor = UiTheme.TextMuted,
            .Font = UiTheme.SmallFont,
            .AutoSize = False,
            .Location = New Point(26, 142),
            .Size = New Size(400, 40)
        }

        _errorLabel = New Label With {
            .ForeColor = UiTheme.Danger,
            .Font = UiTheme.SmallFont,
            .AutoSize = False,
            .Location = New Point(26, 190),
            .Size = New Size(400, 22)
        }

        ' Right-to-left flow puts the first-added Cancel button at the far right, with Save to its
        ' left.
        Dim host As New FlowLayoutPanel With {
            .Dock = DockStyle.Bottom,
            .FlowDirection = FlowDirection.RightToLeft,
            .Height = 56,
            .Padding = New Padding(20, 8, 20, 10)
        }
        Dim cancelBtn As New Button With {.Text = "取消", .Width = 86, .Height = 34,
                                          .FlatStyle = FlatStyle.System, .DialogResult = DialogResult.Cancel,
                                          .Margin = New Padding(10, 0, 0, 0)}
        _saveButton = New Button With {.Text = "保存", .Width = 96, .Height = 34,
                                       .BackColor = UiTheme.Accent, .ForeColor = Color.White,
                                       .FlatStyle = FlatStyle.Flat, .Margin = New Padding(0)}
        _saveButton.FlatAppearance.BorderSize = 0
        AddHandler _saveButton.Click, AddressOf SaveClicked
        host.Controls.Add(cancelBtn)
        host.Controls.Add(_saveButton)
        Controls.Add(_permanentCheck)
        Controls.Add(_picker)
        Controls.Add(hint)
        Controls.Add(_errorLabel)
        Controls.Add(host)

        ' Enter runs the SaveClicked validation. Escape maps to the Cancel button, whose
        ' DialogResult closes the dialog without touching LastExpiresAt.
        AcceptButton = _saveButton
        CancelButton = cancelBtn
        ResumeLayout(True)
    End Sub

    Private Sub SaveClicked(sender As Object, e As EventArgs)
        If _permanentCheck.Checked Then
            LastExpiresAt = Nothing
        Else
            ' A time at or before now is rejected. The message is shown and the dialog stays open,
            ' and DialogResult stays unset so the caller does not get OK.
            If _picker.Value <= DateTime.Now Then
                _errorLabel.Text = "有效期必须晚于当前时间。"
                Return
            End If
            LastExpiresAt = _picker.Value
        End If
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
