' Lets the signed-in user edit their display name and, optionally, change their password in a
' fixed-size dialog. The constructor builds a two-column grid of labels and inputs, prefills the
' name from the session, and wires the save button to SaveClicked. SaveClicked checks the input
' locally. It then asks the auth service to rename the user and, only if a new password was typed,
' to change the password. On success it records the name in UpdatedName and closes with an OK
' result for the caller to read.
Partial Public Class SelfAccountForm
    Inherits DpiForm

    Private ReadOnly _auth As AuthService
    Private ReadOnly _session As UserSession
    ''' <summary>
    ''' Starts empty and is set only after the rename call returns.
    ''' </summary>
    Private _updatedName As String = ""

    Public ReadOnly Property UpdatedName As String
        Get
            Return _updatedName
        End Get
    End Property

    Public Sub New(auth As AuthService, session As UserSession)
        _auth = auth
        _session = session

        Text = "当前账号"
        Font = UiTheme.BaseFont
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(470, 330)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        BackColor = Color.White
        Icon = UiTheme.LoadAppIcon()

        Dim table = New TableLayoutPanel() With {
            .Location = New Point(24, 18),
            .Size = New Size(420, 240),
            .ColumnCount = 2,
            .RowCount = 5
        }
        ' Labels get a fixed 95 pixels, and the input column takes the remaining width so docked
        ' boxes stretch.
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 95))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        AddLabel(table, "用户名", 0)
        table.Controls.Add(New Label() With {
            .Text = _session.Username,
            .AutoSize = True,
            .Margin = New Padding(0, 8, 0, 0)
        }, 1, 0)

        AddLabel(table, "姓名", 1)
        _nameBox = AddBox(table, 1, False)
        _nameBox.Text = _session.DisplayName

        AddLabel(table, "当前密码", 2)
        _currentBox = AddBox(table, 2, True)

        AddLabel(table, "新密码", 3)
        _newBox = AddBox(table, 3, True)

        AddLabel(table, "确认新密码", 4)
        _confirmBox = AddBox(table, 4, True)

        Controls.Add(table)

        Dim saveBtn As New Button() With {.Text = "保存", .Location = New Point(265, 275), .Width = 85, .Height = 34}
        ' The Cancel result closes the dialog without a handler, and CancelButton maps Escape to
        ' this button.
        Dim closeBtn As New Button() With {
            .Text = "关闭",
            .DialogResult = DialogResult.Cancel,
            .Location = New Point(360, 275),
            .Width = 85,
            .Height = 34
        }
        AddHandler saveBtn.Click, AddressOf SaveClicked
        AcceptButton = saveBtn
        CancelButton = closeBtn
        Controls.Add(saveBtn)
        Controls.Add(closeBtn)
    End Sub

    Private Shared Sub AddLabel(table As TableLayoutPanel, text As String, row As Integer)
        table.Controls.Add(New Label() With {
            .Text = text,
            .AutoSize = True,
            .Margin = New Padding(0, 9, 8, 0)
        }, 0, row)
    End Sub

    ''' <summary>
    ''' Returns the box so the caller can keep a reference; password masks typed characters.
    ''' </summary>
    Private Shared Function AddBox(table As TableLayoutPanel, row As Integer, password As Boolean) As TextBox
        Dim box = New TextBox() With {
            .Dock = DockStyle.Fill,
            .UseSystemPasswordChar = password,
            .Margin = New Padding(0, 5, 0, 8)
        }
        table.Controls.Add(box, 1, row)
        Return box
    End Function

    ''' <summary>
    ''' Async Sub because this is an event handler; failures from the awaited calls are caught
    ''' below.
    ''' </summary>
    Private Async Sub SaveClicked(sender As Object, e As EventArgs)
        Dim displayName = _nameBox.Text.Trim()
        ' Not checked here; it is passed straight to the auth service.
        Dim currentPassword = _currentBox.Text
        Dim newPassword = _newBox.Text
        If displayName.Length = 0 Then
            MessageBox.Show(Me, "姓名不能为空。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' Either box being non-empty triggers checks, so new "" with confirm "x" fails the length
        ' test (0 < 6), while both empty skip the password change.
        If newPassword.Length > 0 OrElse _confirmBox.Text.Length > 0 Then
            If newPassword.Length < 6 Then
                MessageBox.Show(Me, "新密码至少 6 位。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            If newPassword <> _confirmBox.Text Then
                MessageBox.Show(Me, "两次输入的新密码不一致。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
        End If
        Try
            ' The rename runs first, so if the password change throws, the name is already saved
            ' and UpdatedName set while the dialog stays open.
            Await _auth.RenameSelfAsync(_session.UserId, displayName)
            _updatedName = displayName
            If newPassword.Length > 0 Then
                Await _auth.ChangeSelfPasswordAsync(_session.UserId, currentPassword, newPassword)
            End If
            MessageBox.Show(Me, "当前账号信息已更新。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            MessageBox.Show(Me, "保存失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

End Class
