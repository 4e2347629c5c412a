' Modal dialog that collects a login name, display name, initial password and optional expiry for
' a new administrator, then asks AuthService to create it on behalf of the current session's user.
' InitializeUi lays out fixed-position fields through the AddLabel and AddBox helpers. Two
' checkboxes switch password masking and turn the expiry picker on or off. SaveClicked is
' asynchronous: it blocks re-entry with _busy and a disabled button, then awaits creation. On
' success it closes with OK; on failure it shows the exception message and stays open.
Imports System.Drawing
Imports System.Windows.Forms

Public Class AdminNewForm
    Inherits DpiForm

    Private ReadOnly _auth As AuthService
    Private ReadOnly _session As UserSession

    Private _usernameBox As TextBox
    Private _displayBox As TextBox
    Private _passwordBox As TextBox
    Private _permanentCheck As CheckBox
    Private _expiryPicker As DateTimePicker
    Private _errorLabel As Label
    Private _saveButton As Button
    ''' <summary>
    ''' True while a create call is in flight, so a second click or Enter press returns at once
    ''' instead of starting a parallel request.
    ''' </summary>
    Private _busy As Boolean

    Public Sub New(auth As AuthService, session As UserSession)
        _auth = auth
        _session = session
        InitializeUi()
    End Sub

    Private Sub InitializeUi()
        SuspendLayout()
        AutoScaleMode = AutoScaleMode.None
        Text = "新建管理员"
        Font = UiTheme.BaseFont
        BackColor = Color.White
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(500, 500)
        Icon = UiTheme.LoadAppIcon()

        Controls.Add(New Label With {
            .Text = "新建管理员",
            .Font = UiTheme.TitleFont,
            .AutoSize = True,
            .Location = New Point(26, 18)
        })

        ' Each caption sits 22 pixels above its box, and the fields repeat every 70 pixels
        ' (captions at 76, 146 and 216).
        AddLabel("用户名（登录名）", 76)
        _usernameBox = AddBox(98)
        AddLabel("姓名", 146)
        _displayBox = AddBox(168)
        AddLabel("初始密码（至少 6 位）", 216)
        _passwordBox = AddBox(238, True)
        Dim showPasswordCheck As New CheckBox With {
            .Text = "显示密码",
            .AutoSize = True,
            .ForeColor = UiTheme.TextMuted,
            .Location = New Point(300, 242)
        }
        ' Checking the box turns off the system mask so the password shows as plain text;
        ' unchecking restores the mask.
        AddHandler showPasswordCheck.CheckedChanged, Sub(s, e) _passwordBox.UseSystemPasswordChar = Not showPasswordCheck.Checked
        Controls.Add(showPasswordCheck)

        ' Starts unchecked, so a new admin gets an expiry one year from now unless the box is
        ' ticked.
        _permanentCheck = New CheckBox With {
            .Text = "长期有效（不过期）",
            .AutoSize = True,
            .Location = New Point(28, 286),
            .Checked = False
        }
        AddHandler _permanentCheck.CheckedChanged, Sub(s, e) _expiryPicker.Enabled = Not _permanentCheck.Checked

        AddLabel("账号有效期", 318)
        _expiryPicker = New DateTimePicker With {
            .Format = DateTimePickerFormat.Custom,
            .CustomFormat = "yyyy-MM-dd HH:mm",
            .Location = New Point(28, 340),
            .Width = 240,
            .Value = DateTime.Now.AddYears(1),
            .Font = UiTheme.BaseFont
        }

        Dim hint As New Label With {
            .Text = "过期后：该管理员及其创建的用户、团队只能查看，事务提醒停止。",
            .ForeColor = UiTheme.TextMuted,
            .Font = UiTheme.SmallFont,
            .AutoSize = False,
            .Location = New Point(28, 374),
            .Size = New Size(440, 34)
        }

        _errorLabel = New Label With {
            .ForeColor = UiTheme.Danger,
            .Font = UiTheme.SmallFont,
            .AutoSize = False,
            .Location = New Point(28, 410),
            .Size = New Size(440, 22)
        }

        Dim host As New FlowLayoutPanel With {
            .Dock = DockStyle.Bottom,
            .FlowDirection = FlowDirection.RightToLeft,
            .Height = 56,
            .Padding = New Padding(20, 8, 20, 10)
        }
        Dim cancelBtn As New Button With {.Text = "取消", .Width = 88, .Height = 34,
                                          .FlatStyle = FlatStyle.System, .DialogResult = DialogResult.Cancel,
                                          .Margin = New Padding(10, 0, 0, 0)}
        _saveButton = New Button With {.Text = "创建管理员", .Width = 118, .Height = 34,
                                       .BackColor = UiTheme.Accent, .ForeColor = Color.White,
                                       .FlatStyle = FlatStyle.Flat, .Margin = New Padding(0)}
        _saveButton.FlatAppearance.BorderSize = 0
        AddHandler _saveButton.Click, AddressOf SaveClicked
        host.Controls.Add(cancelBtn)
        host.Controls.Add(_saveButton)
        Controls.Add(_permanentCheck)
        Controls.Add(_expiryPicker)
        Controls.Add(hint)
        Controls.Add(_errorLabel)
        Controls.Add(host)

        AcceptButton = _saveButton
        CancelButton = cancelBtn
        ResumeLayout(True)
    End Sub

    Private Sub AddLabel(text As String, top As Integer)
        Controls.Add(New Label With {
            .Text = text,
            .AutoSize = True,
            .Location = New Point(28, top),
            .ForeColor = UiTheme.TextMuted,
            .Font = UiTheme.SmallFont
        })
    End Sub

    ''' <summary>
    ''' Places a 440-pixel-wide box at the left margin and adds it to the form. It returns the box
    ''' so the caller can keep it in a field, and password turns on masking from the start.
    ''' </summary>
    Private Function AddBox(top As Integer, Optional password As Boolean = False) As TextBox
        Dim tb As New TextBox With {.Location = New Point(28, top), .Width = 440, .Font = UiTheme.BaseFont}
        tb.UseSystemPasswordChar = password
        Controls.Add(tb)
        Return tb
    End Function

    Private Async Sub SaveClicked(sender As Object, e As EventArgs)
        If _busy Then Return
        _busy = True
        _saveButton.Enabled = False
        Try
            ' The CType to a nullable is required. Without it, If would type the result as
            ' DateTime, and Nothing would become DateTime.MinValue instead of meaning no expiry.
            Dim expiresAt As DateTime? = If(_permanentCheck.Checked, Nothing, CType(_expiryPicker.Value, DateTime?))
            ' The session's UserId is passed as the creating user, and the three texts are passed
            ' exactly as typed.
            Await _auth.CreateAdminAsync(_session.UserId, _usernameBox.Text, _displayBox.Text, _passwordBox.Text, expiresAt)
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            ' Any exception from the call is reported here with its message. The dialog stays
            ' open, so the entered values remain for correction.
            _errorLabel.Text = "创建失败：" & ex.Message
        Finally
            ' This runs on success too, after Close. On failure it re-enables Save so the user can
            ' retry.
            _busy = False
            _saveButton.Enabled = True
        End Try
    End Sub
End Class
