' Builds the main window of a task-tracking desktop app and lays it out as a four-row table:
' toolbar, filter bar, task grid, status bar. The constructor stores the config, auth service and
' session, builds a repository from config and session, and then sets up the UI, tray and timer in
' that order. Session flags (read-only, admin, super-admin, team-only, org-create quota, team
' function types) decide which toolbar buttons, scope choices and the org ID box exist. Grid
' columns bind by property name to display fields of the row objects. The toolbar, context menu
' and grid events all route to shared click handlers.
Imports System.Threading

Partial Public Class MainForm
    Inherits DpiForm

    Private ReadOnly _config As AppConfig
    Private ReadOnly _auth As AuthService
    Private ReadOnly _session As UserSession
    ''' <summary>
    ''' Built in the constructor from this session, so the repository stays tied to one user for the
    ''' form's lifetime.
    ''' </summary>
    Private ReadOnly _repo As TaskRepository
    Private ReadOnly _startMinimized As Boolean
    Private ReadOnly _showEvent As EventWaitHandle

    ''' <summary>
    ''' Assigned at the end of BuildGrid; it is Nothing until InitializeUi has run.
    ''' </summary>
    Private _grid As DataGridView
    Private _tray As NotifyIcon
    Private _wallpaperTimer As System.Windows.Forms.Timer
    Private _trayMenu As ContextMenuStrip
    Private _autoStartItem As ToolStripMenuItem
    Private _timer As System.Windows.Forms.Timer
    Private _statusFilter As ComboBox
    Private _scopeFilter As ComboBox
    Private _showOldDone As CheckBox
    Private _recentOnly As CheckBox
    Private _orgFilterBox As TextBox
    Private _searchBox As TextBox
    Private _dbLabel As ToolStripStatusLabel
    Private _summaryLabel As ToolStripStatusLabel
    Private _reminderLabel As ToolStripStatusLabel
    Private _userLabel As ToolStripStatusLabel
    Private _identityLabel As ToolStripLabel
    Private _reminderForm As ReminderForm

    Private _serverInfo As String = ""

    Private _trayHintShown As Boolean
    Private _reallyExit As Boolean
    Private _logoutRequested As Boolean
    Private _closing As Boolean
    Private _refreshing As Boolean
    Private _checking As Boolean
    ''' <summary>
    ''' Created once in BuildGrid as a bold copy of the base font, so cell styling can reuse one
    ''' instance.
    ''' </summary>
    Private _boldCellFont As Font

    Public Sub New(config As AppConfig, auth As AuthService, session As UserSession, startMinimized As Boolean, showEvent As EventWaitHandle)
        _config = config
        _auth = auth
        _session = session
        ' Config and session are handed together to the repository, so a different user needs a
        ' new MainForm rather than a changed session.
        _repo = New TaskRepository(config, session)
        _startMinimized = startMinimized
        _showEvent = showEvent

        ' InitializeUi runs first, so every control and filter field exists before the tray and
        ' timer are set up.
        InitializeUi()
        InitializeTray()
        InitializeTimer()
    End Sub

    ''' <summary>
    ''' Exposes _logoutRequested to code outside the form.
    ''' </summary>
    Public ReadOnly Property LogoutRequested As Boolean
        Get
            Return _logoutRequested
        End Get
    End Property

#Region "构建界面"

    Private Sub InitializeUi()
        ' Paired with ResumeLayout(True) at the end, so adding the many controls triggers a single
        ' layout pass.
        SuspendLayout()
        ' With no automatic scaling, the sizes and paddings below are raw pixels.
        AutoScaleMode = AutoScaleMode.None
        Text = $"TxnFlow 事务进度管理 - {_session.DisplayName}（{_session.TeamDisplay}）"
        Icon = UiTheme.LoadAppIcon()
        ' Manual placement puts the window 20 pixels from the top-left of the screen instead of
        ' letting Windows choose.
        StartPosition = FormStartPosition.Manual
        Location = New Point(20, 20)
        Size = New Size(1180, 720)
        MinimumSize = New Size(980, 560)
        BackColor = UiTheme.Surface
        Font = UiTheme.BaseFont
        ' KeyPreview lets MainForm_KeyDown see keys before the focused control, which the Ctrl+N,
        ' Ctrl+D and F5 shortcuts named in the filter bar hint depend on.
        KeyPreview = True

        Dim root As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 4,
            .BackColor = UiTheme.Surface
        }
        With root
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            .RowStyles.Add(New RowStyle(SizeType.AutoSize))   ' 工具栏
            .RowStyles.Add(New RowStyle(SizeType.AutoSize))   ' 筛选条
            ' Only the grid row is percent-sized, so it takes all extra height when the window
            ' grows and the other three rows keep their natural size.
            .RowStyles.Add(New RowStyle(SizeType.Percent, 100))  ' 列表铺满
            .RowStyles.Add(New RowStyle(SizeType.AutoSize))   ' 状态栏
        End With

        ' Cell rows 0 to 3 match the order of the RowStyles added above.
        root.Controls.Add(BuildToolbar(), 0, 0)
        root.Controls.Add(BuildFilterBar(), 0, 1)
        root.Controls.Add(BuildGrid(), 0, 2)
        root.Controls.Add(BuildStatusBar(), 0, 3)
        Controls.Add(root)

        AddHandler KeyDown, AddressOf MainForm_KeyDown
        AddHandler Shown, AddressOf MainForm_Shown

        ' 身份提示
        UpdateIdentityUi()

        ' True forces the layout deferred by SuspendLayout to run now.
        ResumeLayout(True)
    End Sub

    ' 工具栏：只读团队成员只保留部分按钮；有写权限者保留全部按钮
    ' 工具栏分两行：第一行操作按钮，第二行系统功能及切换用户、关于
    Private Function BuildToolbar() As Control
        ' 主容器：两行，由上到下
        Dim container As New TableLayoutPanel With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .ColumnCount = 1,
            .RowCount = 2,
            .BackColor = Color.White,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }
        container.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        ' Two fixed 34-pixel rows hold strips that are 32 pixels high and docked Fill, so both
        ' toolbar rows keep a constant height.
        container.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        container.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))

        ' ── 第一行：操作按钮 ──────────────────────
        Dim row1 As New ToolStrip With {
            .Dock = DockStyle.Fill,
            .GripStyle = ToolStripGripStyle.Hidden,
            .BackColor = Color.White,
            .Padding = New Padding(10, 4, 10, 2),
            .AutoSize = False,
            .Height = 32,
            .Font = UiTheme.BaseFont,
            .RenderMode = ToolStripRenderMode.Professional
        }

        ' ── 第二行：系统功能 ──
        Dim row2 As New StatusStrip With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.White,
            .SizingGrip = False,
            .Padding = New Padding(10, 2, 10, 4),
            .AutoSize = False,
            .Height = 32,
            .Font = UiTheme.BaseFont
        }

        ' Read-only sessions get only the viewing buttons and return early, so none of the edit,
        ' admin or org buttons below are ever added for them.
        If _session.IsReadOnly Then
            AddToolButton(row1, "进度", AddressOf HistoryClicked)
            AddToolButton(row1, "回收站", AddressOf RecycleBinClicked)
            AddToolButton(row1, "组织事件", AddressOf OrgEventsClicked)
            AddToolButton(row1, "流程定义", AddressOf WorkflowClicked)
            ' Inside the read-only branch, admins still get the log button on row two.
            If _session.IsAdmin Then AddToolButton(row2, "操作日志", AddressOf LogsClicked)

            AddToolButton(row2, "历史完成", AddressOf OldCompletedClicked)
            AddToolButton(row2, "当前账号", AddressOf SelfAccountClicked)
            AddToolButton(row2, "更换壁纸", AddressOf WallpaperClicked)
            AddToolButton(row2, "检查更新", AddressOf CheckUpdateClicked)
            AddToolButton(row2, "刷新", AddressOf RefreshClicked)
            ' The spring label takes all leftover width, leaving 切换用户 and 关于 at the far right.
            row2.Items.Add(New ToolStripStatusLabel() With {.Spring = True})
            AddToolButton(row2, "切换用户", AddressOf SwitchUserClicked)
            row2.Items.Add(New ToolStripSeparator())
            AddToolButton(row2, "关于", AddressOf AboutClicked)

            container.Controls.Add(row1, 0, 0)
            container.Controls.Add(row2, 0, 1)
            Return container
        End If

        ' 新建事务：醒目显示
        With AddToolButton(row1, "＋ 新建事务", AddressOf NewTaskClicked, True)
            .ForeColor = UiTheme.AccentDark
        End With
        AddToolButton(row1, "编辑", AddressOf EditTaskClicked)
        AddToolButton(row1, "处理", AddressOf ProcessTaskClicked)
        AddToolButton(row1, "延后", AddressOf DeferTaskClicked)
        AddToolButton(row1, "移交", AddressOf TransferTaskClicked)
        AddToolButton(row1, "进度", AddressOf HistoryClicked)
        AddToolButton(row1, "删除", AddressOf DeleteTaskClicked)
        AddToolButton(row1, "回收站", AddressOf RecycleBinClicked)

        row1.Items.Add(New ToolStripSeparator())

        If _session.IsAdmin Then AddToolButton(row1, "团队管理", AddressOf TeamAdminClicked)
        ' 普通成员持有账号管理团队时，也可进入用户管理
        If (Not _session.IsAdmin) AndAlso _session.Teams.Any(Function(x) x.FunctionType = "account") _
           OrElse _session.IsAdmin Then
            AddToolButton(row1, "用户管理", AddressOf UserAdminClicked)
        End If
        ' Super-admins get org management plus system events and admin management. Others get org
        ' management if they are admin, have a quota above 0, belong to an org_create or
        ' org_lifecycle team, or are not team-only. For example, a team-only member with quota 0
        ' and only ordinary teams gets no 组织管理 button.
        If _session.IsSuperAdmin Then
            AddToolButton(row1, "组织管理", AddressOf OrganizationClicked)
            AddToolButton(row1, "系统事件", AddressOf OrgApplicationsClicked)
            AddToolButton(row1, "管理员管理", AddressOf AdminManageClicked)
        ElseIf _session.IsAdmin OrElse _session.OrgCreateQuota > 0 _
               OrElse _session.Teams.Any(Function(x) x.FunctionType = "org_create" OrElse x.FunctionType = "org_lifecycle") _
               OrElse Not _session.IsTeamOnly Then
            AddToolButton(row1, "组织管理", AddressOf OrganizationClicked)
        End If
        AddToolButton(row1, "组织事件", AddressOf OrgEventsClicked)
        AddToolButton(row1, "流程定义", AddressOf WorkflowClicked)
        ' 非超管的系统组织成员显示系统事件
        If (Not _session.IsSuperAdmin) AndAlso _session.IsSystemOrgMember Then
            AddToolButton(row1, "系统事件", AddressOf ExtensionEventsClicked)
        End If
        AddToolButton(row2, "团队申请", AddressOf TeamRequestClicked)
        ' Team-only sessions get neither recurring notices nor reminder settings.
        If Not _session.IsTeamOnly Then AddToolButton(row2, "周期通知", AddressOf RecurringClicked)
        If Not _session.IsTeamOnly Then AddToolButton(row2, "提醒设置", AddressOf SettingsClicked)

        If _session.IsAdmin Then AddToolButton(row2, "操作日志", AddressOf LogsClicked)
        AddToolButton(row2, "历史完成", AddressOf OldCompletedClicked)
        AddToolButton(row2, "当前账号", AddressOf SelfAccountClicked)
        AddToolButton(row2, "更换壁纸", AddressOf WallpaperClicked)
        AddToolButton(row2, "检查更新", AddressOf CheckUpdateClicked)
        AddToolButton(row2, "刷新", AddressOf RefreshClicked)

        row2.Items.Add(New ToolStripSeparator())
        ' The request button appears only for non-admins whose quota is exactly 0, so any nonzero
        ' quota hides it.
        If (Not _session.IsAdmin) AndAlso _session.OrgCreateQuota = 0 Then
            AddToolButton(row2, "申请创建组织权限", AddressOf ApplyAdminClicked)
        End If

        ' Same right-aligning spring as in the read-only branch; everything after it sits at the
        ' right end of row two.
        row2.Items.Add(New ToolStripStatusLabel() With {.Spring = True})
        AddToolButton(row2, "切换用户", AddressOf SwitchUserClicked)
        row2.Items.Add(New ToolStripSeparator())
        AddToolButton(row2, "关于", AddressOf AboutClicked)

        container.Controls.Add(row1, 0, 0)
        container.Controls.Add(row2, 0, 1)
        Return container
    End Function

    ''' <summary>
    ''' Puts a given toolbar in a stretching left column and a fixed 100-pixel switch-user button in
    ''' the right column of a one-row table.
    ''' </summary>
    Private Function BuildSecondRow(toolbar As ToolStrip) As Control
        Dim row As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .BackColor = Color.White,
            .Margin = New Padding(0),
            .Padding = New Padding(0)
        }
        row.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        row.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 100))
        row.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        ' Fill docking makes the toolbar take the whole percent column next to the button.
        toolbar.Dock = DockStyle.Fill

        Dim switchBtn As New Button With {
            .Text = "切换用户",
            .Dock = DockStyle.Fill,
            .FlatStyle = FlatStyle.System,
            .Margin = New Padding(0, 2, 10, 2),
            .Font = UiTheme.BaseFont
        }
        AddHandler switchBtn.Click, AddressOf SwitchUserClicked

        row.Controls.Add(toolbar, 0, 0)
        row.Controls.Add(switchBtn, 1, 0)
        Return row
    End Function

    ''' <summary>
    ''' Reuses AddToolButton and then right-aligns the item, so it is laid out from the strip's
    ''' right edge.
    ''' </summary>
    Private Function AddRightToolButton(ts As ToolStrip, text As String, handler As EventHandler) As ToolStripButton
        Dim btn = AddToolButton(ts, text, handler)
        btn.Alignment = ToolStripItemAlignment.Right
        Return btn
    End Function

    ' emphasize=True 时主色醒目显示，用于"新建事务"等重要入口
    Private Function AddToolButton(ts As ToolStrip, text As String, handler As EventHandler, Optional emphasize As Boolean = False) As ToolStripButton
        Dim btn As New ToolStripButton(text) With {
            .DisplayStyle = ToolStripItemDisplayStyle.Text,
            .AutoSize = True,
            .Padding = New Padding(7, 2, 7, 2),
            .ForeColor = If(emphasize, UiTheme.AccentDark, UiTheme.TextPrimary)
        }
        If emphasize Then btn.Font = UiTheme.BoldFont
        ' The handler is attached before the button is added, so the button is clickable as soon
        ' as it appears.
        AddHandler btn.Click, handler
        ts.Items.Add(btn)
        Return btn
    End Function

    Private Function BuildFilterBar() As Control
        ' AutoSize lets the panel take the height of its single row, which matches the AutoSize
        ' row style the panel sits in.
        Dim bar As New Panel With {.Dock = DockStyle.Fill, .AutoSize = True, .BackColor = Color.White, .Padding = New Padding(10, 8, 10, 8)}

        Dim row As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .AutoSize = True, .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False, .BackColor = Color.White}

        row.Controls.Add(New Label With {.Text = "状态", .AutoSize = True, .ForeColor = UiTheme.TextMuted, .Margin = New Padding(0, 7, 6, 0)})
        _statusFilter = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 110, .Margin = New Padding(0, 3, 14, 0), .Font = UiTheme.BaseFont}
        _statusFilter.Items.AddRange(New Object() {"全部", "待处理", "进行中", "已完成", "已逾期"})
        ' Index 0 is 全部, so no status filter applies at startup.
        _statusFilter.SelectedIndex = 0
        AddHandler _statusFilter.SelectedIndexChanged, AddressOf FilterChanged
        row.Controls.Add(_statusFilter)

        row.Controls.Add(New Label With {.Text = "范围", .AutoSize = True, .ForeColor = UiTheme.TextMuted, .Margin = New Padding(0, 7, 6, 0)})
        _scopeFilter = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 96, .Margin = New Padding(0, 3, 16, 0), .Font = UiTheme.BaseFont}
        ' 仅团队身份时范围只有"全部 / 团队"
        If _session.IsTeamOnly Then
            _scopeFilter.Items.AddRange(New Object() {"全部", "团队"})
        Else
            _scopeFilter.Items.AddRange(New Object() {"全部", "个人", "团队"})
        End If
        ' Index 1 depends on the list built above: it selects 个人 normally and 团队 for team-only
        ' sessions, whose list is only 全部 and 团队.
        _scopeFilter.SelectedIndex = 1
        AddHandler _scopeFilter.SelectedIndexChanged, AddressOf FilterChanged
        row.Controls.Add(_scopeFilter)

        row.Controls.Add(New Label With {.Text = "搜索", .AutoSize = True, .ForeColor = UiTheme.TextMuted, .Margin = New Padding(0, 7, 6, 0)})
        _searchBox = New TextBox With {.Width = 210, .Margin = New Padding(0, 3, 8, 0), .Font = UiTheme.BaseFont}
        SetPlaceholder(_searchBox, "标题或说明关键字…")
        ' The org ID box below shares this key handler.
        AddHandler _searchBox.KeyDown, AddressOf SearchBox_KeyDown
        row.Controls.Add(_searchBox)

        ' 立即按搜索关键字刷新列表
        Dim searchBtn As New Button With {.Text = "查询", .AutoSize = True, .Margin = New Padding(0, 1, 0, 0), .FlatStyle = FlatStyle.System}
        ' The query button reuses the refresh handler, so a search is just a refresh with the
        ' current filters.
        AddHandler searchBtn.Click, AddressOf RefreshClicked
        row.Controls.Add(searchBtn)

        ' Checked by default, so the first view is limited to the 3-day window.
        _recentOnly = New CheckBox With {.Text = "3天内", .AutoSize = True, .Checked = True, .ForeColor = UiTheme.TextMuted, .Margin = New Padding(12, 7, 0, 0)}
        AddHandler _recentOnly.CheckedChanged, AddressOf FilterChanged
        row.Controls.Add(_recentOnly)

        _showOldDone = New CheckBox With {.Text = "含历史完成", .AutoSize = True, .ForeColor = UiTheme.TextMuted, .Margin = New Padding(12, 7, 0, 0)}
        AddHandler _showOldDone.CheckedChanged, AddressOf FilterChanged
        row.Controls.Add(_showOldDone)

        ' The org ID box exists only for super-admins; for other sessions _orgFilterBox stays
        ' Nothing, so any code reading it must check for that.
        If _session.IsSuperAdmin Then
            _orgFilterBox = New TextBox With {.Width = 90, .Margin = New Padding(12, 3, 0, 0)}
            SetPlaceholder(_orgFilterBox, "组织 ID")
            AddHandler _orgFilterBox.KeyDown, AddressOf SearchBox_KeyDown
            row.Controls.Add(_orgFilterBox)
        End If

        row.Controls.Add(New Label With {.Text = "双击处理；Ctrl+N 新建，Ctrl+D 延后，F5 刷新", .AutoSize = True, .ForeColor = UiTheme.TextMuted, .Font = UiTheme.SmallFont, .Margin = New Padding(18, 8, 0, 0)})

        bar.Controls.Add(row)
        Return bar
    End Function

    Private Function BuildGrid() As DataGridView
        ' The grid is read-only and allows single full-row selection only; AutoGenerateColumns is
        ' off, so only the columns added below appear even if the bound objects have more
        ' properties.
        Dim grid As New DataGridView With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(10, 0, 10, 8),
            .BackgroundColor = Color.White,
            .BorderStyle = BorderStyle.None,
            .CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal,
            .GridColor = UiTheme.Border,
            .RowHeadersVisible = False,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .AllowUserToResizeRows = False,
            .ReadOnly = True,
            .MultiSelect = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .AutoGenerateColumns = False,
            .EnableHeadersVisualStyles = False,
            .ColumnHeadersHeight = 36,
            .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing,
            .RowTemplate = New DataGridViewRow() With {.Height = 30},
            .DefaultCellStyle = New DataGridViewCellStyle() With {
                .Font = UiTheme.BaseFont,
                .ForeColor = UiTheme.TextPrimary,
                .SelectionBackColor = Color.FromArgb(219, 234, 254),
                .SelectionForeColor = UiTheme.TextPrimary,
                .Padding = New Padding(4, 0, 4, 0)
            },
            .ColumnHeadersDefaultCellStyle = New DataGridViewCellStyle() With {
                .BackColor = Color.FromArgb(243, 245, 249),
                .ForeColor = UiTheme.TextMuted,
                .Font = UiTheme.BoldFont,
                .Alignment = DataGridViewContentAlignment.MiddleLeft,
                .Padding = New Padding(4, 0, 4, 0)
            },
            .AlternatingRowsDefaultCellStyle = New DataGridViewCellStyle() With {.BackColor = Color.FromArgb(250, 251, 253)}
        }

        ' 禁用表头排序，保持列表原有顺序
        AddGridColumn(grid, "colPriority", "优先级", "PriorityText", 96, DataGridViewContentAlignment.MiddleCenter)
        ' The title column alone fills the remaining width, with a 220-pixel floor; every other
        ' column sizes to its content.
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "colTitle",
            .HeaderText = "事务",
            .DataPropertyName = "Title",
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill,
            .FillWeight = 100,
            .MinimumWidth = 220,
            .SortMode = DataGridViewColumnSortMode.NotSortable
        })
        AddGridColumn(grid, "colScope", "范围", "ScopeText", 70, DataGridViewContentAlignment.MiddleCenter)
        AddGridColumn(grid, "colStatus", "状态", "StatusText", 88, DataGridViewContentAlignment.MiddleCenter)
        AddGridColumn(grid, "colHandler", "处理人", "HandlerDisplay", 120, DataGridViewContentAlignment.MiddleCenter)
        AddGridColumn(grid, "colDue", "截止时间", "DueText", 128, DataGridViewContentAlignment.MiddleLeft)
        AddGridColumn(grid, "colRemind", "下次提醒", "RemindText", 128, DataGridViewContentAlignment.MiddleLeft)
        AddGridColumn(grid, "colRemaining", "剩余", "RemainingText", 116, DataGridViewContentAlignment.MiddleLeft)

        ' The bold font is built here so it is ready before CellFormatting first fires.
        _boldCellFont = New Font(UiTheme.BaseFont, FontStyle.Bold)

        AddHandler grid.CellFormatting, AddressOf Grid_CellFormatting
        AddHandler grid.CellDoubleClick, AddressOf Grid_CellDoubleClick
        AddHandler grid.CellToolTipTextNeeded, AddressOf Grid_CellToolTipTextNeeded
        AddHandler grid.CellMouseDown, AddressOf Grid_CellMouseDown
        ' Handling DataError stops the grid's default error dialog; with ThrowException False, a
        ' value that fails to display is dropped instead of raising an exception.
        AddHandler grid.DataError, Sub(sender, e) e.ThrowException = False
        ' The context menu is built here and attached with the grid. Grid_CellMouseDown is wired
        ' to the same grid above.
        grid.ContextMenuStrip = BuildGridMenu()
        _grid = grid
        Return grid
    End Function

    ''' <summary>
    ''' Every column from here sizes to all its cells but never narrower than width, and sorting is
    ''' off, so rows keep the order they were bound in.
    ''' </summary>
    Private Shared Sub AddGridColumn(grid As DataGridView, name As String, header As String, prop As String, width As Integer, alignment As DataGridViewContentAlignment)
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = name,
            .HeaderText = header,
            .DataPropertyName = prop,
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells,
            .MinimumWidth = width,
            .SortMode = DataGridViewColumnSortMode.NotSortable,
            .DefaultCellStyle = New DataGridViewCellStyle() With {.Alignment = alignment}
        })
    End Sub

    ' 列表右键菜单
    Private Function BuildGridMenu() As ContextMenuStrip
        ' Menu items call the same handlers as the toolbar buttons, so both act on the same
        ' selected row; delete is set apart by a separator.
        Dim menu As New ContextMenuStrip With {.Font = UiTheme.BaseFont}
        menu.Items.Add("处理事务", Nothing, AddressOf ProcessTaskClicked)
        menu.Items.Add("延后处理", Nothing, AddressOf DeferTaskClicked)
        menu.Items.Add("编辑事务", Nothing, AddressOf EditTaskClicked)
        menu.Items.Add("查看进度", Nothing, AddressOf HistoryClicked)
        menu.Items.Add(New ToolStripSeparator())
        menu.Items.Add("删除事务", Nothing, AddressOf DeleteTaskClicked)
        Return menu
    End Function

#End Region

End Class
