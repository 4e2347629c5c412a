'''<summary>
''' 用户管理主窗体。顶部工具栏 + 用户列表 + 底部按钮。
''' 管理员只能管理自己创建的用户；团队成员在团队管理中维护。
'''</summary>
Partial Public Class UserAdminForm
    Inherits DpiForm

    ''' <summary>
    ''' Each call into this service passes _session.UserId first as the acting user, and the
    ''' selected row's Id as the target where there is one.
    ''' </summary>
    Private ReadOnly _auth As AuthService
    Private ReadOnly _session As UserSession

    ''' <summary>
    ''' Backs the grid's DataSource. It is replaced with a new list on every successful refresh, and
    ''' the status line counts it.
    ''' </summary>
    Private _users As New List(Of UserInfo)()
    ''' <summary>
    ''' Re-entrancy flag for RefreshUsersAsync. A refresh requested while a load is running is
    ''' dropped, not queued.
    ''' </summary>
    Private _busy As Boolean

    ''' <summary>
    ''' The service and session are stored before InitializeUi runs, so any control setup there can
    ''' already use them.
    ''' </summary>
    Public Sub New(auth As AuthService, session As UserSession)
        _auth = auth
        _session = session
        InitializeUi()
    End Sub

    ''' <summary>
    ''' Columns bind to UserInfo properties by name through DataPropertyName. A fill column takes
    ''' the leftover width, and header sorting is turned off.
    ''' </summary>
    Private Sub AddColumn(grid As DataGridView, title As String, prop As String, width As Integer, Optional fill As Boolean = False)
        grid.Columns.Add(New DataGridViewTextBoxColumn With {
            .HeaderText = title,
            .DataPropertyName = prop,
            .Width = width,
            .AutoSizeMode = If(fill, DataGridViewAutoSizeColumnMode.Fill, DataGridViewAutoSizeColumnMode.None),
            .SortMode = DataGridViewColumnSortMode.NotSortable
        })
    End Sub

    ''' <summary>
    ''' A primary button switches to Flat style because System style draws with the OS theme and
    ''' ignores BackColor and ForeColor.
    ''' </summary>
    Private Shared Sub AddToolbarButton(panel As FlowLayoutPanel, text As String, handler As EventHandler, Optional primary As Boolean = False)
        Dim b As New Button With {
            .Text = text,
            .AutoSize = True,
            .Height = 32,
            .Margin = New Padding(0, 0, 8, 0),
            .FlatStyle = FlatStyle.System,
            .Padding = New Padding(8, 0, 8, 0)
        }
        If primary Then
            b.BackColor = UiTheme.Accent
            b.ForeColor = Color.White
            b.FlatStyle = FlatStyle.Flat
            b.FlatAppearance.BorderSize = 0
        End If
        AddHandler b.Click, handler
        panel.Controls.Add(b)
    End Sub

    ''' <summary>
    ''' Returns Nothing when no row is current or the bound item is not a UserInfo. Every per-user
    ''' handler returns early in that case.
    ''' </summary>
    Private Function SelectedUser() As UserInfo
        If _grid.CurrentRow Is Nothing Then Return Nothing
        Return TryCast(_grid.CurrentRow.DataBoundItem, UserInfo)
    End Function

    ''' <summary>
    ''' With no selection the count of loaded users is shown. Otherwise the selected user's name,
    ''' username, team, role and active state are joined into one line.
    ''' </summary>
    Private Sub UpdateStatus()
        Dim selected = SelectedUser()
        If selected Is Nothing Then
            _statusLabel.Text = $"共 {_users.Count} 个用户"
        Else
            _statusLabel.Text = $"选中：{selected.DisplayName}（{selected.Username}） · {selected.TeamText} · {selected.RoleText} · {selected.ActiveText}"
        End If
    End Sub

    ''' <summary>
    ''' No refresh follows, so edits made here to the current account show up only on the next load.
    ''' </summary>
    Private Sub SelfAccountClicked(sender As Object, e As EventArgs)
        Using f = New SelfAccountForm(_auth, _session)
            f.ShowDialog(Me)
        End Using
    End Sub

    Private Async Sub RefreshClicked(sender As Object, e As EventArgs)
        Await RefreshUsersAsync()
    End Sub

    ''' <summary>
    ''' The list reloads only when the dialog closes with OK. Cancelling leaves the grid unchanged.
    ''' </summary>
    Private Async Sub AddUserClicked(sender As Object, e As EventArgs)
        Using f = New NewUserForm(_auth, _session)
            If f.ShowDialog(Me) = DialogResult.OK Then Await RefreshUsersAsync()
        End Using
    End Sub

    Private Async Sub RenameUserClicked(sender As Object, e As EventArgs)
        Dim selected = SelectedUser()
        If selected Is Nothing Then Return
        ' The entered name is read from the shared PromptForm.LastValue, not from the instance f.
        Using f = New PromptForm("修改姓名", "输入新的姓名", False, False)
            f.SetValue(selected.DisplayName)
            If f.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                Await _auth.RenameUserAsync(_session.UserId, selected.Id, PromptForm.LastValue)
                ' RefreshUsersAsync catches its own errors, so this Catch reports only failures of
                ' the rename call.
                Await RefreshUsersAsync()
            Catch ex As System.Exception
                MessageBox.Show(Me, "改名失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' No refresh follows, because a password reset changes nothing that the grid shows.
    ''' </summary>
    Private Async Sub ResetPasswordClicked(sender As Object, e As EventArgs)
        Dim selected = SelectedUser()
        If selected Is Nothing Then Return
        Using f = New PromptForm("重置密码", $"为 {selected.DisplayName} 设置新密码（至少 6 位）", True, True)
            If f.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                Await _auth.ResetPasswordAsync(_session.UserId, selected.Id, PromptForm.LastValue)
                MessageBox.Show(Me, "密码已重置。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As System.Exception
                MessageBox.Show(Me, "重置失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    Private Async Sub ToggleActiveClicked(sender As Object, e As EventArgs)
        Dim selected = SelectedUser()
        If selected Is Nothing Then Return
        ' The signed-in account cannot deactivate itself from here.
        If selected.Id = _session.UserId Then
            MessageBox.Show(Me, "不能停用当前登录账号。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            ' The new state is the opposite of IsActive as last loaded into the grid.
            Await _auth.SetUserActiveAsync(_session.UserId, selected.Id, Not selected.IsActive)
            Await RefreshUsersAsync()
        Catch ex As System.Exception
            MessageBox.Show(Me, "操作失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Async Sub DeleteUserClicked(sender As Object, e As EventArgs)
        Dim selected = SelectedUser()
        If selected Is Nothing Then Return
        ' The guards run in order: the super admin is refused, then the signed-in account, then
        ' the user must confirm.
        If selected.IsSuperAdmin Then
            MessageBox.Show(Me, "超级管理员账号不能删除。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If selected.Id = _session.UserId Then
            MessageBox.Show(Me, "不能删除当前登录账号。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' Button2, which is No, is the default, so pressing Enter does not delete.
        If MessageBox.Show(Me, $"确定删除用户「{selected.DisplayName}」吗？其个人事务和处理记录将一并清理。",
                        "删除用户", MessageBoxButtons.YesNo, MessageBoxIcon.Warning,
                        MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        Try
            Await _auth.DeleteUserAsync(_session.UserId, selected.Id)
            Await RefreshUsersAsync()
        Catch ex As System.Exception
            MessageBox.Show(Me, "删除失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Async Sub AssignTeamsClicked(sender As Object, e As EventArgs)
        Dim selected = SelectedUser()
        If selected Is Nothing Then Return
        Using f = New UserTeamsForm(_auth, _session, selected)
            If f.ShowDialog(Me) = DialogResult.OK Then Await RefreshUsersAsync()
        End Using
    End Sub

    ''' <summary>
    ''' The list reloads whatever the dialog returns, since team edits can change each user's
    ''' TeamText.
    ''' </summary>
    Private Async Sub TeamAdminClicked(sender As Object, e As EventArgs)
        Using f = New TeamAdminForm(_auth, _session, Nothing)
            f.ShowDialog(Me)
        End Using
        Await RefreshUsersAsync()
    End Sub

    ''' <summary>
    ''' Loads the first list once the form is on screen.
    ''' </summary>
    Private Async Sub FormShown(sender As Object, e As EventArgs)
        Await RefreshUsersAsync()
    End Sub

    Private Async Function RefreshUsersAsync() As Task
        If _busy Then Return
        _busy = True
        _statusLabel.Text = "正在加载用户…"
        Try
            _users = Await _auth.ListUsersAsync(_session.UserId)
            ' Clearing DataSource first makes the grid rebind even when the new value is the same
            ' list reference.
            _grid.DataSource = Nothing
            _grid.DataSource = _users
            ' This runs after binding, so the selection reflects the new current row.
            UpdateStatus()
        Catch ex As System.Exception
            ' On failure _users and the grid keep the previous data, and only the status line
            ' shows the error.
            _statusLabel.Text = "加载失败：" & ex.Message
        Finally
            ' The flag is cleared in Finally so that a failed load does not block later refreshes.
            _busy = False
        End Try
    End Function

End Class
