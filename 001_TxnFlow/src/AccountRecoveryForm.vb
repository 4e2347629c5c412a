''' <summary>
''' A fixed-size dialog that recovers either a username or a password by email, with the mode fixed
''' at construction deciding which fields and buttons are active. The constructor stores the
''' AuthService and mode, then builds the whole interface in code. In password mode the user first
''' requests a verification code with the send button, then submits that code with a new password
''' typed twice. In username mode only the email is read, and submitting asks the service to mail a
''' reminder. Both handlers await the service and show any exception message in an inline label; a
''' successful submit shows a message box and closes the dialog.
''' </summary>
Public Class AccountRecoveryForm

    Public Enum RecoveryMode
        Username
        Password
    End Enum

    Private ReadOnly _auth As AuthService
    Private ReadOnly _mode As RecoveryMode
    ''' <summary>
    ''' Stops SubmitClicked from running again while an awaited service call is still pending; only
    ''' SubmitClicked sets and clears it.
    ''' </summary>
    Private _busy As Boolean

    Public Sub New(auth As AuthService, mode As RecoveryMode)
        _auth = auth
        _mode = mode
        ' InitializeUi reads _mode throughout, so the mode must be assigned before this call.
        InitializeUi()
    End Sub

    Private Sub InitializeUi()
        SuspendLayout()
        AutoScaleMode = AutoScaleMode.None
        Text = If(_mode = RecoveryMode.Username, "找回用户名 - TxnFlow", "邮箱重置密码 - TxnFlow")
        Font = UiTheme.BaseFont
        BackColor = Color.White
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        ' Password mode is 100 pixels taller (520 against 420).
        ClientSize = New Size(480, If(_mode = RecoveryMode.Password, 520, 420))
        Icon = UiTheme.LoadAppIcon()

        Dim header As New Panel With {.Dock = DockStyle.Top, .Height = 82, .BackColor = UiTheme.AccentDark}
        header.Controls.Add(New Label With {.Text = If(_mode = RecoveryMode.Username, "找回用户名", "邮箱重置密码"),
                                             .ForeColor = Color.White,
                                             .Font = New Font("Microsoft YaHei UI", 17, FontStyle.Bold),
                                             .AutoSize = True,
                                             .Location = New Point(26, 14)})
        header.Controls.Add(New Label With {.Text = "每个邮箱只能绑定一个账号",
                                             .ForeColor = Color.FromArgb(215, 230, 255),
                                             .Font = UiTheme.SmallFont,
                                             .AutoSize = True,
                                             .Location = New Point(29, 50)})

        Dim body As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(30, 16, 30, 12)}
        Dim table As New TableLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True, .ColumnCount = 2, .RowCount = 5}
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 82))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        _emailBox = AddField(table, "QQ 邮箱", 0, 100)
        _codeBox = AddField(table, "验证码", 1, 10)
        _passwordBox = AddField(table, "新密码", 2, 100, True)
        _confirmBox = AddField(table, "确认密码", 3, 100, True)
        ' In username mode these boxes stay on screen but are disabled, and SubmitClicked reads
        ' only the email.
        _codeBox.Enabled = _mode = RecoveryMode.Password
        _passwordBox.Enabled = _mode = RecoveryMode.Password
        _confirmBox.Enabled = _mode = RecoveryMode.Password
        Dim showPassword As New CheckBox With {.Text = "显示密码", .AutoSize = True, .ForeColor = UiTheme.TextMuted, .Margin = New Padding(0, 4, 0, 0)}
        ' Unchecking masks the boxes again because masking is set to the inverse of Checked; the
        ' code box is never masked.
        AddHandler showPassword.CheckedChanged, Sub(s, e)
                                                    _passwordBox.UseSystemPasswordChar = Not showPassword.Checked
                                                    _confirmBox.UseSystemPasswordChar = Not showPassword.Checked
                                                End Sub
        table.Controls.Add(showPassword, 1, 4)

        _errorLabel = New Label With {.Dock = DockStyle.Top, .Height = 38, .ForeColor = UiTheme.Danger, .Font = UiTheme.SmallFont, .TextAlign = ContentAlignment.MiddleLeft}
        ' With right-to-left flow, the first control added sits at the right edge, so Cancel is
        ' rightmost, then submit, then the send-code button.
        Dim footer As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 52, .Padding = New Padding(0, 8, 0, 0)}
        Dim cancel As New Button With {.Text = "取消", .Width = 84, .Height = 34, .FlatStyle = FlatStyle.Flat, .Margin = New Padding(10, 0, 0, 0), .DialogResult = DialogResult.Cancel}
        _submitButton = New Button With {.Text = If(_mode = RecoveryMode.Username, "发送用户名", "重置密码"), .Width = 120, .Height = 34, .BackColor = UiTheme.Accent, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Margin = New Padding(0)}
        _submitButton.FlatAppearance.BorderSize = 0
        AddHandler _submitButton.Click, AddressOf SubmitClicked
        _sendButton = New Button With {.Text = "发送验证码", .Width = 110, .Height = 34, .FlatStyle = FlatStyle.Flat, .Margin = New Padding(10, 0, 0, 0)}
        AddHandler _sendButton.Click, AddressOf SendCodeClicked
        _sendButton.Visible = _mode = RecoveryMode.Password
        footer.Controls.Add(cancel)
        footer.Controls.Add(_submitButton)
        footer.Controls.Add(_sendButton)

        ' WinForms docks controls in reverse order of addition. So the table takes the top first,
        ' the footer takes the bottom, and the error label stacks just under the table; the header
        ' likewise takes the top before the body fills the rest.
        body.Controls.Add(_errorLabel)
        body.Controls.Add(footer)
        body.Controls.Add(table)
        Controls.Add(body)
        Controls.Add(header)
        ' Enter triggers submit, and Esc closes the dialog through the Cancel button's
        ' DialogResult.
        AcceptButton = _submitButton
        CancelButton = cancel
        _emailBox.TabIndex = 0
        _sendButton.TabIndex = 1
        _codeBox.TabIndex = 2
        _passwordBox.TabIndex = 3
        _confirmBox.TabIndex = 4
        showPassword.TabIndex = 5
        _submitButton.TabIndex = 6
        cancel.TabIndex = 7
        ' Focus is set on Shown because a control cannot take focus before the form is visible.
        AddHandler Shown, Sub(s, e) _emailBox.Focus()
        ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Puts a muted caption in column 0 and a filling TextBox in column 1 of the given row, and
    ''' returns the box so the caller can keep it; maxLength caps input, for example 10 characters
    ''' for the code.
    ''' </summary>
    Private Shared Function AddField(table As TableLayoutPanel, label As String, row As Integer, maxLength As Integer, Optional password As Boolean = False) As TextBox
        table.Controls.Add(New Label With {.Text = label, .AutoSize = True, .ForeColor = UiTheme.TextMuted, .Margin = New Padding(0, 10, 8, 0)}, 0, row)
        Dim box As New TextBox With {.Dock = DockStyle.Fill, .MaxLength = maxLength, .UseSystemPasswordChar = password, .Margin = New Padding(0, 6, 0, 10), .Font = UiTheme.BaseFont}
        table.Controls.Add(box, 1, row)
        Return box
    End Function

    ''' <summary>
    ''' The email is passed exactly as typed, and any validation is left to the service. Success
    ''' switches the label to the success colour; a failure shows the exception message in the
    ''' danger colour.
    ''' </summary>
    Private Async Sub SendCodeClicked(sender As Object, e As EventArgs)
        Try
            _errorLabel.Text = ""
            Await _auth.SendPasswordResetCodeAsync(_emailBox.Text)
            _errorLabel.ForeColor = UiTheme.Success
            _errorLabel.Text = "验证码已发送到邮箱，10 分钟内有效。"
        Catch ex As Exception
            _errorLabel.ForeColor = UiTheme.Danger
            _errorLabel.Text = "发送失败：" & ex.Message
        End Try
    End Sub

    Private Async Sub SubmitClicked(sender As Object, e As EventArgs)
        ' This is checked before any await, so a second Enter press or click during a pending
        ' request is ignored.
        If _busy Then Return
        _busy = True
        _submitButton.Enabled = False
        ' The colour is reset here because SendCodeClicked may have left the label in the success
        ' colour.
        _errorLabel.ForeColor = UiTheme.Danger
        _errorLabel.Text = ""
        Try
            If _mode = RecoveryMode.Username Then
                Await _auth.SendUsernameReminderAsync(_emailBox.Text)
                MessageBox.Show(Me, "用户名已发送到该邮箱，请查收。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                ' The mismatch check runs before any service call. Returning inside Try still runs
                ' Finally, which re-enables the button.
                If _passwordBox.Text <> _confirmBox.Text Then
                    _errorLabel.Text = "两次输入的密码不一致。"
                    Return
                End If
                Await _auth.ResetPasswordByEmailAsync(_emailBox.Text, _codeBox.Text, _passwordBox.Text)
                MessageBox.Show(Me, "密码已重置，请使用新密码登录。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            ' Close is reached only after the service call succeeds and the message box is
            ' dismissed.
            Close()
        Catch ex As Exception
            ' On failure the dialog stays open with its fields intact, so the user can retry.
            _errorLabel.Text = "操作失败：" & ex.Message
        Finally
            _busy = False
            _submitButton.Enabled = True
        End Try
    End Sub
End Class
