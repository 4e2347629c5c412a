''' <summary>
''' A dialog that lists pending applications fetched through AuthService for the session user and
''' lets the reviewer approve or reject the selected row. Loading starts when the form is first
''' shown, and each successful review reloads the whole list. The grid binds to _items through the
''' DataPropertyName of each column, and SelectedItem reads the bound AdminApplicationInfo back from
''' the current row. Load failures appear in the status label, while review failures appear in a
''' message box.
''' </summary>
Public Class AdminApplicationsForm
    Inherits DpiForm

    Private ReadOnly _auth As AuthService
    Private ReadOnly _session As UserSession
    Private _grid As DataGridView
    Private _status As Label
    ''' <summary>
    ''' Starts as an empty list so it is never Nothing before the first load, and each refresh
    ''' replaces it whole.
    ''' </summary>
    Private _items As New List(Of AdminApplicationInfo)

    Public Sub New(auth As AuthService, session As UserSession)
        _auth = auth
        _session = session
        InitializeUi()
    End Sub

    Private Sub InitializeUi()
        SuspendLayout()
        AutoScaleMode = AutoScaleMode.None
        Text = "创建组织权限申请"
        Font = UiTheme.BaseFont
        BackColor = Color.White
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(820, 520)
        Icon = UiTheme.LoadAppIcon()

        Dim header As New Panel With {.Dock = DockStyle.Top, .Height = 68, .BackColor = Color.FromArgb(245, 248, 253)}
        header.Controls.Add(New Label With {.Text = "创建组织权限申请", .Font = UiTheme.TitleFont,
                                            .ForeColor = UiTheme.TextPrimary, .AutoSize = True, .Location = New Point(20, 12)})
        header.Controls.Add(New Label With {.Text = "批准后增加 1 个可创建组织数量", .Font = UiTheme.SmallFont,
                                            .ForeColor = UiTheme.TextMuted, .AutoSize = True, .Location = New Point(22, 42)})

        Dim actions As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 46, .Padding = New Padding(16, 6, 16, 4)}
        AddButton(actions, "批准", AddressOf ApproveClicked, True)
        AddButton(actions, "拒绝", AddressOf RejectClicked)
        AddButton(actions, "刷新", AddressOf RefreshClicked)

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
        AddColumn("ID", "Id", 60)
        AddColumn("用户名", "Username", 140)
        AddColumn("姓名", "DisplayName", 130)
        AddColumn("申请理由", "Reason", 300, True)
        AddColumn("申请时间", "CreatedText", 150)

        _status = New Label With {.Dock = DockStyle.Bottom, .Height = 34,
            .Padding = New Padding(20, 0, 20, 0), .TextAlign = ContentAlignment.MiddleLeft, .ForeColor = UiTheme.TextMuted, .Text = "加载中…"}

        Dim bottom As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft,
            .Height = 52, .Padding = New Padding(16, 8, 16, 8)}
        Dim closeBtn As New Button With {.Text = "关闭", .Width = 88, .Height = 34, .FlatStyle = FlatStyle.System,
                                         .DialogResult = DialogResult.Cancel}
        AddHandler closeBtn.Click, Sub()
                                       Close()
                                   End Sub
        bottom.Controls.Add(closeBtn)

        ' Later-added controls dock first. So header takes the top edge, actions sit under it,
        ' bottom takes the bottom edge with _status above it, and the grid fills what remains.
        Controls.Add(_grid)
        Controls.Add(_status)
        Controls.Add(bottom)
        Controls.Add(actions)
        Controls.Add(header)

        ' Setting CancelButton lets Escape close the dialog.
        CancelButton = closeBtn
        ' Loading waits for Shown so the window is already visible with the loading text while the
        ' request runs.
        AddHandler Shown, AddressOf FormShown
        ResumeLayout(True)
    End Sub

    Private Sub AddColumn(title As String,
                          prop As String,
                          width As Integer,
                          Optional fill As Boolean = False)

        ' AutoGenerateColumns is False, so only the columns added here appear, each reading the
        ' named property of AdminApplicationInfo. For the fill column, Width is only a starting
        ' value, because the column stretches over the leftover width.
        _grid.Columns.Add(New DataGridViewTextBoxColumn With {
                              .HeaderText = title,
                              .DataPropertyName = prop,
                              .Width = width,
                              .AutoSizeMode = If(fill, DataGridViewAutoSizeColumnMode.Fill,
                                                 DataGridViewAutoSizeColumnMode.None)
                              })
    End Sub

    Private Shared Sub AddButton(panel As FlowLayoutPanel,
                                 text As String,
                                 handler As EventHandler,
                                 Optional primary As Boolean = False)

        Dim btn As New Button With {
            .Text = text, .AutoSize = True, .Height = 32,
            .Margin = New Padding(0, 0, 8, 0),
            .FlatStyle = FlatStyle.System,
            .Padding = New Padding(8, 0, 8, 0)
        }
        ' FlatStyle.System draws with the OS theme and ignores BackColor, so the primary button
        ' switches to Flat for the accent colour to show.
        If primary Then
            btn.BackColor = UiTheme.Accent
            btn.ForeColor = Color.White
            btn.FlatStyle = FlatStyle.Flat
            btn.FlatAppearance.BorderSize = 0
        End If
        AddHandler btn.Click, handler
        panel.Controls.Add(btn)
    End Sub

    Private Function SelectedItem() As AdminApplicationInfo
        ' Returns Nothing when no row is current, for example when the list is empty, or when the
        ' row is not bound to an AdminApplicationInfo.
        Return If(_grid.CurrentRow Is Nothing, Nothing, TryCast(_grid.CurrentRow.DataBoundItem, AdminApplicationInfo))
    End Function

    Private Async Function RefreshListAsync() As Task
        Try
            _items = Await _auth.ListAdminApplicationsAsync(_session.UserId)
            ' Clearing DataSource first makes the grid drop its old rows and rebind. A plain List
            ' raises no change notifications, so reassigning it directly could leave stale rows.
            _grid.DataSource = Nothing
            _grid.DataSource = _items
            ' For example, three returned items give the text "待审批 3 条".
            _status.Text = $"待审批 {_items.Count} 条"
        Catch ex As Exception
            ' On failure, _items and the grid keep whatever they showed before.
            _status.Text = "加载失败：" & ex.Message
        End Try
    End Function

    Private Async Sub ApproveClicked(sender As Object, e As EventArgs)
        ' This async event handler can await safely, because ReviewAsync catches its own
        ' exceptions.
        Await ReviewAsync(True)
    End Sub

    Private Async Sub RejectClicked(sender As Object, e As EventArgs)
        Await ReviewAsync(False)
    End Sub

    Private Async Function ReviewAsync(approve As Boolean) As Task
        Dim item = SelectedItem()
        ' With nothing selected, approving or rejecting does nothing and gives no message.
        If item Is Nothing Then Exit Function
        Try
            ' The list is reloaded only if the review call succeeds. RefreshListAsync handles its
            ' own errors, so the message box only ever reports a failed review.
            Await _auth.ReviewAdminApplicationAsync(_session.UserId, item.Id, approve)
            Await RefreshListAsync()
        Catch ex As Exception
            MessageBox.Show(Me, "审批失败：" & ex.Message, "TxnFlow",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Function

    Private Async Sub RefreshClicked(sender As Object, e As EventArgs)
        Await RefreshListAsync()
    End Sub

    Private Async Sub FormShown(sender As Object, e As EventArgs)
        ' This runs once, on the first display. After that, the list changes only through Refresh
        ' or a completed review.
        Await RefreshListAsync()
    End Sub
End Class
