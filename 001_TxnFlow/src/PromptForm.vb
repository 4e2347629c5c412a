' A modal dialog collects one string, can mask it as a password, and can require it to be typed
' twice. The constructor stores both mode flags before InitializeUi runs, because the window
' height and the visibility of the confirm row depend on them. Callers may preset text with
' SetValue and set AllowEmpty before showing the dialog. OkClicked validates the input, copies it
' into the instance Value and the shared LastValue, and closes with OK. Cancel closes without
' touching either value.
Imports System.ComponentModel

''' <summary>通用输入对话框：可选密码掩码、可选二次确认。</summary>
Partial Public Class PromptForm

    ''' <summary>
    ''' Both flags are fixed at construction, because the layout is built once from them.
    ''' </summary>
    Private ReadOnly _passwordMode As Boolean
    Private ReadOnly _requireConfirm As Boolean

    ' 用户确认后的值。
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Value As String = ""
    ' 是否允许留空（默认不允许）。
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property AllowEmpty As Boolean = False

    ' 上次确认输入的值（所有实例共享）。
    Public Shared Property LastValue As String = ""

    Public Sub New(title As String, label As String, Optional passwordMode As Boolean = False, Optional requireConfirm As Boolean = False)
        _passwordMode = passwordMode
        _requireConfirm = requireConfirm
        InitializeUi(title, label)
    End Sub

    Private Sub InitializeUi(title As String, label As String)
        SuspendLayout()
        AutoScaleMode = AutoScaleMode.None
        Text = title
        Font = UiTheme.BaseFont
        BackColor = Color.White
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterScreen
        ' The extra 70 px in confirm mode makes room for the 44 px confirm row.
        ClientSize = New Size(440, If(_requireConfirm, 300, 230))
        Icon = UiTheme.LoadAppIcon()

        Dim promptLabel As New Label() With {
            .Text = label,
            .Dock = DockStyle.Top,
            .Height = 52,
            .Padding = New Padding(24, 18, 24, 0),
            .ForeColor = UiTheme.TextPrimary,
            .Font = UiTheme.BoldFont
        }

        Dim valuePanel As New Panel() With {.Dock = DockStyle.Top, .Height = 44, .Padding = New Padding(24, 2, 24, 6)}
        _valueBox = New TextBox() With {
            .Dock = DockStyle.Fill,
            .UseSystemPasswordChar = _passwordMode,
            .Font = UiTheme.BaseFont
        }
        valuePanel.Controls.Add(_valueBox)

        Dim confirmPanel As New Panel() With {.Dock = DockStyle.Top, .Height = 44, .Padding = New Padding(24, 2, 24, 6)}
        _confirmBox = New TextBox() With {
            .Dock = DockStyle.Fill,
            .UseSystemPasswordChar = _passwordMode,
            .Font = UiTheme.BaseFont
        }
        confirmPanel.Controls.Add(_confirmBox)
        ' The confirm box is always created and only hidden. This way OkClicked and the
        ' show-password handler can use it without null checks.
        confirmPanel.Visible = _requireConfirm

        _errorLabel = New Label() With {
            .Dock = DockStyle.Top,
            .Height = 28,
            .Padding = New Padding(24, 0, 24, 0),
            .ForeColor = UiTheme.Danger,
            .Font = UiTheme.SmallFont
        }

        Dim buttons As New FlowLayoutPanel() With {
            .Dock = DockStyle.Bottom,
            .FlowDirection = FlowDirection.RightToLeft,
            .Height = 52,
            .Padding = New Padding(24, 8, 24, 10)
        }
        Dim okButton As New Button() With {
            .Text = "确定",
            .Width = 86,
            .Height = 32,
            .BackColor = UiTheme.Accent,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Margin = New Padding(0)
        }
        okButton.FlatAppearance.BorderSize = 0
        Dim cancel As New Button() With {
            .Text = "取消",
            .Width = 86,
            .Height = 32,
            .FlatStyle = FlatStyle.Flat,
            .DialogResult = DialogResult.Cancel,
            .Margin = New Padding(10, 0, 0, 0)
        }
        AddHandler okButton.Click, AddressOf OkClicked
        buttons.Controls.Add(cancel)
        buttons.Controls.Add(okButton)

        If _passwordMode Then
            Dim showPassword As New CheckBox() With {
                .Text = "显示密码",
                .AutoSize = True,
                .ForeColor = UiTheme.TextMuted,
                .Margin = New Padding(0, 8, 0, 0)
            }
            AddHandler showPassword.CheckedChanged, Sub()
                                                        ' 切换时同步两个输入框的密码掩码。
                                                        _valueBox.UseSystemPasswordChar = Not showPassword.Checked
                                                        _confirmBox.UseSystemPasswordChar = Not showPassword.Checked
                                                    End Sub
            ' The checkbox joins the button flow, so it appears to the left of OK.
            buttons.Controls.Add(showPassword)
        End If

        ' Top-docked controls stack in reverse order of adding. On screen they run prompt, value,
        ' confirm, then error from the top down.
        Controls.Add(_errorLabel)
        Controls.Add(confirmPanel)
        Controls.Add(valuePanel)
        Controls.Add(promptLabel)
        Controls.Add(buttons)
        AcceptButton = okButton
        CancelButton = cancel

        AddHandler Shown, Sub(s, e)
                              _valueBox.Focus()
                          End Sub

        ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Null becomes empty text. Only the first box is filled, so in confirm mode the user must
    ''' still retype the value into the second box.
    ''' </summary>
    Public Sub SetValue(text As String)
        _valueBox.Text = If(text, "")
    End Sub

    Private Sub OkClicked(sender As Object, e As EventArgs)
        Dim v = _valueBox.Text
        ' Whitespace-only input counts as empty. When AllowEmpty is True, such input is accepted
        ' and stored as-is, without trimming.
        If String.IsNullOrWhiteSpace(v) AndAlso Not AllowEmpty Then
            _errorLabel.Text = "内容不能为空。"
            Return
        End If
        ' The two texts are compared as typed, with no trimming. On a mismatch the dialog stays
        ' open, and both boxes keep their contents.
        If _requireConfirm AndAlso v <> _confirmBox.Text Then
            _errorLabel.Text = "两次输入不一致。"
            Return
        End If
        Value = v
        ' LastValue is Shared, so it outlives this dialog and is overwritten by every confirmed
        ' PromptForm, whatever its title.
        LastValue = v
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
