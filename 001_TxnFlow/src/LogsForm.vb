' A read-only log viewer dialog that builds its whole layout in code: a header, a filter bar,
' tabbed grids, a status line and a button row. When first shown it fills the filter combos once,
' then loads logs. Search, refresh and first show all run LoadLogsAsync, which fetches org/team
' logs, task logs and visible org events from AuthService. It then narrows each list in memory by
' the picked date range and team and binds it to its grid. A _busy flag stops loads from
' overlapping, and switching tabs resets the date pickers to that tab's default window.
Imports TxnFlow.UiTheme

Partial Public Class LogsForm

    Private ReadOnly _auth As AuthService
    Private ReadOnly _session As UserSession

    ''' <summary>
    ''' True while LoadLogsAsync is between its first await and its Finally, so clicking search or
    ''' refresh during a load returns at once instead of starting a second overlapping fetch.
    ''' </summary>
    Private _busy As Boolean
    ''' <summary>
    ''' Set before any await in LoadChoicesAsync, so the combos are filled at most once. If loading
    ''' fails part-way, the items already added stay and loading is not retried.
    ''' </summary>
    Private _choicesLoaded As Boolean

    ''' <summary>
    ''' ToString returns Name, so the ComboBox shows the name while SelectedId reads Id. The "all"
    ''' entries use Id 0, which LoadLogsAsync treats as no filter.
    ''' </summary>
    Private NotInheritable Class ComboItem
        Public Property Id As Long
        Public Property Name As String
        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    ''' <summary>
    ''' Only stores the services and builds controls; no data is fetched until the Shown event.
    ''' </summary>
    Public Sub New(auth As AuthService, session As UserSession)
        _auth = auth
        _session = session
        InitializeUi()
    End Sub

    Private Sub InitializeUi()
        SuspendLayout()
        ' With automatic scaling off, the pixel sizes and offsets used below apply exactly as
        ' written.
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Text = "操作日志"
        Font = BaseFont
        BackColor = Color.White
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(1120, 640)
        MinimumSize = New Size(900, 520)
        Icon = UiTheme.LoadAppIcon()

        Dim header As New Panel()
        header.Dock = DockStyle.Top
        header.Height = 60
        header.BackColor = Color.FromArgb(245, 248, 253)
        header.Controls.Add(New Label() With {.Text = "操作日志", .Font = TitleFont, .ForeColor = TextPrimary, .AutoSize = True, .Location = New Point(20, 8)})
        header.Controls.Add(New Label() With {.Text = "事件日志默认最近 7 天；其他日志默认最近 30 天，可通过时间范围查询", .Font = SmallFont, .ForeColor = TextMuted, .AutoSize = True, .Location = New Point(22, 36)})

        Dim filterBar As New FlowLayoutPanel()
        filterBar.Dock = DockStyle.Top
        filterBar.Height = 44
        filterBar.Padding = New Padding(16, 7, 16, 4)
        filterBar.BackColor = Color.White
        ' Keeps every filter on one row; when the window is narrower than the row, the controls at
        ' the end are cut off rather than wrapped.
        filterBar.WrapContents = False

        filterBar.Controls.Add(New Label() With {.Text = "组织", .AutoSize = True, .Margin = New Padding(0, 6, 4, 0), .ForeColor = TextMuted})
        _orgCombo = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 170, .Margin = New Padding(0, 3, 12, 0)}
        filterBar.Controls.Add(_orgCombo)

        filterBar.Controls.Add(New Label() With {.Text = "团队", .AutoSize = True, .Margin = New Padding(0, 6, 4, 0), .ForeColor = TextMuted})
        _teamCombo = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 150, .Margin = New Padding(0, 3, 12, 0)}
        filterBar.Controls.Add(_teamCombo)

        filterBar.Controls.Add(New Label() With {.Text = "角色", .AutoSize = True, .Margin = New Padding(0, 6, 4, 0), .ForeColor = TextMuted})
        _roleCombo = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 150, .Margin = New Padding(0, 3, 12, 0), .Visible = False}
        filterBar.Controls.Add(_roleCombo)

        filterBar.Controls.Add(New Label() With {.Text = "从", .AutoSize = True, .Margin = New Padding(0, 6, 4, 0), .ForeColor = TextMuted})
        _fromPicker = New DateTimePicker() With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "yyyy-MM-dd", .Width = 110, .Margin = New Padding(0, 3, 6, 0)}
        filterBar.Controls.Add(_fromPicker)

        filterBar.Controls.Add(New Label() With {.Text = "到", .AutoSize = True, .Margin = New Padding(0, 6, 4, 0), .ForeColor = TextMuted})
        _toPicker = New DateTimePicker() With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "yyyy-MM-dd", .Width = 110, .Margin = New Padding(0, 3, 8, 0)}
        filterBar.Controls.Add(_toPicker)

        Dim searchBtn As New Button() With {.Text = "查询", .Width = 70, .Height = 28, .FlatStyle = FlatStyle.System, .Margin = New Padding(0, 1, 0, 0)}
        ' Search and refresh both go through LoadLogsAsync, which catches its own errors and
        ' reports them in the status label.
        AddHandler searchBtn.Click,
            Async Sub(s As Object, e As EventArgs)
                Await LoadLogsAsync()
            End Sub
        filterBar.Controls.Add(searchBtn)

        ' The grids turn off automatic column generation, so only columns added through AddColumn
        ' appear, each bound by DataPropertyName to a property of the bound item.
        _tabs = New TabControl() With {.Dock = DockStyle.Fill, .Font = BaseFont}
        _eventGrid = MakeGrid()
        _orgGrid = MakeGrid()
        _roleGrid = MakeGrid()
        _taskGrid = MakeGrid()
        AddColumn(_eventGrid, "时间", "CreatedText", 150)
        AddColumn(_eventGrid, "范围", "ScopeText", 80)
        AddColumn(_eventGrid, "组织", "OrgName", 150, True)
        AddColumn(_eventGrid, "团队", "TeamName", 130)
        AddColumn(_eventGrid, "事件", "Title", 220)
        AddColumn(_eventGrid, "内容", "Content", 260)
        AddColumn(_orgGrid, "时间", "CreatedText", 150)
        AddColumn(_orgGrid, "动作", "Action", 140)
        AddColumn(_orgGrid, "组织", "OrgName", 150, True)
        AddColumn(_orgGrid, "团队", "TeamName", 130)
        AddColumn(_orgGrid, "操作人", "UserName", 100)
        AddColumn(_orgGrid, "备注", "Note", 240)
        AddColumn(_roleGrid, "时间", "CreatedText", 150)
        AddColumn(_roleGrid, "动作", "Action", 120)
        AddColumn(_roleGrid, "角色", "RoleName", 130, True)
        AddColumn(_roleGrid, "组织", "OrgName", 140)
        AddColumn(_roleGrid, "团队", "TeamName", 110)
        AddColumn(_roleGrid, "操作人", "UserName", 100)
        AddColumn(_roleGrid, "备注", "Note", 260)
        AddColumn(_taskGrid, "时间", "CreatedText", 150)
        AddColumn(_taskGrid, "动作", "Action", 110)
        AddColumn(_taskGrid, "事务", "TeamName", 280, True)
        AddColumn(_taskGrid, "操作人", "UserName", 100)
        AddColumn(_taskGrid, "备注", "Note", 320)

        ' SetDefaultRange compares the selected tab's text with this exact title, so renaming this
        ' page would give it the 30-day default.
        AddPage("事件日志", _eventGrid)
        AddPage("组织 / 团队日志", _orgGrid)
        AddPage("事务日志", _taskGrid)
        ' Changing tabs only resets the pickers to the new tab's default window; the grids are not
        ' reloaded until search or refresh runs.
        AddHandler _tabs.SelectedIndexChanged,
            Sub()
                SetDefaultRange()
            End Sub

        _statusLabel = New Label() With {.Dock = DockStyle.Bottom, .Height = 32, .Padding = New Padding(20, 0, 20, 0), .TextAlign = ContentAlignment.MiddleLeft, .ForeColor = TextMuted, .Font = SmallFont, .Text = "加载中…"}

        Dim btnRow As New FlowLayoutPanel()
        btnRow.Dock = DockStyle.Bottom
        btnRow.FlowDirection = FlowDirection.RightToLeft
        btnRow.Height = 50
        btnRow.Padding = New Padding(16, 8, 16, 8)
        Dim closeBtn As New Button() With {.Text = "关闭", .Width = 88, .Height = 32, .FlatStyle = FlatStyle.System, .DialogResult = DialogResult.Cancel}
        AddHandler closeBtn.Click, Sub() Close()
        Dim refreshBtn As New Button() With {.Text = "刷新", .Width = 88, .Height = 32, .FlatStyle = FlatStyle.System, .Margin = New Padding(8, 0, 0, 0)}
        AddHandler refreshBtn.Click,
            Async Sub(s As Object, e As EventArgs)
                Await LoadLogsAsync()
            End Sub
        btnRow.Controls.Add(closeBtn)
        btnRow.Controls.Add(refreshBtn)

        ' Docked controls are laid out starting from the last one added. So header and filterBar
        ' stack at the top, btnRow then _statusLabel stack at the bottom, and _tabs, added first,
        ' fills what remains.
        Controls.Add(_tabs)
        Controls.Add(_statusLabel)
        Controls.Add(btnRow)
        Controls.Add(filterBar)
        Controls.Add(header)
        CancelButton = closeBtn
        AddHandler Shown, AddressOf FormShown
        ' Gives the pickers their starting values before the first load in FormShown reads them.
        SetDefaultRange()
        ResumeLayout(True)
    End Sub

    Private Sub AddPage(title As String, grid As DataGridView)
        Dim page As New TabPage(title) With {.BackColor = Color.White}
        page.Controls.Add(grid)
        _tabs.TabPages.Add(page)
    End Sub

    ''' <summary>
    ''' Each grid is read-only with single full-row selection and no user-added rows, so it only
    ''' displays whatever list is assigned to DataSource.
    ''' </summary>
    Private Shared Function MakeGrid() As DataGridView
        Return New DataGridView() With {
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
    .RowTemplate = New DataGridViewRow() With {.Height = 28},
    .DefaultCellStyle = New DataGridViewCellStyle() With {
        .Font = SmallFont,
        .ForeColor = TextPrimary,
        .SelectionBackColor = Color.FromArgb(219, 234, 254),
        .SelectionForeColor = TextPrimary,
        .Padding = New Padding(4, 0, 4, 0)
    },
    .ColumnHeadersDefaultCellStyle = New DataGridViewCellStyle() With {
        .BackColor = Color.FromArgb(243, 245, 249),
        .ForeColor = TextMuted,
        .Font = BoldFont
    }
}
    End Function

    ''' <summary>
    ''' With fill set, the column stretches over the leftover grid width; otherwise it keeps the
    ''' given pixel width. Sorting by header click is turned off.
    ''' </summary>
    Private Shared Sub AddColumn(grid As DataGridView, title As String, prop As String, width As Integer, Optional fill As Boolean = False)
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {
            .HeaderText = title,
            .DataPropertyName = prop,
            .Width = width,
            .AutoSizeMode = If(fill, DataGridViewAutoSizeColumnMode.Fill, DataGridViewAutoSizeColumnMode.None),
            .SortMode = DataGridViewColumnSortMode.NotSortable
        })
    End Sub


    ''' <summary>
    ''' Selected tab "事件日志" gives From = today minus 7 days. Any other tab, or no selected tab,
    ''' gives today minus 30. To is always today.
    ''' </summary>
    Private Sub SetDefaultRange()
        Dim defaultDays = If(_tabs.SelectedTab IsNot Nothing AndAlso _tabs.SelectedTab.Text = "事件日志", 7, 30)
        _fromPicker.Value = DateTime.Today.AddDays(-defaultDays)
        _toPicker.Value = DateTime.Today
    End Sub

    ''' <summary>
    ''' Returns 0 when nothing is selected or the item is not a ComboItem, the same as the "all"
    ''' entries, so an empty or failed combo means no filter.
    ''' </summary>
    Private Function SelectedId(combo As ComboBox) As Long
        Dim item = TryCast(combo.SelectedItem, ComboItem)
        If item IsNot Nothing Then Return item.Id
        Return 0
    End Function

    ''' <summary>
    ''' Choices load before logs, so on the first load the org and team combos already sit on their
    ''' Id 0 "all" entries.
    ''' </summary>
    Private Async Sub FormShown(sender As Object, e As EventArgs)
        Await LoadChoicesAsync()
        Await LoadLogsAsync()
    End Sub

    Private Async Function LoadChoicesAsync() As Task
        If _choicesLoaded Then Return
        _choicesLoaded = True
        Try
            ' Index 0 is the "all organizations" entry and is selected below, so the first query
            ' is not limited to one organization.
            _orgCombo.Items.Add(New ComboItem() With {.Id = 0, .Name = "全部可见组织"})
            Dim orgs As List(Of OrganizationInfo)
            ' Super admins get the list from ListOrganizationsAsync, everyone else from
            ' ListMyOrganizationsAsync, both keyed by the session user.
            If _session.IsSuperAdmin Then
                orgs = Await _auth.ListOrganizationsAsync(_session.UserId)
            Else
                orgs = Await _auth.ListMyOrganizationsAsync(_session.UserId)
            End If
            ' orgSeen removes duplicate Ids across both sources. An organization known only
            ' through a session team is appended under that team's OrgName, and teams with no
            ' OrgId are skipped.
            Dim orgSeen As New HashSet(Of Long)()
            For Each org In orgs
                If orgSeen.Add(org.Id) Then _orgCombo.Items.Add(New ComboItem() With {.Id = org.Id, .Name = org.Name})
            Next
            For Each team As TeamInfo In _session.Teams
                If team.OrgId.HasValue AndAlso orgSeen.Add(team.OrgId.Value) Then
                    _orgCombo.Items.Add(New ComboItem() With {.Id = team.OrgId.Value, .Name = team.OrgName})
                End If
            Next
            _orgCombo.SelectedIndex = 0

            _teamCombo.Items.Add(New ComboItem() With {.Id = 0, .Name = "全部团队"})
            For Each team As TeamInfo In _session.Teams
                _teamCombo.Items.Add(New ComboItem() With {.Id = team.Id, .Name = team.Name})
            Next
            _teamCombo.SelectedIndex = 0

            _roleCombo.Items.Add(New ComboItem() With {.Id = 0, .Name = "全部角色"})
            For Each role As OrgRoleInfo In _session.Roles
                _roleCombo.Items.Add(New ComboItem() With {.Id = role.Id, .Name = role.Name})
            Next
            _roleCombo.SelectedIndex = 0
        Catch ex As Exception
            _statusLabel.Text = "加载筛选项失败：" & ex.Message
        End Try
    End Function

    Private Async Function LoadLogsAsync() As Task
        If _busy Then Return
        _busy = True
        _statusLabel.Text = "正在加载日志…"
        Try
            ' The range is half-open: fromDate is midnight of the From day and toDate is midnight
            ' after the To day. With From = To = day D, rows from D 00:00 up to, but not
            ' including, D+1 00:00 pass.
            Dim fromDate = _fromPicker.Value.Date
            Dim toDate = _toPicker.Value.Date.AddDays(1)
            ' Days back from today to fromDate plus 2, at least 1, and raised to 30 in the calls
            ' below. From 45 days ago gives 47, so 47 days are requested; from 7 days ago gives 9,
            ' so 30 are requested.
            Dim userDays = Math.Max(1, (DateTime.Today - fromDate).Days + 2)
            Dim orgId = SelectedId(_orgCombo)
            Dim teamId = SelectedId(_teamCombo)
            ' Org Id 0 becomes Nothing, so the services are called without an organization filter.
            Dim orgFilterId As Long? = If(orgId > 0, orgId, DirectCast(Nothing, Long?))

            Dim orgLogs = Await _auth.ListOrgTeamLogsForUserAsync(_session.UserId, Math.Max(userDays, 30), orgFilterId)
            Dim taskLogs = Await _auth.ListTaskLogsForUserAsync(_session.UserId, Math.Max(userDays, 30), orgFilterId)
            ' Events are requested with only the user id, so the organization combo does not
            ' narrow them; only the date and team filters below apply.
            Dim eventsFromDb = Await _auth.ListVisibleOrgEventsAsync(_session.UserId)

            ' teamId 0 keeps every row. Otherwise a row passes only when its TeamId has a value
            ' equal to the selection, so rows with no team are dropped.
            Dim filteredOrgLogs = orgLogs.Where(Function(x) x.CreatedAt >= fromDate AndAlso x.CreatedAt < toDate AndAlso (teamId = 0 OrElse (x.TeamId.HasValue AndAlso x.TeamId.Value = teamId))).ToList()
            Dim filteredTaskLogs = taskLogs.Where(Function(x) x.CreatedAt >= fromDate AndAlso x.CreatedAt < toDate AndAlso (teamId = 0 OrElse (x.TeamId.HasValue AndAlso x.TeamId.Value = teamId))).ToList()
            Dim filteredEvents = eventsFromDb.Where(Function(x) x.CreatedAt >= fromDate AndAlso x.CreatedAt < toDate AndAlso (teamId = 0 OrElse (x.TeamId.HasValue AndAlso x.TeamId.Value = teamId))).ToList()

            ' Setting DataSource to Nothing first clears the old binding before each grid gets its
            ' newly filtered list.
            _orgGrid.DataSource = Nothing
            _orgGrid.DataSource = filteredOrgLogs
            _taskGrid.DataSource = Nothing
            _taskGrid.DataSource = filteredTaskLogs
            _eventGrid.DataSource = Nothing
            _eventGrid.DataSource = filteredEvents
            _statusLabel.Text = $"事件 {filteredEvents.Count} 条 · 组织/团队 {filteredOrgLogs.Count} 条 · 事务 {filteredTaskLogs.Count} 条"
        Catch ex As Exception
            _statusLabel.Text = "加载失败：" & ex.Message
        Finally
            ' Runs on success and failure alike, so a failed load does not block later searches or
            ' refreshes.
            _busy = False
        End Try
    End Function

End Class
