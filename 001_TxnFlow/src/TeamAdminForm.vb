''' <summary>
''' 团队管理：新建/成员/改名/删除恢复/授予管理权/刷新。
''' 仅显示您已经加入的团队。
''' </summary>
Public Class TeamAdminForm

    ''' <summary>
    ''' Service behind every toolbar action and the refresh. Each mutating call passes
    ''' _session.UserId as the acting user.
    ''' </summary>
    Private ReadOnly _auth As AuthService
    Private ReadOnly _session As UserSession
    ''' <summary>
    ''' When set, RefreshTeamsAsync keeps only teams whose OrgId equals this value. When it is
    ''' Nothing, the whole list from ListTeamsForOrgAdminAsync is shown.
    ''' </summary>
    Private ReadOnly _orgFilterId As Long?
    ''' <summary>
    ''' List currently bound to the grid. A successful refresh replaces it with a new list; a failed
    ''' load leaves the previous one bound.
    ''' </summary>
    Private _teams As New List(Of TeamInfo)
    ''' <summary>
    ''' Reentrancy flag for RefreshTeamsAsync. A refresh requested while another is still awaiting
    ''' is dropped, not queued.
    ''' </summary>
    Private _busy As Boolean

    ''' <summary>
    ''' Only the UI is built here. The first data load waits for the Shown event, so the window is
    ''' visible before any service call.
    ''' </summary>
    Public Sub New(auth As AuthService, session As UserSession, Optional orgFilterId As Long? = Nothing)
        _auth = auth
        _session = session
        _orgFilterId = orgFilterId
        InitializeUi()
    End Sub

    Private Sub InitializeUi()
        SuspendLayout()
        ' With scaling off, every size and location below is in fixed pixels.
        AutoScaleMode = AutoScaleMode.None
        Text = "团队管理"
        Font = UiTheme.BaseFont
        BackColor = Color.White
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(720, 500)
        MinimumSize = New Size(620, 420)
        Icon = UiTheme.LoadAppIcon()

        Dim header As New Panel With {.Dock = DockStyle.Top, .Height = 72, .BackColor = Color.FromArgb(245, 248, 253)}
        header.Controls.Add(New Label With {.Text = "团队管理", .Font = UiTheme.TitleFont, .ForeColor = UiTheme.TextPrimary,
                                            .AutoSize = True, .Location = New Point(20, 10)})
        header.Controls.Add(New Label With {.Text = "这里只显示您已经加入的团队；双击组织进入可查看该组织团队",
                                            .Font = UiTheme.SmallFont, .ForeColor = UiTheme.TextMuted,
                                            .AutoSize = True, .Location = New Point(22, 44)})

        Dim toolbar As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 46,
                                                 .Padding = New Padding(16, 6, 16, 4), .WrapContents = False}
        ' Only the first button gets the primary (accent) styling; the rest use system styling.
        AddButton(toolbar, "＋ 新建团队", AddressOf NewTeamClicked, True)
        AddButton(toolbar, "成员", AddressOf MembersClicked, False)
        AddButton(toolbar, "邀请", AddressOf InviteByIdClicked, False)
        AddButton(toolbar, "改名", AddressOf RenameTeamClicked, False)
        ' 功能团队：仅超管且系统组织成员可见
        If _session.IsSuperAdmin AndAlso _session.IsSystemOrgMember Then
            ' This button is only added when the session is both super admin and a system-org
            ' member, so FunctionalTeamClicked is reachable only for those users.
            AddButton(toolbar, "功能团队", AddressOf FunctionalTeamClicked, False)
        End If
        AddButton(toolbar, "删除/恢复", AddressOf DeleteRestoreClicked, False)
        AddButton(toolbar, "管理权", AddressOf GrantManagerClicked, False)
        AddButton(toolbar, "刷新", AddressOf RefreshClicked, False)

        ' The grid is read-only with single full-row selection, so CurrentRow identifies exactly
        ' one TeamInfo for the row-based actions. AutoGenerateColumns is off, so only the six
        ' columns added below appear.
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
            .RowTemplate = New DataGridViewRow With {.Height = 30},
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
        ' DataPropertyName binds each column to a TeamInfo property. Only the name column is set
        ' to Fill, so it absorbs any extra width.
        AddColumn("团队名称", "Name", 220, True)
        AddColumn("组织", "OrgName", 130, False)
        AddColumn("状态", "StatusText", 80, False)
        AddColumn("类型", "FunctionText", 90, False)
        AddColumn("成员数", "MemberCount", 80, False)
        AddColumn("创建时间", "CreatedText", 160, False)

        _statusLabel = New Label With {
            .Dock = DockStyle.Bottom, .Height = 36, .Padding = New Padding(20, 0, 20, 0),
            .TextAlign = ContentAlignment.MiddleLeft, .ForeColor = UiTheme.TextMuted,
            .Font = UiTheme.SmallFont, .Text = "加载中…"
        }

        Dim bottom As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft,
                                                .Height = 56, .Padding = New Padding(16, 10, 16, 10)}
        Dim btnClose As New Button With {.Text = "关闭", .Width = 88, .Height = 34, .FlatStyle = FlatStyle.System,
                                         .DialogResult = DialogResult.Cancel}
        AddHandler btnClose.Click, Sub(s, e) Close()
        bottom.Controls.Add(btnClose)

        ' Docked controls added later are laid out first. Header is therefore the top strip with
        ' the toolbar below it, the close panel sits at the very bottom with the status label
        ' above it, and the grid fills what remains.
        Controls.Add(_grid)
        Controls.Add(_statusLabel)
        Controls.Add(bottom)
        Controls.Add(toolbar)
        Controls.Add(header)
        ' Esc triggers btnClose and closes the form.
        CancelButton = btnClose
        AddHandler Shown, AddressOf FormShown
        ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Header clicks do not sort, so rows keep the order the service returned.
    ''' </summary>
    Private Sub AddColumn(title As String, prop As String, width As Integer, Optional fill As Boolean = False)
        _grid.Columns.Add(New DataGridViewTextBoxColumn With {
            .HeaderText = title, .DataPropertyName = prop, .Width = width,
            .AutoSizeMode = If(fill, DataGridViewAutoSizeColumnMode.Fill, DataGridViewAutoSizeColumnMode.None),
            .SortMode = DataGridViewColumnSortMode.NotSortable
        })
    End Sub

    ''' <summary>
    ''' A primary button switches to Flat style, because System-styled buttons are drawn by the OS
    ''' theme and ignore BackColor.
    ''' </summary>
    Private Shared Sub AddButton(panel As FlowLayoutPanel, text As String, handler As EventHandler, Optional primary As Boolean = False)
        Dim b As New Button With {.Text = text, .AutoSize = True, .Height = 32, .Margin = New Padding(0, 0, 8, 0),
                                  .FlatStyle = FlatStyle.System, .Padding = New Padding(8, 0, 8, 0)}
        If primary Then
            b.BackColor = UiTheme.Accent : b.ForeColor = Color.White
            b.FlatStyle = FlatStyle.Flat : b.FlatAppearance.BorderSize = 0
        End If
        AddHandler b.Click, handler
        panel.Controls.Add(b)
    End Sub

    Private Sub SelfAccountClicked(sender As Object, e As EventArgs)
        Using dlg As New SelfAccountForm(_auth, _session)
            dlg.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Async Sub event handler; RefreshTeamsAsync catches its own exceptions, so nothing escapes
    ''' here.
    ''' </summary>
    Private Async Sub FormShown(sender As Object, e As EventArgs)
        Await RefreshTeamsAsync()
    End Sub

    Private Async Function RefreshTeamsAsync() As Task
        If _busy Then Exit Function
        _busy = True
        Try
            Dim teams = Await _auth.ListTeamsForOrgAdminAsync(_session.UserId)
            ' Nullable.Equals compares the two Long? values. With filter 5, a team with OrgId 5 is
            ' kept, while one with OrgId 7 or Nothing is dropped.
            If _orgFilterId.HasValue Then teams = teams.Where(Function(x) Nullable.Equals(x.OrgId, _orgFilterId)).ToList()
            _teams = teams
            ' Clearing DataSource first forces the grid to rebuild its rows from the new list
            ' rather than keep the old binding.
            _grid.DataSource = Nothing
            _grid.DataSource = _teams
            _statusLabel.Text = $"共 {_teams.Count} 个团队（仅显示您已加入的团队）"
        Catch ex As Exception
            ' On failure only the status text changes; the previously bound teams stay visible.
            _statusLabel.Text = "加载失败：" & ex.Message
        Finally
            ' Resetting in Finally matters: if an exception left _busy True, every later refresh
            ' would exit immediately.
            _busy = False
        End Try
    End Function

    Private Async Sub RefreshClicked(sender As Object, e As EventArgs)
        Await RefreshTeamsAsync()
    End Sub

    Private Async Sub NewTeamClicked(sender As Object, e As EventArgs)
        ' 团队配额已满时提示并返回
        Dim quotaMsg As String
        Try
            ' The quota is checked before the name prompt opens, so a user at the limit never gets
            ' to type a name.
            quotaMsg = Await _auth.GetTeamQuotaMessageAsync(_session.UserId)
        Catch ex As Exception
            MessageBox.Show(Me, "新建团队失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End Try
        ' A non-blank message means creation is refused and its text is shown as is; a null or
        ' blank result means creation may proceed.
        If Not String.IsNullOrWhiteSpace(quotaMsg) Then
            MessageBox.Show(Me, quotaMsg, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        Using dlg As New PromptForm("新建团队", "团队名称", False, False)
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            Try
                ' The name comes from the shared PromptForm.LastValue, which holds the value of
                ' the most recently confirmed prompt, not from the dlg instance.
                Await _auth.CreateTeamAsync(_session.UserId, PromptForm.LastValue)
                Await RefreshTeamsAsync()
            Catch ex As Exception
                MessageBox.Show(Me, "新建团队失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    Private Async Sub DeleteRestoreClicked(sender As Object, e As EventArgs)
        If _grid.CurrentRow Is Nothing Then Exit Sub
        Dim team = TryCast(_grid.CurrentRow.DataBoundItem, TeamInfo)
        If team Is Nothing Then Exit Sub
        Try
            ' The one button toggles: a deleted team is restored with no confirmation, and a live
            ' team goes through the checks below before deletion.
            If team.IsDeleted Then
                Await _auth.RestoreTeamAsync(_session.UserId, team.Id)
            Else
                ' 系统组织的团队不允许删除
                Dim isSysOrg As Boolean = team.OrgId.HasValue AndAlso Await _auth.IsSystemOrganizationAsync(team.OrgId.Value)
                ' isSysOrg uses AndAlso, so a team with no OrgId never calls
                ' IsSystemOrganizationAsync and counts as not a system-org team.
                If isSysOrg Then
                    MessageBox.Show(Me, "TnxFlow系统管理组织的团队不能删除。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If
                ' Button2 makes "No" the default, so pressing Enter does not delete.
                If MessageBox.Show(Me, $"确定删除团队「{team.Name}」吗？可恢复。", "删除团队", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Exit Sub
                Await _auth.DeleteTeamAsync(_session.UserId, team.Id)
            End If
            ' Runs after either restore or delete. It is skipped when the user declines or the
            ' team is blocked, because those paths exit first.
            Await RefreshTeamsAsync()
        Catch ex As Exception
            MessageBox.Show(Me, "操作失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Async Sub GrantManagerClicked(sender As Object, e As EventArgs)
        If _grid.CurrentRow Is Nothing Then Exit Sub
        Dim team = TryCast(_grid.CurrentRow.DataBoundItem, TeamInfo)
        ' Deleted teams are ignored for granting, as they are for renaming.
        If team Is Nothing OrElse team.IsDeleted Then Exit Sub
        Try
            ' 选项来自该团队成员
            Dim members = Await _auth.ListTeamMembersAsync(team.Id)
            ' Members and explicit manager IDs come from two separate calls and are merged only
            ' for display.
            Dim managerIds = Await _auth.ListTeamManagerIdsAsync(team.Id)
            ' 已有管理权者（含创建者）
            Dim haveManagerIds As New HashSet(Of Long)(managerIds)
            ' The creator counts as a manager even when absent from managerIds. A CreatedBy of 0
            ' or below is treated as no creator.
            If team.CreatedBy > 0 Then haveManagerIds.Add(team.CreatedBy)
            ' 已有管理权者在名称后加标注
            For Each u In members
                ' Only the display name of the member objects passed to the picker is changed. For
                ' example, member 42 in haveManagerIds is listed with the "已有管理权" suffix, but can
                ' still be chosen.
                If haveManagerIds.Contains(u.Id) Then u.DisplayName &= "（已有管理权）"
            Next
            ' 从团队成员中选择，或输入用户名/ID
            Using dlg As New UserPickerForm("团队管理权", "从团队成员选择，或输入用户名/ID", members)
                If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
                ' The key is the picked user's Username, or the trimmed typed text when nothing
                ' was picked.
                Dim key As String = If(dlg.SelectedUser IsNot Nothing, dlg.SelectedUser.Username, dlg.TypedText.Trim())
                Dim uid As Long
                ' Resolution order: picked user's Id, then typed text that parses as Long (for
                ' example "1024" gives uid 1024 with no lookup), then a username lookup via
                ' ResolveUsernameAsync.
                If dlg.SelectedUser IsNot Nothing Then
                    uid = dlg.SelectedUser.Id
                ElseIf Long.TryParse(key, uid) Then
                ' 纯数字：按 ID 处理
                Else
                    uid = Await _auth.ResolveUsernameAsync(key)
                End If
                ' The grid is not refreshed afterwards, since none of its columns shows managers.
                Await _auth.GrantTeamManagerAsync(_session.UserId, team.Id, uid)
                MessageBox.Show(Me, "已授予团队管理权。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End Using
        Catch ex As Exception
            MessageBox.Show(Me, "授予失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Async Sub FunctionalTeamClicked(sender As Object, e As EventArgs)
        ' 功能团队：仅超管可见。
        Using dlg As New FunctionSelectForm()
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            Dim name = dlg.TeamName
            ' Only a zero-length name is rejected here.
            If name.Length = 0 Then
                MessageBox.Show(Me, "团队名称不能为空。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information) : Exit Sub
            End If
            ' 将中文功能映射到固定功能类型
            Dim functionType As String = Nothing
            ' The cases must match the labels FunctionSelectForm offers character for character;
            ' any other label leaves functionType Nothing.
            Select Case dlg.SelectedFunction
                Case "组织延期" : functionType = "extension"
                Case "创建组织审批" : functionType = "approval"
                Case "团队数量管理" : functionType = "team_limit"
                Case "账号管理" : functionType = "account"
                Case "组织删除恢复" : functionType = "org_lifecycle"
                Case "组织创建" : functionType = "org_create"
            End Select
            ' A label that matched no case exits silently, with no message and no creation.
            If functionType Is Nothing Then Exit Sub
            Try
                Await _auth.CreateFunctionalTeamAsync(_session.UserId, name, functionType)
                ' Reload so the new team appears with its FunctionText.
                Await RefreshTeamsAsync()
            Catch ex As Exception
                MessageBox.Show(Me, "创建失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    Private Async Sub InviteByIdClicked(sender As Object, e As EventArgs)
        If _grid.CurrentRow Is Nothing Then Exit Sub
        Dim team = TryCast(_grid.CurrentRow.DataBoundItem, TeamInfo)
        If team Is Nothing Then Exit Sub
        ' The raw text, ID or username, is passed unparsed to InviteUserToTeamByKeyAsync, which
        ' does the resolving. This differs from the grant flow, which resolves on the client.
        Using dlg As New PromptForm("邀请用户", $"输入要邀请加入「{team.Name}」的用户 ID 或用户名", False, False)
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            Try
                Await _auth.InviteUserToTeamByKeyAsync(_session.UserId, team.Id, PromptForm.LastValue)
                MessageBox.Show(Me, "邀请已发送，等待用户同意。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
                ' Refreshes after sending, although the invitation still awaits the user's
                ' consent.
                Await RefreshTeamsAsync()
            Catch ex As Exception
                MessageBox.Show(Me, "邀请失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    Private Async Sub RenameTeamClicked(sender As Object, e As EventArgs)
        If _grid.CurrentRow Is Nothing Then Exit Sub
        Dim team = TryCast(_grid.CurrentRow.DataBoundItem, TeamInfo)
        If team Is Nothing OrElse team.IsDeleted Then Exit Sub
        Using dlg As New PromptForm("团队改名", "新团队名称", False, False)
            ' The prompt opens with the current name filled in.
            dlg.SetValue(team.Name)
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            Try
                Await _auth.RenameTeamAsync(_session.UserId, team.Id, PromptForm.LastValue)
                Await RefreshTeamsAsync()
            Catch ex As Exception
                MessageBox.Show(Me, "改名失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    Private Async Sub MembersClicked(sender As Object, e As EventArgs)
        ' 打开团队成员管理
        If _grid.CurrentRow Is Nothing Then Exit Sub
        Dim team = TryCast(_grid.CurrentRow.DataBoundItem, TeamInfo)
        If team Is Nothing Then Exit Sub
        ' The team list is reloaded only when the members dialog returns OK. Any other result
        ' leaves the grid, including the member counts, unchanged.
        Using dlg As New TeamMembersForm(_auth, _session, team)
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                ' 成员有变更时刷新列表
                Await RefreshTeamsAsync()
            End If
        End Using
    End Sub

End Class
