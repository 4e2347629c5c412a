''' <summary>
''' 组织管理：创建 / 解散 / 恢复 / 移交创建者与有效期。
''' </summary>
Public Class OrganizationForm
    Inherits DpiForm

    Private ReadOnly _auth As AuthService
    Private ReadOnly _session As UserSession
    Private _grid As DataGridView
    Private _statusLabel As Label
    ''' <summary>
    ''' Holds the rows last returned by the service; the grid binds to this list, and CreateClicked
    ''' checks its count to decide whether a non-privileged user may self-create.
    ''' </summary>
    Private _orgs As New List(Of OrganizationInfo)
    ''' <summary>
    ''' Set while RefreshOrgsAsync runs, so a second refresh started in that window returns at once
    ''' and does nothing instead of overlapping the first.
    ''' </summary>
    Private _busy As Boolean
    Private ReadOnly _isSuper As Boolean
    Private ReadOnly _canOrgLifecycle As Boolean
    Private ReadOnly _canOrgCreate As Boolean
    Private _newButton As Button

    Public Sub New(auth As AuthService, session As UserSession)
        _auth = auth
        _session = session
        _isSuper = session.IsSuperAdmin
        ' Capabilities come from the function types of the session's teams and are computed once
        ' here, so later changes to the session's teams do not affect an open form.
        _canOrgLifecycle = session.Teams.Any(Function(x) x.FunctionType = "org_lifecycle")
        _canOrgCreate = session.Teams.Any(Function(x) x.FunctionType = "org_create")
        InitializeUi()
    End Sub

    Private Sub InitializeUi()
        SuspendLayout()
        AutoScaleMode = AutoScaleMode.None
        Text = "组织管理"
        Font = UiTheme.BaseFont
        BackColor = Color.White
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(900, 560)
        MinimumSize = New Size(760, 460)
        Icon = UiTheme.LoadAppIcon()

        Dim header As New Panel With {.Dock = DockStyle.Top, .Height = 72, .BackColor = Color.FromArgb(245, 248, 253)}
        header.Controls.Add(New Label With {.Text = If(_isSuper, "组织管理（超级管理员）", "我的组织"), .Font = UiTheme.TitleFont, .ForeColor = UiTheme.TextPrimary, .AutoSize = True, .Location = New Point(20, 10)})
        header.Controls.Add(New Label With {.Text = "一个组织一个管理员；组织可解散/恢复，团队删除/恢复在团队管理中操作", .Font = UiTheme.SmallFont, .ForeColor = UiTheme.TextMuted, .AutoSize = True, .Location = New Point(22, 44)})

        Dim toolbar As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 92, .Padding = New Padding(16, 6, 16, 4), .WrapContents = True}
        _newButton = AddButton(toolbar, "＋ 新建组织", AddressOf CreateClicked, True)
        ' Visibility is wider than the enabled state set in RefreshOrgsAsync, which looks only at
        ' super rights, the loaded organization count and the create quota.
        _newButton.Visible = _isSuper OrElse _canOrgCreate OrElse _session.IsAdmin OrElse _session.OrgCreateQuota > 0
        AddButton(toolbar, "移交创建者", AddressOf TransferClicked)
        ' Reviewing join requests is offered only to admins, while applying to join is offered to
        ' everyone.
        AddButton(toolbar, "加入申请", AddressOf JoinRequestsClicked).Visible = _session.IsAdmin
        AddButton(toolbar, "申请加入组织", AddressOf JoinOrganizationClicked).Visible = True
        ' The button is always shown; AdminSettingsClicked itself refuses anyone but the selected
        ' organization's creator.
        AddButton(toolbar, "管理员设置", AddressOf AdminSettingsClicked)
        AddButton(toolbar, "设置有效期", AddressOf ExpiryClicked).Visible = _isSuper
        Dim dissolveBtn = AddButton(toolbar, "解散", AddressOf DissolveClicked)
        Dim restoreBtn = AddButton(toolbar, "恢复", AddressOf RestoreClicked)
        Dim limitBtn = AddButton(toolbar, "团队上限", AddressOf TeamLimitClicked)
        AddButton(toolbar, "申请团队数量", AddressOf RequestTeamLimitClicked)
        ' Super admins set expiry directly, so extension requests are hidden from them, and
        ' ApplyExtensionClicked also returns early for them.
        AddButton(toolbar, "申请延期", AddressOf ApplyExtensionClicked).Visible = Not _isSuper
        ' The handler also lets the organization's creator dissolve or restore, but the button
        ' itself appears only for admins and org_lifecycle team members.
        dissolveBtn.Visible = _session.IsAdmin OrElse _canOrgLifecycle
        restoreBtn.Visible = _session.IsAdmin OrElse _canOrgLifecycle
        ' TeamLimitClicked also accepts members of a team_limit team, but this button is shown
        ' only to super admins.
        limitBtn.Visible = _isSuper
        AddButton(toolbar, "刷新", AddressOf RefreshClicked)

        _grid = New DataGridView With {
            .Dock = DockStyle.Fill, .BackgroundColor = Color.White, .BorderStyle = BorderStyle.None,
            .RowHeadersVisible = False, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
            .ReadOnly = True, .MultiSelect = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .AutoGenerateColumns = False, .EnableHeadersVisualStyles = False,
            .ColumnHeadersHeight = 34, .RowTemplate = New DataGridViewRow With {.Height = 30},
            .DefaultCellStyle = New DataGridViewCellStyle With {
                .Font = UiTheme.BaseFont, .ForeColor = UiTheme.TextPrimary,
                .SelectionBackColor = Color.FromArgb(219, 234, 254), .SelectionForeColor = UiTheme.TextPrimary,
                .Padding = New Padding(4, 0, 4, 0)},
            .ColumnHeadersDefaultCellStyle = New DataGridViewCellStyle With {
                .BackColor = Color.FromArgb(243, 245, 249), .ForeColor = UiTheme.TextMuted, .Font = UiTheme.BoldFont}
        }
        AddColumn("组织 ID", "Id", 80)
        AddColumn("组织名称", "Name", 220, True)
        AddColumn("管理员", "AdminName", 140)
        AddColumn("团队数", "TeamCount", 70)
        AddColumn("上限", "MaxTeams", 60)
        AddColumn("有效期", "ExpiryText", 150)
        ' Double-clicking a row opens team management for that organization; see OrgDoubleClick.
        AddHandler _grid.CellDoubleClick, AddressOf OrgDoubleClick
        AddColumn("状态", "StatusText", 90)
        AddColumn("创建时间", "CreatedText", 160)
        ' Starts with a loading text, which RefreshOrgsAsync replaces with a count or an error
        ' message.
        _statusLabel = New Label With {.Dock = DockStyle.Bottom, .Height = 36, .Padding = New Padding(20, 0, 20, 0), .TextAlign = ContentAlignment.MiddleLeft, .ForeColor = UiTheme.TextMuted, .Font = UiTheme.SmallFont, .Text = "加载中…"}

        Dim footer As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft, .Height = 56, .Padding = New Padding(16, 10, 16, 10)}
        Dim closeBtn = New Button With {.Text = "关闭", .Width = 88, .Height = 34, .FlatStyle = FlatStyle.System, .DialogResult = DialogResult.Cancel}
        AddHandler closeBtn.Click, Sub() Close()
        footer.Controls.Add(closeBtn)

        ' Docking works in reverse order of adding, so header and footer, added last, take the
        ' outer edges, toolbar and status label sit inside them, and the grid, added first, fills
        ' what is left.
        Controls.Add(_grid)
        Controls.Add(_statusLabel)
        Controls.Add(footer)
        Controls.Add(toolbar)
        Controls.Add(header)
        ' Esc triggers the close button; its DialogResult of Cancel also ends the dialog when the
        ' form is shown modally.
        CancelButton = closeBtn
        ' The list loads on Shown, not in the constructor, so the window is visible before the
        ' asynchronous call starts.
        AddHandler Shown, AddressOf FormShown
        ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Columns bind by property name to OrganizationInfo because AutoGenerateColumns is off; only a
    ''' column created with fill set to True stretches to absorb extra width.
    ''' </summary>
    Private Sub AddColumn(title As String, prop As String, width As Integer, Optional fill As Boolean = False)
        _grid.Columns.Add(New DataGridViewTextBoxColumn With {
            .HeaderText = title, .DataPropertyName = prop, .Width = width,
            .AutoSizeMode = If(fill, DataGridViewAutoSizeColumnMode.Fill, DataGridViewAutoSizeColumnMode.None),
            .SortMode = DataGridViewColumnSortMode.NotSortable})
    End Sub

    ''' <summary>
    ''' Returns the button so callers can set Visible or keep a reference. A primary button switches
    ''' to Flat style because the System style lets the OS draw it and ignores BackColor.
    ''' </summary>
    Private Shared Function AddButton(panel As FlowLayoutPanel, text As String, handler As EventHandler, Optional primary As Boolean = False) As Button
        Dim btn = New Button With {.Text = text, .AutoSize = True, .Height = 32, .Margin = New Padding(0, 0, 8, 0), .FlatStyle = FlatStyle.System, .Padding = New Padding(8, 0, 8, 0)}
        If primary Then
            btn.BackColor = UiTheme.Accent
            btn.ForeColor = Color.White
            btn.FlatStyle = FlatStyle.Flat
            btn.FlatAppearance.BorderSize = 0
        End If
        AddHandler btn.Click, handler
        panel.Controls.Add(btn)
        Return btn
    End Function

    Private Sub OrgDoubleClick(sender As Object, e As DataGridViewCellEventArgs)
        ' RowIndex -1 means the header was double-clicked.
        If e.RowIndex < 0 Then Return
        Dim org = SelectedOrg()
        ' Dissolved organizations do not open team management.
        If org Is Nothing OrElse org.IsDeleted Then Return
        Using form As New TeamAdminForm(_auth, _session, org.Id)
            form.ShowDialog(Me)
        End Using
        ' The refresh is started without being awaited, so the dialog handler returns first;
        ' RefreshOrgsAsync reports its own errors in the status label.
        Call RefreshOrgsAsync()
    End Sub

    Private Function SelectedOrg() As OrganizationInfo
        ' Returns Nothing when the grid has no current row, for example an empty list, or when the
        ' row is not bound to an OrganizationInfo.
        Return TryCast(_grid.CurrentRow?.DataBoundItem, OrganizationInfo)
    End Function

    Private Sub OrgTeamsClicked(sender As Object, e As EventArgs)
        ' Passes Nothing instead of an organization id, unlike OrgDoubleClick.
        Using form As New TeamAdminForm(_auth, _session, Nothing)
            form.ShowDialog(Me)
        End Using
        Call RefreshOrgsAsync()
    End Sub

    Private Sub OrgUsersClicked(sender As Object, e As EventArgs)
        Using form As New UserAdminForm(_auth, _session)
            form.ShowDialog(Me)
        End Using
        Call RefreshOrgsAsync()
    End Sub

    Private Sub JoinOrganizationClicked(sender As Object, e As EventArgs)
        Using form As New OrgJoinForm(_auth, _session)
            form.ShowDialog(Me)
        End Using
    End Sub

    Private Sub JoinRequestsClicked(sender As Object, e As EventArgs)
        Using form As New OrgJoinReviewForm(_auth, _session)
            form.ShowDialog(Me)
        End Using
    End Sub

    Private Sub ExtensionApprovalClicked(sender As Object, e As EventArgs)
        ' Only super admins open the system events dialog from here.
        If Not _isSuper Then Return
        Using form As New SystemEventsForm(_auth, _session)
            form.ShowDialog(Me)
        End Using
        Call RefreshOrgsAsync()
    End Sub

    ' 窗体打开加载组织列表。
    Private Async Sub FormShown(sender As Object, e As EventArgs)
        Await RefreshOrgsAsync()
    End Sub

    ' 刷新组织列表；超级管理员看全部，其他管理员只看自己管理的组织。
    Private Async Function RefreshOrgsAsync() As Task
        If _busy Then Return
        _busy = True
        Try
            ' The list from the service replaces _orgs only after the call succeeds, so on failure
            ' the grid keeps its previous rows.
            If _isSuper Then _orgs = Await _auth.ListOrganizationsAsync(_session.UserId) Else _orgs = Await _auth.ListMyOrganizationsAsync(_session.UserId)
            ' Clearing the source first forces the grid to rebuild its rows from the new list.
            _grid.DataSource = Nothing
            _grid.DataSource = _orgs
            ' Example: a non-super user with one organization and a quota of 0 sees the button
            ' disabled; with no organizations, or a quota of 1, it is enabled.
            _newButton.Enabled = _isSuper OrElse _orgs.Count = 0 OrElse _session.OrgCreateQuota > 0
            _statusLabel.Text = If(_isSuper, $"共 {_orgs.Count} 个组织", $"我的组织：{_orgs.Count} 个")
        Catch ex As Exception
            _statusLabel.Text = "加载失败：" & ex.Message
        Finally
            _busy = False
        End Try
    End Function

    ' 刷新列表；保持弹窗打开。
    Private Async Sub RefreshClicked(sender As Object, e As EventArgs)
        Await RefreshOrgsAsync()
    End Sub

    ' 创建组织。
    Private Async Sub CreateClicked(sender As Object, e As EventArgs)
        If Not _isSuper AndAlso Not _canOrgCreate Then
            ' Users without super or org_create rights take the self-create path. It creates an
            ' organization for themselves, and does nothing without a message if they already have
            ' one and no create quota left.
            If _orgs.Count > 0 AndAlso _session.OrgCreateQuota <= 0 Then Return
            Using namePrompt As New PromptForm("新建组织", "组织名称", False, False)
                If namePrompt.ShowDialog(Me) <> DialogResult.OK Then Return
                Try
                    ' PromptForm.LastValue is shared by all prompts and holds the text of the most
                    ' recently confirmed one.
                    Await _auth.CreateMyOrganizationAsync(_session.UserId, PromptForm.LastValue)
                    Await RefreshOrgsAsync()
                Catch ex As Exception
                    MessageBox.Show(Me, "创建组织失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End Try
                Return
            End Using
        End If
        ' Super admins and org_create members name the organization and choose its administrator.
        Using namePrompt As New PromptForm("新建组织", "组织名称", False, False)
            If namePrompt.ShowDialog(Me) <> DialogResult.OK Then Return
            ' Copied now because the next prompt overwrites the shared PromptForm.LastValue.
            Dim newName As String = PromptForm.LastValue
            Using adminPrompt As New PromptForm("新建组织", "组织管理员用户名", False, False)
                If adminPrompt.ShowDialog(Me) <> DialogResult.OK Then Return
                Try
                    ' An exception from resolving the username or from creating the organization
                    ' ends up in the same warning.
                    Dim adminId As Long = Await _auth.ResolveUsernameAsync(PromptForm.LastValue)
                    Await _auth.CreateOrganizationAsync(_session.UserId, newName, adminId)
                    Await RefreshOrgsAsync()
                Catch ex As Exception
                    MessageBox.Show(Me, "创建组织失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End Try
            End Using
        End Using
    End Sub

    ' 设置组织有效期。
    Private Async Sub ExpiryClicked(sender As Object, e As EventArgs)
        Dim org = SelectedOrg()
        If org Is Nothing Then Return
        ' The system management organization is refused here before any prompt opens.
        If org.IsSystem Then
            MessageBox.Show(Me, "TnxFlow系统管理组织不能设置有效期。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Using prompt As New PromptForm("组织有效期", "格式 yyyy-MM-dd HH:mm，留空表示永久", False, False)
            prompt.AllowEmpty = True
            ' Prefills the current expiry in the same pattern the prompt asks for; an empty field
            ' means no expiry.
            prompt.SetValue(If(org.ExpiresAt.HasValue, org.ExpiresAt.Value.ToString("yyyy-MM-dd HH:mm"), ""))
            If prompt.ShowDialog(Me) <> DialogResult.OK Then Return
            Dim raw = PromptForm.LastValue.Trim()
            ' Stays Nothing for blank input, which is sent as a permanent organization.
            Dim expiresAt As DateTime? = Nothing
            If raw.Length > 0 Then
                Dim parsed As DateTime
                ' TryParse follows the current culture, so other formats it accepts also work;
                ' text with no time part parses as midnight.
                If Not DateTime.TryParse(raw, parsed) Then
                    MessageBox.Show(Me, "日期格式不正确。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If
                expiresAt = parsed
            End If
            Try
                Await _auth.SetOrganizationExpiryAsync(_session.UserId, org.Id, expiresAt)
                Await RefreshOrgsAsync()
            Catch ex As Exception
                MessageBox.Show(Me, "设置失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    ' 选择成员移交组织创建者；新创建者自动成为管理员，原创建者保留为普通用户。
    Private Async Sub TransferClicked(sender As Object, e As EventArgs)
        Dim org = SelectedOrg()
        ' Dissolved organizations cannot be transferred.
        If org Is Nothing OrElse org.IsDeleted Then Return
        If org.IsSystem Then
            MessageBox.Show(Me, "TnxFlow系统管理组织不能移交创建者。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim members As List(Of UserInfo)
        Try
            ' The members are loaded first so the picker can offer them; if loading fails the
            ' transfer stops before any dialog.
            members = Await _auth.ListOrganizationMembersAsync(org.Id)
        Catch ex As Exception
            MessageBox.Show(Me, "移交创建者失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        Using picker As New UserPickerForm("移交创建者", $"从「{org.Name}」成员选择，或输入用户名/ID", members)
            If picker.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                Dim newCreator As Long
                ' Resolution order: a picked member's id, then typed text that parses as a number
                ' and is used directly as an id, then typed text looked up as a username. A
                ' username made only of digits is therefore treated as an id.
                If picker.SelectedUser IsNot Nothing Then
                    newCreator = picker.SelectedUser.Id
                ElseIf Not Long.TryParse(picker.TypedText.Trim(), newCreator) Then
                    newCreator = Await _auth.ResolveUsernameAsync(picker.TypedText.Trim())
                End If
                ' Appointing the organization administrator uses SetOrganizationAdministratorAsync instead.
                Await _auth.TransferOrganizationCreatorAsync(_session.UserId, org.Id, newCreator)
                MessageBox.Show(Me, "创建者已移交；管理员由新创建者任命或撤换，团队管理员不变。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Await RefreshOrgsAsync()
            Catch ex As Exception
                MessageBox.Show(Me, "移交创建者失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    ' 设置当前选中组织的唯一管理员。
    Private Async Sub AdminSettingsClicked(sender As Object, e As EventArgs)
        Dim org = SelectedOrg()
        If org Is Nothing OrElse org.IsDeleted Then Return
        If org.IsSystem Then
            MessageBox.Show(Me, "TxnFlow系统管理组织不能设置管理员。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' Only the creator may change the administrator; being super admin or the current
        ' administrator is not enough here.
        If org.CreatedBy <> _session.UserId Then
            MessageBox.Show(Me, "只有组织创建者可以设置管理员。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Using prompt As New PromptForm("管理员设置", "输入管理员用户名；留空表示撤销当前管理员", False, False)
            prompt.AllowEmpty = True
            If prompt.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                ' Blank input clears the administrator and the creator keeps management; any other
                ' text is resolved as a username and set as administrator.
                If PromptForm.LastValue.Trim().Length = 0 Then
                    Await _auth.ClearOrganizationAdministratorAsync(_session.UserId, org.Id)
                    MessageBox.Show(Me, "已撤销组织管理员，由创建者管理。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    Dim uid As Long = Await _auth.ResolveUsernameAsync(PromptForm.LastValue.Trim())
                    Await _auth.SetOrganizationAdministratorAsync(_session.UserId, org.Id, uid)
                    MessageBox.Show(Me, "已设置组织管理员。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                ' Runs after either branch so the administrator column shows the change.
                Await RefreshOrgsAsync()
            Catch ex As Exception
                MessageBox.Show(Me, "设置失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    ' 任命指定用户为组织管理员。
    Private Async Sub AddOrgAdminClicked(sender As Object, e As EventArgs)
        Dim org = SelectedOrg()
        If org Is Nothing OrElse org.IsDeleted Then Return
        If org.IsSystem Then
            MessageBox.Show(Me, "TnxFlow系统管理组织不能任命管理员。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' Same creator-only rule as AdminSettingsClicked.
        If org.CreatedBy <> _session.UserId Then
            MessageBox.Show(Me, "只有组织创建者可以任命管理员。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Using prompt As New PromptForm("设置组织管理员", "输入用户名", False, False)
            If prompt.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                ' Unlike AdminSettingsClicked, the input is not trimmed, and the grid is not
                ' refreshed afterwards, so the administrator column updates only on a later
                ' refresh.
                Dim uid As Long = Await _auth.ResolveUsernameAsync(PromptForm.LastValue)
                Await _auth.SetOrganizationAdministratorAsync(_session.UserId, org.Id, uid)
                MessageBox.Show(Me, "已任命组织管理员。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                MessageBox.Show(Me, "设置失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    ' 撤销当前组织管理员，保留创建者的管理权。
    Private Async Sub RemoveOrgAdminClicked(sender As Object, e As EventArgs)
        Dim org = SelectedOrg()
        If org Is Nothing OrElse org.IsDeleted Then Return
        If org.IsSystem Then
            MessageBox.Show(Me, "TnxFlow系统管理组织不能撤销管理员。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If org.CreatedBy <> _session.UserId Then
            MessageBox.Show(Me, "只有组织创建者可以撤销管理员。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' Asks for confirmation first; answering No leaves the administrator unchanged.
        If MessageBox.Show(Me, "确定撤销当前组织管理员？撤销后由创建者管理。", "撤销管理员", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        Try
            ' The grid is not refreshed afterwards.
            Await _auth.ClearOrganizationAdministratorAsync(_session.UserId, org.Id)
            MessageBox.Show(Me, "已撤销组织管理员。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(Me, "撤销失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ' 申请当前组织有效期延期。
    Private Async Sub ApplyExtensionClicked(sender As Object, e As EventArgs)
        ' Super admins set expiry directly with ExpiryClicked.
        If _isSuper Then Return
        Dim org = SelectedOrg()
        Dim days As Integer
        Dim reason As String
        Dim roleName As String
        Dim userName As String
        Dim assignedRoleId As Long? = Nothing
        Dim assignedUserId As Long? = Nothing
        If org Is Nothing OrElse org.IsDeleted Then Return
        If org.IsSystem Then
            MessageBox.Show(Me, "TnxFlow系统管理组织不能申请延期。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Using dayPrompt As New PromptForm("申请组织延期", "延期天数（1-3650）", False, False)
            dayPrompt.SetValue("365")
            ' Cancelling, or text that is not an integer, ends the request with no message; the
            ' field is prefilled with 365.
            If dayPrompt.ShowDialog(Me) <> DialogResult.OK OrElse Not Integer.TryParse(PromptForm.LastValue.Trim(), days) Then Return
            Using reasonPrompt As New PromptForm("申请组织延期", "延期原因", False, False)
                If reasonPrompt.ShowDialog(Me) <> DialogResult.OK Then Return
                reason = PromptForm.LastValue
                Using rolePrompt As New PromptForm("延期申请", "指派处理角色（可留空）", False, False)
                    ' The role and the user to notify are optional; blank input leaves the
                    ' matching id as Nothing.
                    rolePrompt.AllowEmpty = True
                    If rolePrompt.ShowDialog(Me) <> DialogResult.OK Then Return
                    roleName = PromptForm.LastValue.Trim()
                    Using userPrompt As New PromptForm("延期申请", "通知某人用户名（可留空）", False, False)
                        userPrompt.AllowEmpty = True
                        If userPrompt.ShowDialog(Me) <> DialogResult.OK Then Return
                        userName = PromptForm.LastValue.Trim()
                        Try
                            ' Names are resolved only when entered, and inside the same Try as the
                            ' submission, so an unknown role or username stops the request before
                            ' it is sent.
                            If roleName.Length > 0 Then
                                assignedRoleId = Await _auth.ResolveOrgRoleIdAsync(org.Id, roleName)
                            End If
                            If userName.Length > 0 Then
                                assignedUserId = Await _auth.ResolveUsernameAsync(userName)
                            End If
                            Await _auth.ApplyOrganizationExtensionAsync(_session.UserId, org.Id, days, reason, assignedRoleId, assignedUserId)
                            MessageBox.Show(Me, "延期申请已提交。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Catch ex As Exception
                            MessageBox.Show(Me, "申请失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        End Try
                    End Using
                End Using
            End Using
        End Using
    End Sub

    ' 管理员申请提高所在组织的团队数量上限。
    Private Async Sub RequestTeamLimitClicked(sender As Object, e As EventArgs)
        Dim org = SelectedOrg()
        Dim maxCount As Integer
        ' Only a missing selection is checked; a dissolved organization still gets through to the
        ' request call.
        If org Is Nothing Then Return
        If org.IsSystem Then
            MessageBox.Show(Me, "TnxFlow系统管理组织不能申请团队数量。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If _isSuper Then
            MessageBox.Show(Me, "超级管理员请直接使用「团队上限」。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Using prompt As New PromptForm("申请团队数量", "请输入 5、10、20 或 100", False, False)
            If prompt.ShowDialog(Me) <> DialogResult.OK Then Return
            ' Only the integer parse is checked here, so 7 is sent as 7 even though the prompt
            ' lists 5, 10, 20 and 100.
            If Not Integer.TryParse(PromptForm.LastValue.Trim(), maxCount) Then
                MessageBox.Show(Me, "请输入 5、10、20 或 100。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            Try
                Await _auth.ApplyTeamLimitRequestAsync(_session.UserId, org.Id, maxCount, "申请调整团队数量")
                MessageBox.Show(Me, "申请已提交，等待系统管理组织处理。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                MessageBox.Show(Me, "申请失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    ' 调整所选组织的团队数量上限（超级管理员或团队数量管理团队）。
    Private Async Sub TeamLimitClicked(sender As Object, e As EventArgs)
        ' Permission is checked before anything else, so an unauthorized user gets this message
        ' even with no row selected.
        If Not _isSuper AndAlso Not _session.Teams.Any(Function(t) t.FunctionType = "team_limit") Then
            MessageBox.Show(Me, "只有超级管理员或团队数量管理团队可以调整团队上限。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim org = SelectedOrg()
        Dim maxValue As Integer
        If org Is Nothing Then Return
        If org.IsSystem Then
            MessageBox.Show(Me, "TnxFlow系统管理组织不能调整团队上限。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Using prompt As New PromptForm("团队数量上限", "每个组织允许的团队数（正整数）", False, False)
            ' Prefills the organization's current limit; cancelling or entering a non-integer
            ' returns with no message.
            prompt.SetValue(org.MaxTeams.ToString())
            If prompt.ShowDialog(Me) <> DialogResult.OK OrElse Not Integer.TryParse(PromptForm.LastValue.Trim(), maxValue) Then Return
            Try
                Await _auth.SetOrganizationTeamLimitAsync(_session.UserId, org.Id, maxValue)
                Await RefreshOrgsAsync()
            Catch ex As Exception
                MessageBox.Show(Me, "设置失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    ' 解散所选组织（可恢复）。
    Private Async Sub DissolveClicked(sender As Object, e As EventArgs)
        Dim org = SelectedOrg()
        If org Is Nothing OrElse org.IsDeleted Then Return
        If org.IsSystem Then
            MessageBox.Show(Me, "TnxFlow系统管理组织不能解散。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' Allowed for org_lifecycle team members, super admins or the organization's creator;
        ' others get a message.
        If Not _canOrgLifecycle AndAlso Not _isSuper AndAlso org.CreatedBy <> _session.UserId Then
            MessageBox.Show(Me, "只有组织创建者或组织删除恢复团队可以解散组织。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' The default button is No, so pressing Enter does not dissolve.
        If MessageBox.Show(Me, $"确定解散「{org.Name}」吗？可恢复。", "解散组织", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        Try
            Await _auth.DissolveOrganizationAsync(_session.UserId, org.Id)
            Await RefreshOrgsAsync()
        Catch ex As Exception
            MessageBox.Show(Me, "解散失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ' 恢复所选已解散的组织。
    Private Async Sub RestoreClicked(sender As Object, e As EventArgs)
        Dim org = SelectedOrg()
        ' Only dissolved organizations can be restored; an active selection returns with no
        ' message.
        If org Is Nothing OrElse Not org.IsDeleted Then Return
        If org.IsSystem Then
            MessageBox.Show(Me, "TnxFlow系统管理组织不能恢复。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If Not _canOrgLifecycle AndAlso Not _isSuper AndAlso org.CreatedBy <> _session.UserId Then
            MessageBox.Show(Me, "只有组织创建者或组织删除恢复团队可以恢复组织。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' Restore runs with no confirmation, and on success the list reloads so the status column
        ' shows the change.
        Try
            Await _auth.RestoreOrganizationAsync(_session.UserId, org.Id)
            Await RefreshOrgsAsync()
        Catch ex As Exception
            MessageBox.Show(Me, "恢复失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Class
