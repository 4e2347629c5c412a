' Login dialog that checks a username and password through AuthService and, on success, puts the
' resulting UserSession in the shared LastSession property and closes with DialogResult.OK. The
' constructor builds the controls, then fills in the username from LocalLoginStore and checks the
' remember box when a saved entry exists. A login with remember checked asks AuthService for an
' auto-login token and saves it with the username; otherwise the local store is cleared. The
' recovery and registration buttons open modal child forms, and a successful registration also
' closes this dialog with that form's session.
Imports System.Drawing
Imports System.Windows.Forms
Imports TxnFlow.Resources

Public Class LoginForm
    Inherits DpiForm

    Private ReadOnly _auth As AuthService
    Private _usernameBox As TextBox
    Private _passwordBox As TextBox
    Private _rememberCheck As CheckBox
    Private _permanentCheck As CheckBox
    Private _errorLabel As Label
    Private _loginButton As Button
    ''' <summary>
    ''' True for the length of one login attempt, so a second click while the awaits are pending
    ''' returns at once.
    ''' </summary>
    Private _busy As Boolean

    ''' <summary>
    ''' Shared, so callers can read it after ShowDialog returns OK. It is written only on success,
    ''' so a failed or cancelled attempt leaves any earlier value in place.
    ''' </summary>
    Public Shared Property LastSession As UserSession

    Public Sub New(ByVal auth As AuthService)
        MyBase.New()
        _auth = auth
        InitializeUi()
        ' A saved entry only fills in the username and checks the remember box; no login is
        ' attempted here.
        Dim saved = LocalLoginStore.Load()
        If saved IsNot Nothing Then
            _usernameBox.Text = saved.Username
            _rememberCheck.Checked = True
            _passwordBox.Focus()
        End If
    End Sub

    Private Sub InitializeUi()
        SuspendLayout()
        AutoScaleMode = AutoScaleMode.None
        Text = "登录 - TxnFlow"
        Font = UiTheme.BaseFont
        BackColor = Color.White
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(440, 430)
        Icon = UiTheme.LoadAppIcon()

        Dim banner As New Panel With {
            .Dock = DockStyle.Top,
            .Height = 96,
            .BackColor = UiTheme.AccentDark,
            .Padding = New Padding(28, 18, 28, 10)
        }
        banner.Controls.Add(New Label With {
            .Text = "TxnFlow",
            .ForeColor = Color.White,
            .Font = New Font("Microsoft YaHei UI", 19, FontStyle.Bold),
            .AutoSize = True,
            .Location = New Point(26, 16)
        })
        banner.Controls.Add(New Label With {
            .Text = "事务进度管理 · 个人 / 团队",
            .ForeColor = Color.FromArgb(215, 230, 255),
            .Font = UiTheme.SmallFont,
            .AutoSize = True,
            .Location = New Point(29, 58)
        })

        Dim body As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(30, 20, 30, 14), .BackColor = Color.White}
        Dim grid As New TableLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True, .ColumnCount = 2, .RowCount = 3}
        ' Labels get a fixed 74-pixel column and the input column takes the rest of the width.
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 74))
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        grid.Controls.Add(MakeLabel("用户名"), 0, 0)
        _usernameBox = New TextBox With {.Dock = DockStyle.Fill, .MaxLength = 50, .Margin = New Padding(0, 8, 0, 12), .Font = UiTheme.BaseFont}
        grid.Controls.Add(_usernameBox, 1, 0)
        grid.Controls.Add(MakeLabel("密码"), 0, 1)
        _passwordBox = New TextBox With {.Dock = DockStyle.Fill, .UseSystemPasswordChar = True, .Margin = New Padding(0, 8, 0, 12), .Font = UiTheme.BaseFont}
        grid.Controls.Add(_passwordBox, 1, 1)

        Dim optionsPanel As New Panel With {.Dock = DockStyle.Fill, .AutoSize = True}
        _rememberCheck = New CheckBox With {.Text = "记住密码，自动登录", .AutoSize = True, .ForeColor = UiTheme.TextMuted, .Location = New Point(0, 4)}
        optionsPanel.Controls.Add(_rememberCheck)
        _permanentCheck = New CheckBox With {.Text = "永久有效", .AutoSize = True, .ForeColor = UiTheme.TextMuted, .Location = New Point(0, 30), .Enabled = False}
        ' The permanent box is enabled only while remember is checked. Unchecking remember does
        ' not clear it, but LoginClicked reads it only inside the remember branch.
        AddHandler _rememberCheck.CheckedChanged, Sub(s, e) _permanentCheck.Enabled = _rememberCheck.Checked
        optionsPanel.Controls.Add(_permanentCheck)
        Dim showPasswordCheck As New CheckBox With {.Text = "显示密码", .AutoSize = True, .ForeColor = UiTheme.TextMuted, .Location = New Point(180, 4)}
        ' The password shows as plain text while this box is checked.
        AddHandler showPasswordCheck.CheckedChanged, Sub() _passwordBox.UseSystemPasswordChar = Not showPasswordCheck.Checked
        optionsPanel.Controls.Add(showPasswordCheck)
        grid.Controls.Add(optionsPanel, 1, 2)

        Dim linksPanel As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill, .AutoSize = True, .Margin = New Padding(0, 2, 0, 0)
        }
        Dim usernameLink As New LinkLabel With {.Text = "忘记用户名", .AutoSize = True, .Margin = New Padding(0, 0, 16, 0)}
        Dim passwordLink As New LinkLabel With {.Text = "忘记密码", .AutoSize = True}
        AddHandler usernameLink.LinkClicked, Sub() ShowRecovery(AccountRecoveryForm.RecoveryMode.Username)
        AddHandler passwordLink.LinkClicked, Sub() ShowRecovery(AccountRecoveryForm.RecoveryMode.Password)
        linksPanel.Controls.Add(usernameLink)
        linksPanel.Controls.Add(passwordLink)
        grid.Controls.Add(linksPanel, 1, 3)

        _errorLabel = New Label With {
            .Dock = DockStyle.Top, .Height = 42, .ForeColor = UiTheme.Danger,
            .Font = UiTheme.SmallFont, .TextAlign = ContentAlignment.MiddleLeft,
            .Padding = New Padding(0, 6, 0, 0)
        }
        ' Right-to-left flow puts the first added button rightmost, so exit sits at the right
        ' edge, login to its left and register leftmost.
        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 50, .Padding = New Padding(0, 8, 0, 0)}
        Dim exitButton As New Button With {.Text = "退出", .Width = 84, .Height = 34, .FlatStyle = FlatStyle.System, .Margin = New Padding(10, 0, 0, 0)}
        AddHandler exitButton.Click, Sub() Close()
        _loginButton = New Button With {.Text = "登 录", .Width = 110, .Height = 34, .BackColor = UiTheme.Accent, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Margin = New Padding(0)}
        _loginButton.FlatAppearance.BorderSize = 0
        AddHandler _loginButton.Click, AddressOf LoginClicked
        buttons.Controls.Add(exitButton)
        buttons.Controls.Add(_loginButton)
        Dim registerButton As New Button With {.Text = "注册新账号", .Width = 100, .Height = 34, .FlatStyle = FlatStyle.System, .Margin = New Padding(10, 0, 0, 0)}
        AddHandler registerButton.Click, AddressOf RegisterClicked
        buttons.Controls.Add(registerButton)

        ' WinForms docks controls from the last added to the first. The grid takes the top, the
        ' buttons the bottom and the error label the space under the grid. Likewise the banner,
        ' added after body, claims the top before body fills the rest.
        body.Controls.Add(_errorLabel)
        body.Controls.Add(buttons)
        body.Controls.Add(grid)
        Controls.Add(body)
        Controls.Add(banner)
        ' Enter runs a login and Escape closes the dialog without setting OK.
        AcceptButton = _loginButton
        CancelButton = exitButton
        ' When the username is already filled in, focus goes straight to the password box.
        AddHandler Shown, Sub() If _usernameBox.TextLength > 0 Then _passwordBox.Focus() Else _usernameBox.Focus()
        ResumeLayout(True)
    End Sub

    Private Shared Function MakeLabel(ByVal text As String) As Label
        Return New Label With {.Text = text, .AutoSize = True, .ForeColor = UiTheme.TextMuted, .Margin = New Padding(0, 12, 8, 0)}
    End Function

    ''' <summary>
    ''' The recovery dialog's result is not used; the form is shown modally and disposed.
    ''' </summary>
    Private Sub ShowRecovery(ByVal mode As AccountRecoveryForm.RecoveryMode)
        Using form As New AccountRecoveryForm(_auth, mode)
            form.ShowDialog(Me)
        End Using
    End Sub

    Private Sub RegisterClicked(ByVal sender As Object, ByVal e As EventArgs)
        Using form As New RegisterForm(_auth)
            ' Both OK and a non-null session are needed. The new account's session is adopted as
            ' is, so no separate LoginAsync call follows registration.
            If form.ShowDialog(Me) = DialogResult.OK AndAlso RegisterForm.LastSession IsNot Nothing Then
                LastSession = RegisterForm.LastSession
                DialogResult = DialogResult.OK
                Close()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' An Async Sub event handler has no caller to receive exceptions, so every failure is caught
    ''' here and shown in the error label.
    ''' </summary>
    Private Async Sub LoginClicked(ByVal sender As Object, ByVal e As EventArgs)
        If _busy Then
            Return
        End If

        _busy = True
        _loginButton.Enabled = False
        _errorLabel.Text = ""

        Try
            ' Only the username is trimmed, so spaces around the password are sent as typed.
            Dim session = Await _auth.LoginAsync(_usernameBox.Text.Trim(), _passwordBox.Text)
            If _rememberCheck.Checked Then
                ' The token is requested only after a successful login. If this call or the save
                ' throws, the generic catch shows the error, LastSession is not set and the dialog
                ' stays open.
                Dim tokenValue = Await _auth.CreateAutoLoginTokenAsync(session.UserId, _permanentCheck.Checked)
                LocalLoginStore.Save(session.Username, tokenValue)
            Else
                LocalLoginStore.Clear()
            End If

            LastSession = session
            DialogResult = DialogResult.OK
            Close()
        Catch ex As AuthException
            _errorLabel.Text = ex.Message
        Catch ex As Exception
            Logging.WriteError("登录失败", ex)
            _errorLabel.Text = "登录失败：" + ex.Message
        Finally
            ' Finally runs on success too, after Close, so the busy flag and button state are
            ' reset on every path.
            _busy = False
            _loginButton.Enabled = True
        End Try
    End Sub
End Class
