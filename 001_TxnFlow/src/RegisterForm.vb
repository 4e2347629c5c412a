''' <summary>注册页：昵称、QQ邮箱、用户名、密码、验证码。</summary>
Public Class RegisterForm
    Inherits DpiForm

    ''' <summary>
    ''' Service that performs all three remote steps on this form: sending the code, registering and
    ''' logging in. It is injected through the constructor.
    ''' </summary>
    Private ReadOnly _auth As AuthService
    Private _emailBox, _codeBox As TextBox
    Private _sendCodeButton As Button
    Private _usernameBox, _displayBox, _passwordBox, _confirmBox As TextBox
    Private _errorLabel As Label
    Private _registerButton As Button
    ''' <summary>
    ''' Re-entry guard for RegisterClicked. Enter also triggers the register button through
    ''' AcceptButton, so a second click or keypress while the awaits are pending returns
    ''' immediately.
    ''' </summary>
    Private _busy As Boolean
    ''' <summary>
    ''' Shared across every RegisterForm instance. It is written only after registration and the
    ''' follow-up login both succeed, so a caller that sees DialogResult.OK can read the new session
    ''' here.
    ''' </summary>
    Public Shared Property LastSession As UserSession

    Public Sub New(auth As AuthService)
        _auth = auth
        InitializeUi()
    End Sub

    Private Sub InitializeUi()
        SuspendLayout()
        AutoScaleMode = AutoScaleMode.None
        Text = "注册新账号 - TxnFlow"
        Font = UiTheme.BaseFont
        BackColor = Color.White
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(480, 600)
        Icon = UiTheme.LoadAppIcon()

        Dim top = New Panel With {.Dock = DockStyle.Top, .Height = 82, .BackColor = UiTheme.AccentDark}
        top.Controls.Add(New Label With {.Text = "注册新账号", .ForeColor = Color.White, .Font = New Font("Microsoft YaHei UI", 17, FontStyle.Bold), .AutoSize = True, .Location = New Point(26, 14)})
        top.Controls.Add(New Label With {.Text = "注册后默认个人用户，不加入任何组织或团队", .ForeColor = Color.FromArgb(215, 230, 255), .Font = UiTheme.SmallFont, .AutoSize = True, .Location = New Point(29, 50)})

        Dim content = New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(30, 16, 30, 12)}
        ' Rows 0 to 5 hold the six labelled fields, and row 6 holds the show-password checkbox.
        Dim layout = New TableLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True, .ColumnCount = 2, .RowCount = 7}
        With layout
            .ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 82))
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        End With
        _emailBox = AddField(layout, "QQ 邮箱", 0, 100)
        _codeBox = AddField(layout, "验证码", 1, 10)
        _usernameBox = AddField(layout, "用户名", 2, 50)
        _displayBox = AddField(layout, "姓名", 3, 100)
        _passwordBox = AddField(layout, "密码", 4, 100, True)
        _confirmBox = AddField(layout, "确认密码", 5, 100, True)
        Dim showPasswordBox As New CheckBox With {.Text = "显示密码", .AutoSize = True, .ForeColor = UiTheme.TextMuted, .Margin = New Padding(0, 4, 0, 0)}
        AddHandler showPasswordBox.CheckedChanged,
            Sub(s, e)
                _passwordBox.UseSystemPasswordChar = Not showPasswordBox.Checked
                _confirmBox.UseSystemPasswordChar = Not showPasswordBox.Checked
            End Sub
        ' The empty label fills column 0 of row 6, so the checkbox lines up with the text boxes in
        ' column 1.
        layout.Controls.Add(New Label With {.Text = "", .AutoSize = True}, 0, 6)
        layout.Controls.Add(showPasswordBox, 1, 6)
        _errorLabel = New Label With {.Dock = DockStyle.Top, .Height = 36, .ForeColor = UiTheme.Danger, .Font = UiTheme.SmallFont, .TextAlign = ContentAlignment.MiddleLeft}

        ' With RightToLeft flow the first control added sits rightmost, so the buttons read left
        ' to right as send code, register, cancel.
        Dim actions = New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 50, .Padding = New Padding(0, 8, 0, 0)}
        Dim cancel = New Button With {.Text = "取消", .Width = 84, .Height = 34, .FlatStyle = FlatStyle.System, .Margin = New Padding(10, 0, 0, 0), .DialogResult = DialogResult.Cancel}
        _registerButton = New Button With {.Text = "注册并登录", .Width = 120, .Height = 34, .BackColor = UiTheme.Accent, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Margin = New Padding(0)}
        _registerButton.FlatAppearance.BorderSize = 0
        AddHandler _registerButton.Click, AddressOf RegisterClicked
        _sendCodeButton = New Button With {.Text = "发送验证码", .Width = 110, .Height = 34, .FlatStyle = FlatStyle.System, .Margin = New Padding(10, 0, 0, 0)}
        AddHandler _sendCodeButton.Click, AddressOf SendCodeClicked
        actions.Controls.Add(cancel)
        actions.Controls.Add(_registerButton)
        actions.Controls.Add(_sendCodeButton)
        ' Docking is applied in reverse order of addition, so layout docks to the top first,
        ' actions to the bottom, and the error label docks top just beneath the field table.
        content.Controls.Add(_errorLabel)
        content.Controls.Add(actions)
        content.Controls.Add(layout)
        Controls.Add(content)
        Controls.Add(top)
        AcceptButton = _registerButton
        AddHandler Shown, Sub(s, e) _usernameBox.Focus()
        ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Puts a caption in column 0 and a filling TextBox in column 1 of the given row, and returns
    ''' the box so the caller can keep a reference to it.
    ''' </summary>
    Private Shared Function AddField(table As TableLayoutPanel, label As String, row As Integer, maxLength As Integer, Optional password As Boolean = False) As TextBox
        table.Controls.Add(New Label With {.Text = label, .AutoSize = True, .ForeColor = UiTheme.TextMuted, .Margin = New Padding(0, 10, 8, 0)}, 0, row)
        Dim box = New TextBox With {.Dock = DockStyle.Fill, .MaxLength = maxLength, .UseSystemPasswordChar = password, .Margin = New Padding(0, 6, 0, 10), .Font = UiTheme.BaseFont}
        table.Controls.Add(box, 1, row)
        Return box
    End Function

    ''' <summary>
    ''' The error label doubles as the status line here. The button is disabled only while the
    ''' request is awaited and is re-enabled in Finally on success or failure. The email is passed
    ''' exactly as typed.
    ''' </summary>
    Private Async Sub SendCodeClicked(sender As Object, e As EventArgs)
        _sendCodeButton.Enabled = False
        _errorLabel.Text = ""
        Try
            Await _auth.SendRegistrationCodeAsync(_emailBox.Text)
            _errorLabel.ForeColor = UiTheme.Success
            _errorLabel.Text = "验证码已发送到 QQ 邮箱，10 分钟内有效。"
        Catch ex As Exception
            _errorLabel.ForeColor = UiTheme.Danger
            _errorLabel.Text = "发送失败：" & ex.Message
        Finally
            _sendCodeButton.Enabled = True
        End Try
    End Sub

    Private Async Sub RegisterClicked(sender As Object, e As EventArgs)
        If _busy Then Return
        _errorLabel.Text = ""
        ' The colour is reset because a successful SendCodeClicked may have left the label in the
        ' success colour.
        _errorLabel.ForeColor = UiTheme.Danger
        ' The exact comparison runs before _busy is set, so a mismatch returns without any service
        ' call and without locking the button.
        If _passwordBox.Text <> _confirmBox.Text Then
            _errorLabel.Text = "两次输入的密码不一致。"
            Return
        End If
        _busy = True
        _registerButton.Enabled = False
        Try
            Await _auth.RegisterAsync(_emailBox.Text, _codeBox.Text, _usernameBox.Text, _displayBox.Text, _passwordBox.Text)
            ' Registration receives the username untrimmed, while login trims it. Passwords are
            ' never trimmed.
            Dim session = Await _auth.LoginAsync(_usernameBox.Text.Trim(), _passwordBox.Text)
            LastSession = session
            DialogResult = DialogResult.OK
            Close()
        Catch ex As AuthException
            _errorLabel.Text = ex.Message
        Catch ex As Exception
            Logging.WriteError("注册失败", ex)
            _errorLabel.Text = "注册失败：" & ex.Message
        Finally
            ' Finally also runs after Close on the success path, so this reset touches the closing
            ' form.
            _busy = False
            _registerButton.Enabled = True
        End Try
    End Sub
End Class
