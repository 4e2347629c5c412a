''' <summary>
''' Lists the join requests the service returns for the current user and lets them approve or reject
''' the selected one. The approve and reject buttons both go through Review, which differ only in a
''' Boolean flag; Review sends the request id and decision with the session's user id, then reloads.
''' The list loads when the form is first shown and on refresh. Failures show as warning message
''' boxes.
''' </summary>
Public Class OrgJoinReviewForm
    Inherits DpiForm

    Private ReadOnly _auth As AuthService
    Private ReadOnly _session As UserSession
    Private _grid As DataGridView

    Public Sub New(auth As AuthService, session As UserSession)
        _auth = auth
        _session = session
        Text = "加入组织申请"
        Font = UiTheme.BaseFont
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(760, 480)
        BackColor = Color.White
        Icon = UiTheme.LoadAppIcon()

        ' Only the four bound columns below appear, so items must expose OrgName, UserName, Reason
        ' and CreatedText.
        _grid = New DataGridView With {
            .Dock = DockStyle.Fill,
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .AutoGenerateColumns = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .BackgroundColor = Color.White,
            .RowHeadersVisible = False
        }
        _grid.Columns.Add(New DataGridViewTextBoxColumn With {.HeaderText = "组织", .DataPropertyName = "OrgName", .Width = 160})
        _grid.Columns.Add(New DataGridViewTextBoxColumn With {.HeaderText = "申请人", .DataPropertyName = "UserName", .Width = 120})
        _grid.Columns.Add(New DataGridViewTextBoxColumn With {.HeaderText = "理由", .DataPropertyName = "Reason", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill})
        _grid.Columns.Add(New DataGridViewTextBoxColumn With {.HeaderText = "申请时间", .DataPropertyName = "CreatedText", .Width = 140})

        Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 50, .Padding = New Padding(12, 8, 12, 4)}
        Dim approveBtn As New Button With {.Text = "批准", .Width = 80, .Height = 32}
        Dim rejectBtn As New Button With {.Text = "拒绝", .Width = 80, .Height = 32}
        Dim refreshBtn As New Button With {.Text = "刷新", .Width = 80, .Height = 32}
        ' Approve and reject share one code path; the Boolean is passed unchanged to the service
        ' as the decision.
        AddHandler approveBtn.Click, Sub(s, e) Review(True)
        AddHandler rejectBtn.Click, Sub(s, e) Review(False)
        AddHandler refreshBtn.Click, Sub(s, e) RefreshList()
        bar.Controls.Add(approveBtn)
        bar.Controls.Add(rejectBtn)
        bar.Controls.Add(refreshBtn)

        Controls.Add(_grid)
        Controls.Add(bar)

        AddHandler Shown, Sub(s, e) RefreshList()
    End Sub

    Private Async Sub RefreshList()
        Try
            ' The grid is cleared before the await, so it stays empty while loading and after a
            ' failed load, unlike the join form, which keeps the old rows.
            _grid.DataSource = Nothing
            _grid.DataSource = Await _auth.ListOrgJoinRequestsAsync(_session.UserId)
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Async Sub Review(approve As Boolean)
        ' No current row, or a row not bound to an OrgJoinRequestInfo, makes the button a no-op.
        If _grid.CurrentRow Is Nothing Then Return
        Dim request = TryCast(_grid.CurrentRow.DataBoundItem, OrgJoinRequestInfo)
        If request Is Nothing Then Return
        Try
            Await _auth.ReviewOrgJoinRequestAsync(_session.UserId, request.Id, approve)
            ' There is no confirmation message here; the reload alone reflects the decision, and
            ' it runs only when the review call did not throw.
            RefreshList()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Class
