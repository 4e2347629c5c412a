''' <summary>
''' Shows the pending team join requests and invitations that concern the session user, and lets
''' that user act on the selected row. Loading starts when the window is first shown. Each load
''' merges up to three service lists, keyed by request Id, into one list sorted newest first and
''' binds it to the grid. Each action button checks the selected row, calls the matching AuthService
''' method, reloads the list, and raises Changed so the owner can update. The _busy flag keeps two
''' loads from running at the same time.
''' </summary>
Public Class TeamRequestForm
    Inherits DpiForm

    Private ReadOnly _auth As AuthService
    Private ReadOnly _session As UserSession

    Private _grid As DataGridView
    Private _statusLabel As Label
    ''' <summary>
    ''' The grid is bound to this list. RefreshRequestsAsync replaces the whole list on each
    ''' successful load instead of changing it in place.
    ''' </summary>
    Private _requests As New List(Of TeamRequestInfo)
    ''' <summary>
    ''' Only RefreshRequestsAsync sets this flag. A refresh asked for while another is running
    ''' returns at once without reloading; it is not queued.
    ''' </summary>
    Private _busy As Boolean

    ''' <summary>
    ''' Approve, reject, cancel and leave raise this only on success. JoinClicked raises it once the
    ''' prompt is confirmed, whether or not the request succeeded.
    ''' </summary>
    Public Event Changed As EventHandler

    Public Sub New(auth As AuthService, session As UserSession)
        _auth = auth
        _session = session
        InitializeUi()
    End Sub

    Private Sub InitializeUi()
        SuspendLayout()
        AutoScaleMode = AutoScaleMode.None
        Text = "团队申请"
        Font = UiTheme.BaseFont
        BackColor = Color.White
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(900, 560)
        MinimumSize = New Size(760, 460)
        Icon = UiTheme.LoadAppIcon()

        ' 顶部
        Dim header As New Panel With {
            .Dock = DockStyle.Top,
            .Height = 72,
            .BackColor = Color.FromArgb(245, 248, 253)
        }
        header.Controls.Add(New Label With {
            .Text = "团队申请与邀请",
            .Font = UiTheme.TitleFont,
            .ForeColor = UiTheme.TextPrimary,
            .AutoSize = True,
            .Location = New Point(20, 10)
        })
        header.Controls.Add(New Label With {
            .Text = "用户申请加入需管理员同意；管理员邀请需用户同意。双方同意后才成为团队成员。",
            .Font = UiTheme.SmallFont,
            .ForeColor = UiTheme.TextMuted,
            .AutoSize = True,
            .Location = New Point(22, 44)
        })

        ' 按钮列
        Dim actions As New FlowLayoutPanel With {
            .Dock = DockStyle.Top,
            .Height = 46,
            .Padding = New Padding(16, 6, 16, 4),
            .WrapContents = False
        }
        ' Only the approve/accept button is styled as the primary action.
        AddButton(actions, "同意/接受", AddressOf ApproveClicked, True)
        AddButton(actions, "拒绝", AddressOf RejectClicked)
        AddButton(actions, "取消申请", AddressOf CancelClicked)
        AddButton(actions, "加入团队", AddressOf JoinClicked)
        AddButton(actions, "退出团队", AddressOf LeaveClicked)
        AddButton(actions, "刷新", AddressOf RefreshClicked)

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
        ' Each DataPropertyName must match a property name on TeamRequestInfo, because
        ' AutoGenerateColumns is off. Only the team column fills the leftover width.
        AddColumn("类型", "DirectionText", 110)
        AddColumn("团队", "TeamName", 180, True)
        AddColumn("用户", "UserName", 140)
        AddColumn("状态", "StatusText", 100)
        AddColumn("提交时间", "CreatedText", 140)

        ' 底部状态栏
        _statusLabel = New Label With {
            .Dock = DockStyle.Bottom,
            .Height = 36,
            .Padding = New Padding(20, 0, 20, 0),
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = UiTheme.TextMuted,
            .Font = UiTheme.SmallFont,
            .Text = "加载中…"
        }

        ' 关闭按钮（底部右侧）
        Dim closeBar As New FlowLayoutPanel With {
            .Dock = DockStyle.Bottom,
            .FlowDirection = FlowDirection.RightToLeft,
            .Height = 56,
            .Padding = New Padding(16, 10, 16, 10)
        }
        Dim closeBtn As New Button With {
            .Text = "关闭",
            .Width = 88,
            .Height = 34,
            .FlatStyle = FlatStyle.System,
            .DialogResult = DialogResult.Cancel
        }
        ' Esc reaches this button through CancelButton, so both Esc and a click close the form.
        AddHandler closeBtn.Click, Sub(s, e) Close()
        closeBar.Controls.Add(closeBtn)

        ' Docking runs in reverse order of adding. Header and actions stack at the top, closeBar
        ' takes the bottom edge with the status label above it, and the Fill grid, added first,
        ' gets the space left over.
        Controls.Add(_grid)
        Controls.Add(_statusLabel)
        Controls.Add(closeBar)
        Controls.Add(actions)
        Controls.Add(header)

        CancelButton = closeBtn
        ' Loading waits for Shown so the window is visible, with "加载中…", before the first await.
        AddHandler Shown, AddressOf FormShown
        ResumeLayout(True)
    End Sub

    Private Sub AddColumn(title As String, prop As String, width As Integer, Optional fill As Boolean = False)
        _grid.Columns.Add(New DataGridViewTextBoxColumn With {
            .HeaderText = title,
            .DataPropertyName = prop,
            .Width = width,
            .AutoSizeMode = If(fill, DataGridViewAutoSizeColumnMode.Fill, DataGridViewAutoSizeColumnMode.None),
            .SortMode = DataGridViewColumnSortMode.NotSortable
        })
    End Sub

    ''' <summary>
    ''' A Shared helper that adds one auto-sized button to the panel and wires its Click handler.
    ''' </summary>
    Private Shared Sub AddButton(panel As FlowLayoutPanel, text As String, handler As EventHandler, Optional primary As Boolean = False)
        Dim btn As New Button With {
            .Text = text,
            .AutoSize = True,
            .Height = 32,
            .Margin = New Padding(0, 0, 8, 0),
            .FlatStyle = FlatStyle.System,
            .Padding = New Padding(8, 0, 8, 0)
        }
        If primary Then
            btn.BackColor = UiTheme.Accent
            btn.ForeColor = Color.White
            ' With FlatStyle.System, WinForms ignores BackColor, so the primary button switches to
            ' Flat to show the accent color.
            btn.FlatStyle = FlatStyle.Flat
            btn.FlatAppearance.BorderSize = 0
        End If
        AddHandler btn.Click, handler
        panel.Controls.Add(btn)
    End Sub

    ''' <summary>
    ''' Returns Nothing when no row is current or when the bound item is not a TeamRequestInfo.
    ''' Every action handler treats Nothing as "do nothing".
    ''' </summary>
    Private Function SelectedRequest() As TeamRequestInfo
        If _grid.CurrentRow Is Nothing Then Return Nothing
        Return TryCast(_grid.CurrentRow.DataBoundItem, TeamRequestInfo)
    End Function

    ''' <summary>
    ''' An Async Sub is needed for an event handler. RefreshRequestsAsync catches its own
    ''' exceptions, so none escape here.
    ''' </summary>
    Private Async Sub FormShown(sender As Object, e As EventArgs)
        Await RefreshRequestsAsync()
    End Sub

    Private Async Function RefreshRequestsAsync() As Task
        If _busy Then Return
        _busy = True
        Try
            ' Keyed by request Id, so a record returned by more than one list appears once, and
            ' the last list read wins. For example, if an admin's own request Id 7 comes back from
            ' both the admin list and ListMyTeamRequestsAsync, the grid keeps the second copy.
            Dim combined As New Dictionary(Of Long, TeamRequestInfo)
            ' 管理员：待处理的加入申请
            If _session.IsAdmin Then
                ' Only admins fetch requests waiting for admin approval. Every user fetches
                ' invites and their own requests.
                For Each r In Await _auth.ListTeamRequestsForAdminAsync(_session.UserId)
                    combined(r.Id) = r
                Next
            End If
            ' 用户：管理员发出的邀请
            For Each invite In Await _auth.ListTeamInvitesForUserAsync(_session.UserId)
                combined(invite.Id) = invite
            Next
            ' 用户自己的申请
            For Each r In Await _auth.ListMyTeamRequestsAsync(_session.UserId)
                combined(r.Id) = r
            Next
            _requests = combined.Values.OrderByDescending(Function(x) x.CreatedAt).ToList()
            ' Setting the source to Nothing first forces the grid to drop its old rows and fully
            ' rebind. A plain List(Of T) gives no change notifications.
            _grid.DataSource = Nothing
            _grid.DataSource = _requests
            _statusLabel.Text = $"共 {_requests.Count} 条申请/邀请"
        Catch ex As Exception
            ' On failure, _requests and the grid keep the previous load, and only the status text
            ' shows the error.
            _statusLabel.Text = "加载失败：" & ex.Message
        Finally
            _busy = False
        End Try
    End Function

    Private Async Sub RefreshClicked(sender As Object, e As EventArgs)
        Await RefreshRequestsAsync()
    End Sub

    Private Async Sub JoinClicked(sender As Object, e As EventArgs)
        Using dlg As New PromptForm("加入团队", "请输入团队 ID 或团队名称", False, False)
            ' A cancelled prompt returns before the Using block ends, so Changed is not raised.
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                ' The key is read from the shared PromptForm.LastValue, not from the dlg instance.
                ' It may be a team Id or a team name.
                Await _auth.RequestJoinTeamByKeyAsync(_session.UserId, PromptForm.LastValue)
                ' The list is reloaded before the message box so the new pending request is
                ' already visible behind it.
                Await RefreshRequestsAsync()
                MessageBox.Show(Me, "申请已提交，请等待管理员同意。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                MessageBox.Show(Me, "申请失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
        RaiseEvent Changed(Me, EventArgs.Empty)
    End Sub

    Private Async Sub LeaveClicked(sender As Object, e As EventArgs)
        Using dlg As New PromptForm("退出团队", "请输入团队 ID 或团队名称", False, False)
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            ' The confirmation defaults to the second button (No), so pressing Enter does not
            ' leave the team.
            If MessageBox.Show(Me, $"确定退出「{PromptForm.LastValue}」吗？", "退出团队", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
            Try
                Await _auth.LeaveTeamByKeyAsync(_session.UserId, PromptForm.LastValue)
                Await RefreshRequestsAsync()
                MessageBox.Show(Me, "已退出团队。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
                RaiseEvent Changed(Me, EventArgs.Empty)
            Catch ex As Exception
                MessageBox.Show(Me, "退出失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    Private Async Sub ApproveClicked(sender As Object, e As EventArgs)
        Dim req = SelectedRequest()
        ' Rows with no selection or a status other than "pending" are ignored without any message.
        If req Is Nothing OrElse req.Status <> "pending" Then Return
        ' 管理员邀请必须由被邀请用户本人接受
        If req.Direction = "admin_invite" AndAlso req.UserId <> _session.UserId Then
            MessageBox.Show(Me, "这是发给其他用户的邀请，需由被邀请用户接受。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            ' Any Direction other than "user_request" is handled as an invite and goes to
            ' AcceptTeamInviteAsync.
            If req.Direction = "user_request" Then
                Await _auth.ApproveJoinRequestAsync(_session.UserId, req.Id)
            Else
                Await _auth.AcceptTeamInviteAsync(_session.UserId, req.Id)
            End If
            Await RefreshRequestsAsync()
            RaiseEvent Changed(Me, EventArgs.Empty)
        Catch ex As Exception
            MessageBox.Show(Me, "操作失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Async Sub RejectClicked(sender As Object, e As EventArgs)
        Dim req = SelectedRequest()
        If req Is Nothing OrElse req.Status <> "pending" Then Return
        ' Uses the same invitee-only rule as approval, so an admin cannot decline an invite on
        ' another user's behalf.
        If req.Direction = "admin_invite" AndAlso req.UserId <> _session.UserId Then
            MessageBox.Show(Me, "这是发给其他用户的邀请，需由被邀请用户处理。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' The confirm text uses the row's TeamName and DirectionText, which are the same values
        ' shown in the grid.
        If MessageBox.Show(Me, $"确定拒绝「{req.TeamName}」的{req.DirectionText}吗？", "TxnFlow", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            Return
        End If
        Try
            ' As in approval, "user_request" rows go to the join-request call and every other
            ' direction goes to the invite call.
            If req.Direction = "user_request" Then
                Await _auth.RejectJoinRequestAsync(_session.UserId, req.Id)
            Else
                Await _auth.RejectTeamInviteAsync(_session.UserId, req.Id)
            End If
            Await RefreshRequestsAsync()
            RaiseEvent Changed(Me, EventArgs.Empty)
        Catch ex As Exception
            MessageBox.Show(Me, "操作失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Async Sub CancelClicked(sender As Object, e As EventArgs)
        Dim req = SelectedRequest()
        ' Cancelling needs all four conditions: a selected row, a user request, pending status,
        ' and the session user as requester. Otherwise the click does nothing and shows no
        ' message.
        If req Is Nothing OrElse req.Direction <> "user_request" OrElse req.Status <> "pending" OrElse req.UserId <> _session.UserId Then Return
        Try
            Await _auth.CancelTeamRequestAsync(_session.UserId, req.Id)
            ' A failed reload here only updates the status label. The cancel itself has already
            ' succeeded, so Changed is still raised.
            Await RefreshRequestsAsync()
            RaiseEvent Changed(Me, EventArgs.Empty)
        Catch ex As Exception
            MessageBox.Show(Me, "取消失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Class
