' Dialog where system administrators review three kinds of pending requests: organization creation
' applications, organization extension requests and team count limit requests. The constructor
' works out from the session which of the three tabs the user may see, and InitializeUi builds
' only those tabs. The Shown event triggers the first load. Every load, manual refresh and
' successful approve or reject goes through RefreshAllAsync, which fetches each permitted list
' from the AuthService and rebinds the matching grid. Approve and reject act on the current row of
' the tab's grid and send the session user's id together with the request id to the service.
Partial Public Class SystemEventsForm
    Inherits DpiForm

    Private ReadOnly _auth As AuthService
    Private ReadOnly _session As UserSession
    Private ReadOnly _isSuper As Boolean
    Private ReadOnly _canExtension As Boolean
    Private ReadOnly _canApproval As Boolean
    Private ReadOnly _canTeamLimit As Boolean
    ''' <summary>
    ''' These lists start empty, so the status line can count all three even when a tab is hidden; a
    ''' hidden tab's count stays 0.
    ''' </summary>
    Private _orgItems As New List(Of AdminApplicationInfo)
    Private _extItems As New List(Of ExtensionRequestInfo)
    Private _limitItems As New List(Of TeamLimitRequestInfo)

    Public Sub New(auth As AuthService, session As UserSession)
        _auth = auth
        _session = session
        _isSuper = session.IsSuperAdmin
        ' A super admin gets all three permissions. Anyone else must be a system organization
        ' member and belong to a team whose FunctionType matches exactly. For example, a system
        ' member whose only team has FunctionType "extension" sees just the extension tab.
        _canExtension = _isSuper OrElse
                        (session.IsSystemOrgMember AndAlso session.Teams.Any(Function(t) t.FunctionType = "extension"))
        _canApproval = _isSuper OrElse
                       (session.IsSystemOrgMember AndAlso session.Teams.Any(Function(t) t.FunctionType = "approval"))
        _canTeamLimit = _isSuper OrElse
                        (session.IsSystemOrgMember AndAlso session.Teams.Any(Function(t) t.FunctionType = "team_limit"))
        ' InitializeUi reads the permission flags, so they must be set before it runs.
        InitializeUi()
    End Sub

    Private Sub InitializeUi()
        SuspendLayout()
        AutoScaleMode = AutoScaleMode.None
        Text = "系统事件"
        Font = UiTheme.BaseFont
        BackColor = Color.White
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(980, 600)
        Icon = UiTheme.LoadAppIcon()

        Dim header As New Panel With {.Dock = DockStyle.Top, .Height = 68, .BackColor = Color.FromArgb(245, 248, 253)}
        header.Controls.Add(New Label With {.Text = "系统事件", .Font = UiTheme.TitleFont, .ForeColor = UiTheme.TextPrimary, .AutoSize = True, .Location = New Point(20, 12)})
        header.Controls.Add(New Label With {.Text = "创建组织申请与组织延期申请在同一界面按权限处理", .Font = UiTheme.SmallFont, .ForeColor = UiTheme.TextMuted, .AutoSize = True, .Location = New Point(22, 42)})

        Dim tabs As New TabControl With {.Dock = DockStyle.Fill, .Font = UiTheme.BaseFont}

        ' A grid exists only when its tab is permitted. RefreshAllAsync checks the same flags
        ' before touching a grid, so hidden tabs are never loaded.
        If _canApproval Then
            Dim orgPage As New TabPage("创建组织申请") With {.BackColor = Color.White}
            _orgGrid = MakeGrid()
            AddColumn(_orgGrid, "ID", "Id", 60)
            AddColumn(_orgGrid, "用户名", "Username", 130)
            AddColumn(_orgGrid, "姓名", "DisplayName", 120)
            ' The True argument makes this column a fill column, so it takes whatever width the
            ' fixed columns leave.
            AddColumn(_orgGrid, "申请理由", "Reason", 300, True)
            AddColumn(_orgGrid, "申请时间", "CreatedText", 145)
            orgPage.Controls.Add(BuildPage(_orgGrid,
                                           AddressOf ApproveOrgClicked,
                                           AddressOf RejectOrgClicked,
                                           AddressOf RefreshOrgClicked))
            tabs.TabPages.Add(orgPage)
        End If

        If _canExtension Then
            Dim extPage As New TabPage("延期申请") With {.BackColor = Color.White}
            _extGrid = MakeGrid()
            AddColumn(_extGrid, "事件 ID", "Id", 70)
            AddColumn(_extGrid, "组织 ID", "OrgId", 75)
            AddColumn(_extGrid, "组织名称", "OrgName", 150)
            AddColumn(_extGrid, "申请人", "RequesterName", 100)
            AddColumn(_extGrid, "天数", "Days", 60)
            AddColumn(_extGrid, "通知人", "NotifyUserName", 90)
            AddColumn(_extGrid, "原因", "Reason", 180, True)
            AddColumn(_extGrid, "申请时间", "CreatedText", 140)
            extPage.Controls.Add(BuildPage(_extGrid,
                                           AddressOf ApproveExtClicked,
                                           AddressOf RejectExtClicked,
                                           AddressOf RefreshExtClicked))
            tabs.TabPages.Add(extPage)
        End If

        If _canTeamLimit Then
            Dim limitPage As New TabPage("团队数量") With {.BackColor = Color.White}
            _limitGrid = MakeGrid()
            AddColumn(_limitGrid, "ID", "Id", 60)
            AddColumn(_limitGrid, "组织 ID", "OrgId", 80)
            AddColumn(_limitGrid, "组织名称", "OrgName", 180, True)
            AddColumn(_limitGrid, "申请人", "RequesterName", 100)
            AddColumn(_limitGrid, "申请数量", "RequestedMax", 90)
            AddColumn(_limitGrid, "原因", "Reason", 260)
            AddColumn(_limitGrid, "申请时间", "CreatedText", 140)
            limitPage.Controls.Add(BuildPage(_limitGrid,
                                             AddressOf ApproveLimitClicked,
                                             AddressOf RejectLimitClicked,
                                             AddressOf RefreshLimitClicked))
            tabs.TabPages.Add(limitPage)
        End If


        ' The status label shows the loading text until RefreshAllAsync replaces it with counts or
        ' an error.
        _status = New Label With {
            .Dock = DockStyle.Bottom,
            .Height = 34,
            .Padding = New Padding(20, 0, 20, 0),
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = UiTheme.TextMuted,
            .Text = "加载中…"
        }

        ' RightToLeft flow places the close button against the right edge.
        Dim bottom As New FlowLayoutPanel With {
            .Dock = DockStyle.Bottom,
            .FlowDirection = FlowDirection.RightToLeft,
            .Height = 52,
            .Padding = New Padding(16, 8, 16, 8)
        }
        Dim closeBtn As New Button With {.Text = "关闭", .Width = 88, .Height = 34, .FlatStyle = FlatStyle.System, .DialogResult = DialogResult.Cancel}
        ' Close is called explicitly because DialogResult.Cancel only closes the form when it is
        ' shown modally; this way the button also works when the form is shown modelessly.
        AddHandler closeBtn.Click, Sub() Close()
        bottom.Controls.Add(closeBtn)

        ' Docking follows reverse add order, so the header and the bottom bar are placed first and
        ' the status line sits just above the bottom bar. The tab control, added first, fills the
        ' space that is left.
        Controls.Add(tabs)
        Controls.Add(_status)
        Controls.Add(bottom)
        Controls.Add(header)
        ' Pressing Esc triggers the close button.
        CancelButton = closeBtn
        ' Loading on Shown lets the window appear with the loading text before the service calls
        ' run.
        AddHandler Shown, AddressOf FormShown
        ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Rows are read-only and only one full row can be selected, so CurrentRow is the single
    ''' request that approve or reject acts on.
    ''' </summary>
    Private Shared Function MakeGrid() As DataGridView
        Return New DataGridView With {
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
    End Function

    ''' <summary>
    ''' Each column binds by DataPropertyName to a property of the bound item type. Because
    ''' AutoGenerateColumns is off, only the columns added here appear.
    ''' </summary>
    Private Shared Sub AddColumn(grid As DataGridView, title As String, prop As String, width As Integer,
                                 Optional fill As Boolean = False)
        grid.Columns.Add(New DataGridViewTextBoxColumn With {
            .HeaderText = title,
            .DataPropertyName = prop,
            .Width = width,
            .AutoSizeMode = If(fill, DataGridViewAutoSizeColumnMode.Fill, DataGridViewAutoSizeColumnMode.None),
            .SortMode = DataGridViewColumnSortMode.NotSortable
        })
    End Sub

    ''' <summary>
    ''' Every tab gets the same approve, reject and refresh toolbar. Only the handlers passed in
    ''' differ.
    ''' </summary>
    Private Shared Function BuildPage(grid As DataGridView,
                                      approve As EventHandler, reject As EventHandler,
                                      refresh As EventHandler) As Control
        Dim page As New Panel With {.Dock = DockStyle.Fill}
        Dim toolbar As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 44, .Padding = New Padding(12, 6, 12, 4)}
        toolbar.Controls.Add(MakeButton("批准", approve, True))
        toolbar.Controls.Add(MakeButton("拒绝", reject, False))
        toolbar.Controls.Add(MakeButton("刷新", refresh, False))
        ' The grid is added before the toolbar so that the top-docked toolbar is placed first and
        ' the grid fills the space below it.
        page.Controls.Add(grid)
        page.Controls.Add(toolbar)
        Return page
    End Function

    Private Shared Function MakeButton(text As String, handler As EventHandler, primary As Boolean) As Button
        Dim b As New Button With {
            .Text = text,
            .AutoSize = True,
            .Height = 32,
            .Margin = New Padding(0, 0, 8, 0),
            .FlatStyle = FlatStyle.System,
            .Padding = New Padding(8, 0, 8, 0)
        }
        ' The primary button switches to Flat style because System style draws the button with the
        ' operating system look and ignores the accent colours.
        If primary Then
            b.BackColor = UiTheme.Accent
            b.ForeColor = Color.White
            b.FlatStyle = FlatStyle.Flat
            b.FlatAppearance.BorderSize = 0
        End If
        AddHandler b.Click, handler
        Return b
    End Function

    ''' <summary>
    ''' RefreshAllAsync catches its own exceptions, so no failure from the first load reaches this
    ''' Async Sub handler.
    ''' </summary>
    Private Async Sub FormShown(sender As Object, e As EventArgs)
        Await RefreshAllAsync()
    End Sub

    ''' <summary>
    ''' The lists load one after another. An exception from any call skips the remaining loads and
    ''' the count update, and the status line shows only the error message.
    ''' </summary>
    Private Async Function RefreshAllAsync() As Task
        Try
            If _canApproval Then
                _orgItems = Await _auth.ListAdminApplicationsAsync(_session.UserId)
                ' Clearing DataSource first forces the grid to rebuild its rows, even if the new
                ' list is bound the same way as before.
                _orgGrid.DataSource = Nothing
                _orgGrid.DataSource = _orgItems
            End If
            If _canExtension Then
                _extItems = Await _auth.ListExtensionRequestsAsync(_session.UserId)
                _extGrid.DataSource = Nothing
                _extGrid.DataSource = _extItems
            End If
            If _canTeamLimit Then
                _limitItems = Await _auth.ListTeamLimitRequestsAsync(_session.UserId)
                _limitGrid.DataSource = Nothing
                _limitGrid.DataSource = _limitItems
            End If
            ' For example, a user with only the extension permission and three pending requests
            ' sees 创建组织 0 条 · 延期 3 条 · 团队数量 0 条.
            _status.Text = $"创建组织 {_orgItems.Count} 条 · 延期 {_extItems.Count} 条 · 团队数量 {_limitItems.Count} 条"
        Catch ex As Exception
            ' On failure the grids keep the rows they had; only the status line changes.
            _status.Text = "加载失败：" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' All three refresh buttons reload every permitted list, not just the list on their own tab.
    ''' </summary>
    Private Async Sub RefreshOrgClicked(sender As Object, e As EventArgs)
        Await RefreshAllAsync()
    End Sub

    Private Async Sub RefreshExtClicked(sender As Object, e As EventArgs)
        Await RefreshAllAsync()
    End Sub

    Private Async Sub RefreshLimitClicked(sender As Object, e As EventArgs)
        Await RefreshAllAsync()
    End Sub

    ''' <summary>
    ''' The approve and reject handlers for each tab differ only in the flag they pass to the shared
    ''' review method.
    ''' </summary>
    Private Async Sub ApproveLimitClicked(sender As Object, e As EventArgs)
        Await ReviewLimitAsync(True)
    End Sub

    Private Async Sub RejectLimitClicked(sender As Object, e As EventArgs)
        Await ReviewLimitAsync(False)
    End Sub

    Private Async Function ReviewLimitAsync(approve As Boolean) As Task
        ' CurrentRow is Nothing when the grid has no rows. In that case, or if the row is not the
        ' expected type, the method returns without a message or a service call.
        Dim item = TryCast(_limitGrid.CurrentRow?.DataBoundItem, TeamLimitRequestInfo)
        If item Is Nothing Then Return
        Try
            ' The lists are reloaded only after the review call succeeds. A failed review is shown
            ' as a warning, a failed reload in the status line, and the grid keeps its current rows.
            Await _auth.ReviewTeamLimitRequestAsync(_session.UserId, item.Id, approve)
            Await RefreshAllAsync()
        Catch ex As Exception
            MessageBox.Show(Me, "审批失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Function

    Private Async Sub ApproveOrgClicked(sender As Object, e As EventArgs)
        Await ReviewOrgAsync(True)
    End Sub

    Private Async Sub RejectOrgClicked(sender As Object, e As EventArgs)
        Await ReviewOrgAsync(False)
    End Sub

    Private Async Function ReviewOrgAsync(approve As Boolean) As Task
        ' Same pattern as the team limit review: a selected item is required, the service is
        ' called with the user id, the item id and the decision, and all lists reload only if the
        ' call succeeds.
        Dim item = TryCast(_orgGrid.CurrentRow?.DataBoundItem, AdminApplicationInfo)
        If item Is Nothing Then Return
        Try
            Await _auth.ReviewAdminApplicationAsync(_session.UserId, item.Id, approve)
            Await RefreshAllAsync()
        Catch ex As Exception
            MessageBox.Show(Me, "审批失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Function

    Private Async Sub ApproveExtClicked(sender As Object, e As EventArgs)
        Await ReviewExtAsync(True)
    End Sub

    Private Async Sub RejectExtClicked(sender As Object, e As EventArgs)
        Await ReviewExtAsync(False)
    End Sub

    Private Async Function ReviewExtAsync(approve As Boolean) As Task
        ' An approved or rejected request normally leaves the list after the reload that follows,
        ' because the grid is rebound to whatever the service returns.
        Dim item = TryCast(_extGrid.CurrentRow?.DataBoundItem, ExtensionRequestInfo)
        If item Is Nothing Then Return
        Try
            Await _auth.ReviewExtensionRequestAsync(_session.UserId, item.Id, approve)
            Await RefreshAllAsync()
        Catch ex As Exception
            MessageBox.Show(Me, "审批失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Function

End Class
