''' <summary>
''' Window for managing administrator accounts. It loads the admin list from AuthService into a
''' read-only grid and offers buttons to create, set expiry, grant or revoke admin rights, reset
''' passwords, force-recover accounts, open organization applications, and enable or disable
''' accounts. Each service call passes the session's UserId as the acting user, and most successful
''' actions then call RefreshAdminsAsync, which rebinds the grid to a freshly fetched list.
''' Row-based actions read the bound UserInfo through SelectedAdmin. Prompt-based actions read their
''' input from the shared PromptForm.LastValue or AdminExpiryForm.LastExpiresAt once the dialog
''' returns OK.
''' </summary>
Public Class AdminManageForm
    Inherits DpiForm

    Private ReadOnly _auth As AuthService
    Private ReadOnly _session As UserSession
    Private _grid As DataGridView
    ''' <summary>
    ''' Holds the list currently bound to the grid; it is replaced only after a successful load.
    ''' </summary>
    Private _admins As New List(Of UserInfo)
    Private _statusLabel As Label
    ''' <summary>
    ''' Set only inside RefreshAdminsAsync, to stop overlapping loads from running.
    ''' </summary>
    Private _busy As Boolean

    Public Sub New(ByVal auth As AuthService, ByVal session As UserSession)
        _auth = auth
        _session = session
        InitializeUi()
    End Sub

    Private Sub InitializeUi()
        SuspendLayout()
        AutoScaleMode = AutoScaleMode.None
        Text = "管理员管理"
        Font = UiTheme.BaseFont
        BackColor = Color.White
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(960, 560)
        MinimumSize = New Size(820, 460)
        Icon = UiTheme.LoadAppIcon()

        Dim header As New Panel With {
            .Dock = DockStyle.Top, .Height = 72, .BackColor = Color.FromArgb(245, 248, 253)
        }
        header.Controls.Add(New Label With {
            .Text = "管理员管理", .Font = UiTheme.TitleFont, .ForeColor = UiTheme.TextPrimary,
            .AutoSize = True, .Location = New Point(20, 10)
        })
        header.Controls.Add(New Label With {
            .Text = "超级管理员可设置管理员有效期；过期后该管理员及其用户、团队只读，提醒停止",
            .Font = UiTheme.SmallFont, .ForeColor = UiTheme.TextMuted,
            .AutoSize = True, .Location = New Point(22, 44)
        })

        Dim btnPanel As New FlowLayoutPanel With {
            .Dock = DockStyle.Top, .Height = 46, .Padding = New Padding(16, 6, 16, 4), .WrapContents = False
        }
        ' Only this first button gets the primary accent style.
        AddButton(btnPanel, "＋ 新建管理员", AddressOf NewAdminClicked, True)
        AddButton(btnPanel, "设置有效期", AddressOf ExpiryClicked)
        AddButton(btnPanel, "授予管理员", AddressOf GrantAdminClicked)
        AddButton(btnPanel, "取消管理员", AddressOf RevokeAdminClicked)
        AddButton(btnPanel, "重置密码", AddressOf ResetClicked)
        AddButton(btnPanel, "强制找回", AddressOf ForceRecoverClicked)
        AddButton(btnPanel, "创建组织申请", AddressOf ApplicationsClicked)
        AddButton(btnPanel, "启用/停用", AddressOf ToggleClicked)
        AddButton(btnPanel, "刷新", AddressOf RefreshClicked)

        ' With AutoGenerateColumns off, only the columns added by AddColumn appear. Each one binds
        ' through DataPropertyName to the UserInfo property of that name.
        _grid = New DataGridView With {
            .Dock = DockStyle.Fill, .BackgroundColor = Color.White, .BorderStyle = BorderStyle.None,
            .RowHeadersVisible = False, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
            .ReadOnly = True, .MultiSelect = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .AutoGenerateColumns = False, .EnableHeadersVisualStyles = False,
            .ColumnHeadersHeight = 34, .RowTemplate = New DataGridViewRow() With {.Height = 30},
            .DefaultCellStyle = New DataGridViewCellStyle() With {
                .Font = UiTheme.BaseFont, .ForeColor = UiTheme.TextPrimary,
                .SelectionBackColor = Color.FromArgb(219, 234, 254), .SelectionForeColor = UiTheme.TextPrimary,
                .Padding = New Padding(4, 0, 4, 0)
            },
            .ColumnHeadersDefaultCellStyle = New DataGridViewCellStyle() With {
                .BackColor = Color.FromArgb(243, 245, 249), .ForeColor = UiTheme.TextMuted,
                .Font = UiTheme.BoldFont
            }
        }
        AddColumn("用户名", "Username", 110)
        AddColumn("姓名", "DisplayName", 110)
        AddColumn("角色", "RoleText", 115)
        AddColumn("状态", "ActiveText", 70)
        ' The expiry column is the only Fill column, so it absorbs width changes when the window
        ' is resized.
        AddColumn("有效期", "ExpiryText", 210, True)
        AddColumn("团队数", "TeamCount", 85)
        AddColumn("用户数", "UserCount", 85)
        AddColumn("最近登录", "LastLoginText", 140)

        _statusLabel = New Label With {
            .Dock = DockStyle.Bottom, .Height = 36, .Padding = New Padding(20, 0, 20, 0),
            .TextAlign = ContentAlignment.MiddleLeft, .ForeColor = UiTheme.TextMuted,
            .Font = UiTheme.SmallFont, .Text = "加载中…"
        }

        Dim bottom As New FlowLayoutPanel With {
            .Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 56,
            .Padding = New Padding(16, 10, 16, 10)
        }
        Dim closeBtn As New Button With {
            .Text = "关闭", .Width = 88, .Height = 34, .FlatStyle = FlatStyle.System,
            .DialogResult = DialogResult.Cancel
        }
        AddHandler closeBtn.Click, Sub() Close()
        bottom.Controls.Add(closeBtn)

        ' Docking is laid out from the last-added control backwards. The header docks topmost, the
        ' button bar goes under it, the close bar docks at the very bottom with the status label
        ' above it, and the grid, added first, fills what is left.
        Controls.Add(_grid)
        Controls.Add(_statusLabel)
        Controls.Add(bottom)
        Controls.Add(btnPanel)
        Controls.Add(header)
        ' Escape closes the window through CancelButton, and the button's Cancel DialogResult ends
        ' a modal session.
        CancelButton = closeBtn
        ' The first load waits until the form is shown, so the window appears before the service
        ' call is awaited.
        AddHandler Shown, AddressOf FormShown
        ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Adds an unsortable text column of the given pixel width; fill makes it take the remaining
    ''' space instead of keeping that width.
    ''' </summary>
    Private Sub AddColumn(ByVal title As String, ByVal prop As String, ByVal width As Integer,
                          Optional ByVal fill As Boolean = False)
        _grid.Columns.Add(New DataGridViewTextBoxColumn With {
            .HeaderText = title, .DataPropertyName = prop, .Width = width,
            .AutoSizeMode = If(fill, DataGridViewAutoSizeColumnMode.Fill,
                               DataGridViewAutoSizeColumnMode.None), .SortMode = DataGridViewColumnSortMode.NotSortable
        })
    End Sub

    ''' <summary>
    ''' Creates an auto-sized button wired to handler. A primary button switches from System to Flat
    ''' style, because System-styled buttons do not paint a custom BackColor.
    ''' </summary>
    Private Shared Sub AddButton(ByVal panel As FlowLayoutPanel, ByVal text As String,
                                 ByVal handler As EventHandler, Optional ByVal primary As Boolean = False)
        Dim b As New Button With {
            .Text = text, .AutoSize = True, .Height = 32, .Margin = New Padding(0, 0, 8, 0),
            .FlatStyle = FlatStyle.System, .Padding = New Padding(8, 0, 8, 0)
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
    ''' Returns Nothing when there is no current row or its bound item is not a UserInfo; callers
    ''' then return without any message.
    ''' </summary>
    Private Function SelectedAdmin() As UserInfo
        Return TryCast(If(_grid.CurrentRow Is Nothing, Nothing, _grid.CurrentRow.DataBoundItem), UserInfo)
    End Function

    Private Sub ApplicationsClicked(ByVal sender As Object, ByVal e As EventArgs)
        Using dlg As New AdminApplicationsForm(_auth, _session)
            dlg.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Exceptions from loading are caught inside RefreshAdminsAsync, so this async handler does not
    ''' raise them.
    ''' </summary>
    Private Async Sub FormShown(ByVal sender As Object, ByVal e As EventArgs)
        Await RefreshAdminsAsync()
    End Sub

    Private Async Function RefreshAdminsAsync() As Task
        ' A call made while a load is still pending returns at once without waiting. A refresh
        ' requested after an action can therefore be skipped if a load is already running.
        If _busy Then Return
        _busy = True
        Try
            _admins = Await _auth.ListAdminsAsync(_session.UserId)
            ' Clearing the DataSource first drops the old binding before the new list is attached.
            _grid.DataSource = Nothing
            _grid.DataSource = _admins
            _statusLabel.Text = $"共 {_admins.Count} 个管理员账号"
        Catch ex As Exception
            ' On failure the grid keeps its previous rows, because _admins and DataSource are
            ' assigned only after the fetch succeeds.
            _statusLabel.Text = "加载失败：" & ex.Message
        Finally
            ' Resetting in Finally lets later refreshes run even after a failed load.
            _busy = False
        End Try
    End Function

    Private Async Sub RefreshClicked(ByVal sender As Object, ByVal e As EventArgs)
        Await RefreshAdminsAsync()
    End Sub

    ''' <summary>
    ''' The list is reloaded only when the creation dialog reports OK.
    ''' </summary>
    Private Async Sub NewAdminClicked(ByVal sender As Object, ByVal e As EventArgs)
        Using dlg As New AdminNewForm(_auth, _session)
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                Await RefreshAdminsAsync()
            End If
        End Using
    End Sub

    Private Async Sub ExpiryClicked(ByVal sender As Object, ByVal e As EventArgs)
        Dim target = SelectedAdmin()
        If target Is Nothing Then Return
        ' Super admin accounts are turned away here, before the expiry dialog opens.
        If target.IsSuperAdmin Then
            MessageBox.Show(Me, "超级管理员账号永久有效，不能设置有效期。", "TxnFlow",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Using dlg As New AdminExpiryForm(target)
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                ' The chosen expiry is read from the shared AdminExpiryForm.LastExpiresAt, not
                ' from the dlg instance.
                Await _auth.SetAdminExpiryAsync(_session.UserId, target.Id, AdminExpiryForm.LastExpiresAt)
                Await RefreshAdminsAsync()
            Catch ex As Exception
                MessageBox.Show(Me, "设置有效期失败：" & ex.Message, "TxnFlow",
                                MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Works by typed username rather than grid selection, so it can promote a user who is not in
    ''' the admin list.
    ''' </summary>
    Private Async Sub GrantAdminClicked(ByVal sender As Object, ByVal e As EventArgs)
        Using dlg As New PromptForm("授予管理员", "输入要授予管理员权限的用户名", False, False)
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                ' True grants the permission; RevokeAdminClicked makes the same call with False.
                Await _auth.SetAdminPermissionByUsernameAsync(_session.UserId, PromptForm.LastValue, True)
                Await RefreshAdminsAsync()
                ' This confirmation still appears if the reload fails, because RefreshAdminsAsync
                ' handles its own errors and only updates the status label.
                MessageBox.Show(Me, "已授予管理员权限。", "TxnFlow",
                                MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                MessageBox.Show(Me, "操作失败：" & ex.Message, "TxnFlow",
                                MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    Private Async Sub RevokeAdminClicked(ByVal sender As Object, ByVal e As EventArgs)
        Using dlg As New PromptForm("取消管理员", "输入要取消管理员权限的用户名", False, False)
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                Await _auth.SetAdminPermissionByUsernameAsync(_session.UserId, PromptForm.LastValue, False)
                Await RefreshAdminsAsync()
                MessageBox.Show(Me, "已取消管理员权限。", "TxnFlow",
                                MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                MessageBox.Show(Me, "操作失败：" & ex.Message, "TxnFlow",
                                MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Asks for a username, then a new password, then whether to also enable the account and clear
    ''' its admin expiry. Cancelling either prompt aborts before any service call.
    ''' </summary>
    Private Async Sub ForceRecoverClicked(ByVal sender As Object, ByVal e As EventArgs)
        Using dlg As New PromptForm("强制找回", "输入要找回的账号用户名", False, False)
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            ' The username is copied into a local now because the password prompt below overwrites
            ' the shared PromptForm.LastValue.
            Dim username As String = PromptForm.LastValue

            Using pwdDlg As New PromptForm("强制找回", "设置新密码（至少 6 位）", True, True)
                If pwdDlg.ShowDialog(Me) <> DialogResult.OK Then Return
                Dim newPassword As String = PromptForm.LastValue

                ' Yes is the default button, so pressing Enter also enables the account and clears
                ' its expiry.
                Dim enableAccount = (MessageBox.Show(Me, "同时启用账号并清除管理员有效期吗？",
                                                     "强制找回", MessageBoxButtons.YesNo,
                                                     MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) =
                                     DialogResult.Yes)
                Try
                    ' The service returns the username of the recovered account, and that value
                    ' rather than the typed text is shown in the confirmation.
                    Dim actualUsername = Await _auth.ForceRecoverAccountAsync(
                        _session.UserId, username, newPassword, enableAccount)
                    Await RefreshAdminsAsync()
                    MessageBox.Show(Me, $"账号「{actualUsername}」已找回，可使用新密码登录。",
                                    "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Catch ex As Exception
                    MessageBox.Show(Me, "找回失败：" & ex.Message, "TxnFlow",
                                    MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Resets the password of the selected grid row. The grid is not reloaded afterwards, since
    ''' none of its columns change.
    ''' </summary>
    Private Async Sub ResetClicked(ByVal sender As Object, ByVal e As EventArgs)
        Dim target = SelectedAdmin()
        If target Is Nothing Then Return
        Using dlg As New PromptForm("重置管理员密码", $"为 {target.DisplayName} 设置新密码（至少 6 位）", True, True)
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                Await _auth.ResetPasswordAsync(_session.UserId, target.Id, PromptForm.LastValue)
                MessageBox.Show(Me, "密码已重置。", "TxnFlow",
                                MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                MessageBox.Show(Me, "重置失败：" & ex.Message, "TxnFlow",
                                MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    Private Async Sub ToggleClicked(ByVal sender As Object, ByVal e As EventArgs)
        Dim target = SelectedAdmin()
        If target Is Nothing Then Return
        ' Super admins cannot be disabled; the check happens on the client before any call.
        If target.IsSuperAdmin Then
            MessageBox.Show(Me, "不能停用超级管理员账号。", "TxnFlow",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            ' Sends the opposite of the IsActive value loaded into the row. For example, a row
            ' loaded as active sends False. If the row is stale, the request is based on that
            ' stale state.
            Await _auth.SetUserActiveAsync(_session.UserId, target.Id, Not target.IsActive)
            Await RefreshAdminsAsync()
        Catch ex As Exception
            MessageBox.Show(Me, "操作失败：" & ex.Message, "TxnFlow",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Class
