''' <summary>新增用户窗口：创建用户，可设为管理员；创建后默认个人用户，需 邀请/申请+双方同意 才能入团。</summary>
Partial Public Class NewUserForm

    ''' <summary>
    ''' The authentication service that performs the actual creation.
    ''' </summary>
    Private ReadOnly _auth As AuthService
    ''' <summary>
    ''' The current session; its UserId is sent as the creator's id on every create request.
    ''' </summary>
    Private ReadOnly _session As UserSession
    ''' <summary>
    ''' Re-entry guard for CreateClicked. It is set before the awaited call and cleared in its
    ''' Finally block.
    ''' </summary>
    Private _busy As Boolean

    Public Sub New(auth As AuthService, session As UserSession)
        _auth = auth
        _session = session
        InitializeUi()
    End Sub

    Private Sub InitializeUi()
        SuspendLayout()
        ' Scaling is off because every control below uses fixed pixel coordinates within the
        ' 480×430 client area.
        AutoScaleMode = AutoScaleMode.None
        Text = "新增用户"
        Font = UiTheme.BaseFont
        BackColor = Color.White
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(480, 430)
        Icon = UiTheme.LoadAppIcon()

        Dim title As New Label() With {
            .Text = "新增用户",
            .Font = UiTheme.TitleFont,
            .ForeColor = UiTheme.TextPrimary,
            .AutoSize = True,
            .Location = New Point(26, 18)
        }
        ' Each label/box pair is laid out 22 px apart, and rows start 70 px apart (76/98, 146/168,
        ' 216/238). Moving one row means shifting the ones below it.
        AddLabel("用户名（登录名）", 76)
        _usernameBox = AddBox(98)
        AddLabel("姓名", 146)
        _displayBox = AddBox(168)
        AddLabel("初始密码（至少 6 位）", 216)
        _passwordBox = AddBox(238, password:=True)

        Dim showPassword As New CheckBox() With {
            .Text = "显示密码",
            .AutoSize = True,
            .ForeColor = UiTheme.TextMuted,
            .Location = New Point(300, 242)
        }
        ' Unchecking the box turns the mask back on, so the password is shown only while the box
        ' is checked.
        AddHandler showPassword.CheckedChanged, Sub()
                                                    _passwordBox.UseSystemPasswordChar = Not showPassword.Checked
                                                End Sub
        Controls.Add(showPassword)

        ' Its Checked value becomes the last argument of CreateUserAsync, which decides whether
        ' the new account is an administrator.
        _adminCheck = New CheckBox() With {
            .Text = "设为管理员（可创建自己的团队和用户）",
            .AutoSize = True,
            .Location = New Point(28, 286),
            .ForeColor = UiTheme.TextPrimary
        }

        Dim hint As New Label() With {
            .Text = "创建后默认为个人用户，不加入团队；加入团队需邀请/申请并由双方同意。",
            .ForeColor = UiTheme.TextMuted,
            .Font = UiTheme.SmallFont,
            .AutoSize = False,
            .Location = New Point(28, 318),
            .Size = New Size(420, 36)
        }

        _errorLabel = New Label() With {
            .ForeColor = UiTheme.Danger,
            .Font = UiTheme.SmallFont,
            .AutoSize = False,
            .Location = New Point(28, 356),
            .Size = New Size(420, 24)
        }

        ' With a right-to-left flow, the first control added (cancel) sits at the far right and
        ' create sits to its left.
        Dim buttons As New FlowLayoutPanel() With {
            .Dock = DockStyle.Bottom,
            .FlowDirection = FlowDirection.RightToLeft,
            .Height = 56,
            .Padding = New Padding(20, 8, 20, 10)
        }
        Dim cancel As New Button() With {
            .Text = "取消",
            .Width = 88,
            .Height = 34,
            .FlatStyle = FlatStyle.System,
            .DialogResult = DialogResult.Cancel,
            .Margin = New Padding(10, 0, 0, 0)
        }
        _createButton = New Button() With {
            .Text = "创建用户",
            .Width = 110,
            .Height = 34,
            .BackColor = UiTheme.Accent,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Margin = New Padding(0)
        }
        _createButton.FlatAppearance.BorderSize = 0
        AddHandler _createButton.Click, AddressOf CreateClicked

        buttons.Controls.Add(cancel)
        buttons.Controls.Add(_createButton)

        Controls.Add(title)
        Controls.Add(_usernameBox)
        Controls.Add(_displayBox)
        Controls.Add(_passwordBox)
        Controls.Add(_adminCheck)
        Controls.Add(hint)
        Controls.Add(_errorLabel)
        Controls.Add(buttons)
        ' Enter triggers CreateClicked. Esc closes the dialog through the cancel button's
        ' DialogResult, and no handler runs.
        AcceptButton = _createButton
        CancelButton = cancel

        ' Focus is set in Shown because a control cannot take focus before the form is visible.
        AddHandler Shown, Sub(s As Object, e As EventArgs)
                              _usernameBox.Focus()
                          End Sub

        ResumeLayout(True)
    End Sub

    Private Sub AddLabel(text As String, top As Integer)
        Dim l As New Label() With {
            .Text = text,
            .AutoSize = True,
            .Location = New Point(28, top),
            .ForeColor = UiTheme.TextMuted,
            .Font = UiTheme.SmallFont
        }
        Controls.Add(l)
    End Sub

    ''' <summary>
    ''' The box is both added to the form and returned, so the caller can keep it in a field.
    ''' </summary>
    Private Function AddBox(top As Integer, Optional password As Boolean = False) As TextBox
        Dim box As New TextBox() With {
            .Location = New Point(28, top),
            .Width = 420,
            .Font = UiTheme.BaseFont,
            .UseSystemPasswordChar = password
        }
        Controls.Add(box)
        Return box
    End Function

    ''' <summary>
    ''' This is an Async Sub event handler, so every exception must be caught here; an escaped one
    ''' would not reach any caller.
    ''' </summary>
    Private Async Sub CreateClicked(sender As Object, e As EventArgs)
        ' A second click or Enter press during the await returns immediately instead of starting a
        ' duplicate create.
        If _busy Then Return
        _busy = True
        _createButton.Enabled = False
        _errorLabel.Text = ""
        Try
            ' The texts are passed untrimmed and the form does no validation of its own. Any
            ' exception from this call is shown in _errorLabel, and the dialog stays open.
            Await _auth.CreateUserAsync(_session.UserId, _usernameBox.Text, _displayBox.Text, _passwordBox.Text, _adminCheck.Checked)
            ' Setting OK before Close makes the caller's ShowDialog return OK, which is the only
            ' success signal this form gives.
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            _errorLabel.Text = "创建失败：" & ex.Message
        Finally
            ' Finally also runs after a successful Close. After a failure, this reset lets the
            ' user edit the fields and retry.
            _busy = False
            _createButton.Enabled = True
        End Try
    End Sub
End Class
