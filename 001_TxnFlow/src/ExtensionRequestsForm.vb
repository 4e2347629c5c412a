''' <summary>
''' 查看待审批的组织延期申请并批准或驳回。
''' </summary>
Public Class ExtensionRequestsForm
    Inherits DpiForm

    Private ReadOnly _auth As AuthService
    Private ReadOnly _session As UserSession
    Private _grid As DataGridView
    Private _status As Label
    Private _items As New List(Of ExtensionRequestInfo)

    Public Sub New(auth As AuthService, session As UserSession)
        _auth = auth
        _session = session
        InitializeUi()
    End Sub

    Private Sub InitializeUi()
        SuspendLayout()
        ' Turns off automatic font scaling, so the pixel sizes and positions below are used
        ' exactly as written.
        AutoScaleMode = AutoScaleMode.None

        Text = "组织延期审批"
        Font = UiTheme.BaseFont
        BackColor = Color.White
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(900, 540)
        Icon = UiTheme.LoadAppIcon()

        Dim header = New Panel With {.Dock = DockStyle.Top, .Height = 68, .BackColor = Color.FromArgb(245, 248, 253)}
        header.Controls.Add(New Label With {.Text = "组织延期审批", .Font = UiTheme.TitleFont, .ForeColor = UiTheme.TextPrimary, .AutoSize = True, .Location = New Point(20, 12)})
        header.Controls.Add(New Label With {.Text = "延期申请包含组织 ID；批准后按组织 ID 延长有效期并完成申请", .Font = UiTheme.SmallFont, .ForeColor = UiTheme.TextMuted, .AutoSize = True, .Location = New Point(22, 42)})

        Dim toolbar = New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 46, .Padding = New Padding(16, 6, 16, 4)}
        ' The first button is marked primary and gets the accent colour.
        AddButton(toolbar, "批准延期", AddressOf ApproveClicked, True)
        AddButton(toolbar, "拒绝", AddressOf RejectClicked)
        AddButton(toolbar, "刷新", AddressOf RefreshClicked)

        _grid = New DataGridView With {
            .Dock = DockStyle.Fill, .BackgroundColor = Color.White, .BorderStyle = BorderStyle.None,
            .RowHeadersVisible = False, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
            .ReadOnly = True, .MultiSelect = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .AutoGenerateColumns = False, .EnableHeadersVisualStyles = False,
            .ColumnHeadersHeight = 34, .RowTemplate = New DataGridViewRow() With {.Height = 30},
            .DefaultCellStyle = New DataGridViewCellStyle() With {.Font = UiTheme.BaseFont, .SelectionBackColor = Color.FromArgb(219, 234, 254), .SelectionForeColor = UiTheme.TextPrimary, .Padding = New Padding(4, 0, 4, 0)},
            .ColumnHeadersDefaultCellStyle = New DataGridViewCellStyle() With {.BackColor = Color.FromArgb(243, 245, 249), .ForeColor = UiTheme.TextMuted, .Font = UiTheme.BoldFont}
        }
        AddColumn("事件 ID", "Id", 70)
        AddColumn("组织 ID", "OrgId", 80)
        AddColumn("组织名称", "OrgName", 160)
        AddColumn("申请人", "RequesterName", 110)
        AddColumn("延期天数", "Days", 80)
        AddColumn("原因", "Reason", 220, True)
        AddColumn("申请时间", "CreatedText", 145)

        _status = New Label With {.Dock = DockStyle.Bottom, .Height = 34, .Padding = New Padding(20, 0, 20, 0), .TextAlign = ContentAlignment.MiddleLeft, .ForeColor = UiTheme.TextMuted, .Text = "加载中…"}

        Dim footer = New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 52, .Padding = New Padding(16, 8, 16, 8)}
        Dim closeButton = New Button With {.Text = "关闭", .Width = 88, .Height = 34, .FlatStyle = FlatStyle.System, .DialogResult = DialogResult.Cancel}
        AddHandler closeButton.Click, Sub() Close()
        footer.Controls.Add(closeButton)

        ' Docked controls are laid out from the last added to the first. The header ends up at the
        ' very top, above the toolbar, and the footer sits below the status label. The Fill grid,
        ' added first, takes whatever space is left.
        Controls.Add(_grid)
        Controls.Add(_status)
        Controls.Add(footer)
        Controls.Add(toolbar)
        Controls.Add(header)
        ' Pressing Esc clicks the close button. Its Click handler also closes the form when it is
        ' shown modelessly, where DialogResult alone would not.
        CancelButton = closeButton

        ' The list loads after the form is visible, so a slow or failing call shows its progress
        ' or error in the status label.
        AddHandler Shown, AddressOf FormShown
        ResumeLayout(True)
    End Sub

    Private Sub AddColumn(title As String, prop As String, width As Integer, Optional fill As Boolean = False)
        ' DataPropertyName must match a property of ExtensionRequestInfo. AutoGenerateColumns is
        ' off, so only these columns appear.
        _grid.Columns.Add(New DataGridViewTextBoxColumn With {
            .HeaderText = title, .DataPropertyName = prop, .Width = width,
            .AutoSizeMode = If(fill, DataGridViewAutoSizeColumnMode.Fill, DataGridViewAutoSizeColumnMode.None)
        })
    End Sub

    Private Shared Sub AddButton(panel As FlowLayoutPanel, text As String, handler As EventHandler, Optional primary As Boolean = False)
        Dim button = New Button With {
            .Text = text, .AutoSize = True, .Height = 32,
            .Margin = New Padding(0, 0, 8, 0), .FlatStyle = FlatStyle.System, .Padding = New Padding(8, 0, 8, 0)
        }
        ' BackColor only shows with Flat style, because System style draws the native button.
        If primary Then
            button.BackColor = UiTheme.Accent
            button.ForeColor = Color.White
            button.FlatStyle = FlatStyle.Flat
            button.FlatAppearance.BorderSize = 0
        End If
        AddHandler button.Click, handler
        panel.Controls.Add(button)
    End Sub

    Private Function SelectedItem() As ExtensionRequestInfo
        ' CurrentRow is Nothing when the list is empty.
        If _grid.CurrentRow Is Nothing Then Return Nothing
        Return TryCast(_grid.CurrentRow.DataBoundItem, ExtensionRequestInfo)
    End Function

    Private Async Function RefreshListAsync() As Task
        Try
            ' If this call throws, the grid and _items keep their previous contents.
            _items = Await _auth.ListExtensionRequestsAsync(_session.UserId)
            ' Clearing first forces a rebind even if the same list instance comes back.
            _grid.DataSource = Nothing
            _grid.DataSource = _items
            _status.Text = $"待审批 {_items.Count} 条"
        Catch ex As Exception
            _status.Text = "加载失败：" & ex.Message
        End Try
    End Function

    Private Async Sub ApproveClicked(sender As Object, e As EventArgs)
        Await ReviewAsync(True)
    End Sub

    Private Async Sub RejectClicked(sender As Object, e As EventArgs)
        Await ReviewAsync(False)
    End Sub

    Private Async Function ReviewAsync(approve As Boolean) As Task
        Dim item = SelectedItem()
        ' With no row selected, the click does nothing and shows no message.
        If item Is Nothing Then Exit Function
        Try
            Await _auth.ReviewExtensionRequestAsync(_session.UserId, item.Id, approve)
            ' A failed refresh is caught inside RefreshListAsync and goes to the status label, not
            ' this message box.
            Await RefreshListAsync()
        Catch ex As Exception
            MessageBox.Show(Me, "审批失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Function

    Private Async Sub RefreshClicked(sender As Object, e As EventArgs)
        Await RefreshListAsync()
    End Sub

    Private Async Sub FormShown(sender As Object, e As EventArgs)
        Await RefreshListAsync()
    End Sub
End Class
