Partial Public Class UserAdminForm

    Private _grid As DataGridView
    Private _statusLabel As Label

    Private Sub InitializeUi()
        SuspendLayout()

        Me.AutoScaleMode = AutoScaleMode.None
        Text = "用户管理"
        Font = UiTheme.BaseFont
        BackColor = Color.White
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(900, 560)
        MinimumSize = New Size(760, 460)
        Icon = UiTheme.LoadAppIcon()

        ' 头部
        Dim headerPanel As New Panel With {.Dock = DockStyle.Top, .Height = 72, .BackColor = Color.FromArgb(245, 248, 253), .Padding = New Padding(20, 10, 20, 6)}
        headerPanel.Controls.Add(New Label With {.Text = "用户管理", .Font = UiTheme.TitleFont, .ForeColor = UiTheme.TextPrimary, .AutoSize = True, .Location = New Point(18, 8)})
        headerPanel.Controls.Add(New Label With {.Text = "管理员只能管理自己创建的用户；团队成员在团队管理中维护", .Font = UiTheme.SmallFont, .ForeColor = UiTheme.TextMuted, .AutoSize = True, .Location = New Point(21, 42)})

        ' 工具栏
        Dim toolbar As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 46, .Padding = New Padding(16, 6, 16, 4), .BackColor = Color.White}
        toolbar.WrapContents = False
        AddToolbarButton(toolbar, "＋ 新增用户", AddressOf AddUserClicked, primary:=True)
        AddToolbarButton(toolbar, "重置密码", AddressOf ResetPasswordClicked)
        AddToolbarButton(toolbar, "改名", AddressOf RenameUserClicked)
        AddToolbarButton(toolbar, "启用/停用", AddressOf ToggleActiveClicked)
        AddToolbarButton(toolbar, "删除用户", AddressOf DeleteUserClicked)
        AddToolbarButton(toolbar, "分配团队", AddressOf AssignTeamsClicked)
        AddToolbarButton(toolbar, "刷新", AddressOf RefreshClicked)
        If _session.IsReadOnly Then
            For Each b As Button In toolbar.Controls.OfType(Of Button)()
                If b.Text <> "刷新" Then b.Enabled = False
            Next
        End If

        ' 表格
        _grid = New DataGridView With {
            .Dock = DockStyle.Fill,
            .BackgroundColor = Color.White,
            .BorderStyle = BorderStyle.None,
            .RowHeadersVisible = False,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .ReadOnly = True,
            .MultiSelect = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .AutoGenerateColumns = False,
            .EnableHeadersVisualStyles = False,
            .ColumnHeadersHeight = 34,
            .RowTemplate = New DataGridViewRow() With {.Height = 30},
            .DefaultCellStyle = New DataGridViewCellStyle With {
                .Font = UiTheme.BaseFont,
                .ForeColor = UiTheme.TextPrimary,
                .SelectionBackColor = Color.FromArgb(219, 234, 254),
                .SelectionForeColor = UiTheme.TextPrimary,
                .Padding = New Padding(4, 0, 4, 0)
            },
            .ColumnHeadersDefaultCellStyle = New DataGridViewCellStyle With {
                .BackColor = Color.FromArgb(243, 245, 249),
                .ForeColor = UiTheme.TextMuted,
                .Font = UiTheme.BoldFont
            }
        }
        AddColumn(_grid, "用户 ID", NameOf(UserInfo.Id), 70)
        AddColumn(_grid, "用户名", NameOf(UserInfo.Username), 110)
        AddColumn(_grid, "姓名", NameOf(UserInfo.DisplayName), 100)
        AddColumn(_grid, "所属团队", NameOf(UserInfo.TeamText), 260, fill:=True)
        AddColumn(_grid, "角色", NameOf(UserInfo.RoleText), 80)
        AddColumn(_grid, "状态", NameOf(UserInfo.ActiveText), 70)
        AddColumn(_grid, "最近登录", NameOf(UserInfo.LastLoginText), 140)
        AddHandler _grid.SelectionChanged, Sub(s, e) UpdateStatus()

        ' 状态栏
        _statusLabel = New Label With {.Dock = DockStyle.Bottom, .Height = 36, .Padding = New Padding(20, 0, 20, 0), .TextAlign = ContentAlignment.MiddleLeft, .ForeColor = UiTheme.TextMuted, .Font = UiTheme.SmallFont, .Text = "加载中…"}

        ' 底部按钮
        Dim buttonPanel As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 56, .Padding = New Padding(16, 10, 16, 10)}
        Dim btnClose As New Button With {.Text = "关闭", .Width = 88, .Height = 34, .FlatStyle = FlatStyle.System, .DialogResult = DialogResult.Cancel}
        AddHandler btnClose.Click, Sub() Me.Close()
        buttonPanel.Controls.Add(btnClose)

        Me.Controls.Add(_grid)
        Me.Controls.Add(_statusLabel)
        Me.Controls.Add(buttonPanel)
        Me.Controls.Add(toolbar)
        Me.Controls.Add(headerPanel)

        Me.CancelButton = btnClose
        AddHandler Me.Shown, AddressOf FormShown

        ResumeLayout(True)
    End Sub

End Class
