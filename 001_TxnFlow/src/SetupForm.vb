''' <summary>首次使用时的管理员初始化。创建成功后 LastSession=该管理员会话，由调用方登录。</summary>
Public Class SetupForm
    Inherits DpiForm
    ''' <summary>
    ''' Auth service used twice per attempt: once to create the first administrator, and, if
    ''' remembering is ticked, again to issue an auto-login token for that new user.
    ''' </summary>
    Private ReadOnly _auth As AuthService
    Private _emailBox, _codeBox As TextBox, _sendCodeButton As Button
    Private _usernameBox, _displayBox, _passwordBox, _confirmBox As TextBox
    Private _rememberCheck As CheckBox
    Private _errorLabel As Label, _createButton As Button
    ''' <summary>
    ''' Set while a create attempt is awaiting. Because CreateClicked is an Async Sub, a second
    ''' click or Enter press could otherwise start a second creation before the first finishes.
    ''' </summary>
    Private _busy As Boolean

    ''' <summary>
    ''' Shared, and written only after creation succeeds, just before DialogResult becomes OK. A
    ''' caller should read it only when ShowDialog returns OK.
    ''' </summary>
    Public Shared Property LastSession As UserSession
    Public Sub New(auth As AuthService)
        _auth = auth
        InitializeUi()
    End Sub

    Private Sub InitializeUi()
        SuspendLayout()
        ' Automatic scaling is off, so every size and location below is given in fixed pixels.
        AutoScaleMode = AutoScaleMode.None
        Text = "初始化 - TxnFlow"
        Font = UiTheme.BaseFont
        BackColor = Color.White
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(480, 500)
        Icon = UiTheme.LoadAppIcon()

        Dim header As New Panel With {.Dock = DockStyle.Top, .Height = 86, .BackColor = UiTheme.AccentDark, .Padding = New Padding(26, 16, 26, 8)}
        header.Controls.Add(New Label With {.Text = "首次使用", .ForeColor = Color.White, .Font = New Font("Microsoft YaHei UI", 17.0F, FontStyle.Bold), .AutoSize = True, .Location = New Point(24, 12)})
        header.Controls.Add(New Label With {.Text = "创建管理员账号；登录后默认个人事务，可再加入团队", .ForeColor = Color.FromArgb(215, 230, 255), .Font = UiTheme.SmallFont, .AutoSize = True, .Location = New Point(27, 50)})

        Dim bodyPanel As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(30, 16, 30, 14), .BackColor = Color.White}
        ' The remember checkbox goes in row 5 and the show-password checkbox in row 6. Placement
        ' is by cell, so the remember option appears above show-password even though it is added
        ' later.
        Dim fields As New TableLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True, .ColumnCount = 2, .RowCount = 6}
        fields.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 86))
        fields.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        _usernameBox = AddField(fields, "管理员账号", 0, 50)
        _displayBox = AddField(fields, "姓名", 1, 100)
        _passwordBox = AddField(fields, "密码", 2, 100, True)
        _confirmBox = AddField(fields, "确认密码", 3, 100, True)
        Dim showPass As New CheckBox With {
            .Text = "显示密码",
            .AutoSize = True,
            .ForeColor = UiTheme.TextMuted,
            .Margin = New Padding(0, 4, 0, 0)
        }
        ' A single checkbox drives both password boxes, so they always mask or unmask together.
        AddHandler showPass.CheckedChanged, Sub()
                                                _passwordBox.UseSystemPasswordChar = Not showPass.Checked
                                                _confirmBox.UseSystemPasswordChar = Not showPass.Checked
                                            End Sub
        fields.Controls.Add(New Label With {.Text = "", .AutoSize = True}, 0, 6)
        fields.Controls.Add(showPass, 1, 6)
        _rememberCheck = New CheckBox With {
            .Text = "创建后记住密码，自动登录",
            .AutoSize = True,
            .Checked = True,
            .ForeColor = UiTheme.TextMuted,
            .Margin = New Padding(0, 4, 0, 0)
        }
        fields.Controls.Add(New Label With {.Text = "", .AutoSize = True}, 0, 5)
        fields.Controls.Add(_rememberCheck, 1, 5)

        _errorLabel = New Label With {.Dock = DockStyle.Top, .Height = 40, .ForeColor = UiTheme.Danger, .Font = UiTheme.SmallFont, .TextAlign = ContentAlignment.MiddleLeft}

        ' Controls flow from the right edge. Cancel is added first, so it sits rightmost and the
        ' create button sits to its left.
        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 50, .Padding = New Padding(0, 8, 0, 0)}
        Dim cancel As New Button With {.Text = "退出", .Width = 84, .Height = 34, .FlatStyle = FlatStyle.System, .Margin = New Padding(10, 0, 0, 0)}
        AddHandler cancel.Click, Sub() Close()
        _createButton = New Button With {.Text = "创建并登录", .Width = 128, .Height = 34, .BackColor = UiTheme.Accent, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Margin = New Padding(0)}
        _createButton.FlatAppearance.BorderSize = 0
        AddHandler _createButton.Click, AddressOf CreateClicked
        buttons.Controls.Add(cancel)
        buttons.Controls.Add(_createButton)

        ' Docked controls added later are laid out first. Fields therefore take the top edge,
        ' buttons take the bottom, and the error label docks under the fields.
        bodyPanel.Controls.Add(_errorLabel)
        bodyPanel.Controls.Add(buttons)
        bodyPanel.Controls.Add(fields)

        ' Header is added after the Fill body panel so it claims the top strip before the body
        ' fills the rest.
        Controls.Add(bodyPanel)
        Controls.Add(header)
        ' Pressing Enter in any box runs CreateClicked, guarded by _busy.
        AcceptButton = _createButton
        AddHandler Shown, Sub() _usernameBox.Focus()
        ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Puts a muted caption in column 0 and a filling text box in column 1 of the given row, and
    ''' returns the box so the caller can keep it.
    ''' </summary>
    Private Shared Function AddField(table As TableLayoutPanel, label As String, row As Integer, maxLength As Integer, Optional password As Boolean = False) As TextBox
        table.Controls.Add(New Label With {.Text = label, .AutoSize = True, .ForeColor = UiTheme.TextMuted, .Margin = New Padding(0, 10, 8, 0)}, 0, row)
        Dim box As New TextBox With {.Dock = DockStyle.Fill, .MaxLength = maxLength, .UseSystemPasswordChar = password, .Margin = New Padding(0, 6, 0, 10), .Font = UiTheme.BaseFont}
        table.Controls.Add(box, 1, row)
        Return box
    End Function

    Private Async Sub CreateClicked(sender As Object, e As EventArgs)
        If _busy Then Return
        _errorLabel.Text = ""
        ' Only the password match is checked here. Any other rejection comes back as an
        ' AuthException from CreateFirstAdminAsync, and its message is shown as is.
        If _passwordBox.Text <> _confirmBox.Text Then
            _errorLabel.Text = "两次输入的密码不一致。"
            Return
        End If
        _busy = True
        _createButton.Enabled = False
        Try
            ' The account already exists once this returns, so a failure in the token step is
            ' only reported and the new session is still handed back.
            Dim session = Await _auth.CreateFirstAdminAsync(_usernameBox.Text, _displayBox.Text, _passwordBox.Text)
            ' When ticked, a token is requested for the new user id and saved under its username.
            ' When unticked, LocalLoginStore.Clear is called instead of Save.
            If _rememberCheck.Checked Then
                Try
                    Dim token = Await _auth.CreateAutoLoginTokenAsync(session.UserId, False)
                    LocalLoginStore.Save(session.Username, token)
                Catch ex As Exception
                    MessageBox.Show(Me, "管理员已创建，但记住登录失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End Try
            Else
                LocalLoginStore.Clear()
            End If
            ' The session is published before DialogResult is set, so a caller reacting to OK
            ' finds LastSession already filled.
            LastSession = session
            DialogResult = DialogResult.OK
            Close()
        Catch ex As AuthException
            _errorLabel.Text = ex.Message
        Catch ex As Exception
            Logging.WriteError("初始化管理员失败", ex)
            _errorLabel.Text = "初始化失败：" & ex.Message
        Finally
            ' Runs on every path, including after Close, so a failed attempt leaves the create
            ' button usable again.
            _busy = False
            _createButton.Enabled = True
        End Try
    End Sub
End Class
