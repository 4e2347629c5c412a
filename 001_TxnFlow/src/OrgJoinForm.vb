''' <summary>
''' Lets the user pick one of the organizations the service reports as joinable for the current user
''' and submit a join request with a typed reason. The list loads when the form is first shown and
''' again on the refresh button. Applying reads the selected row's bound OrganizationInfo, asks for
''' a reason in a PromptForm, sends the request with the session's user id, and reloads the list
''' only if the call succeeds. Service errors on either path appear as warning message boxes instead
''' of propagating.
''' </summary>
Public Class OrgJoinForm
    Inherits DpiForm

    Private ReadOnly _auth As AuthService
    Private ReadOnly _session As UserSession
    Private _grid As DataGridView

    Public Sub New(auth As AuthService, session As UserSession)
        _auth = auth
        _session = session
        Text = "申请加入组织"
        Font = UiTheme.BaseFont
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(700, 480)
        BackColor = Color.White
        Icon = UiTheme.LoadAppIcon()

        _grid = New DataGridView With {
            .Dock = DockStyle.Fill,
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .AutoGenerateColumns = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .BackgroundColor = Color.White,
            .RowHeadersVisible = False
        }
        _grid.Columns.Add(New DataGridViewTextBoxColumn With {.HeaderText = "组织 ID", .DataPropertyName = "Id", .Width = 90})
        _grid.Columns.Add(New DataGridViewTextBoxColumn With {.HeaderText = "组织名称", .DataPropertyName = "Name", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill})

        Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 50, .Padding = New Padding(12, 8, 12, 4)}
        Dim applyBtn As New Button With {.Text = "申请加入", .Width = 100, .Height = 32}
        Dim refreshBtn As New Button With {.Text = "刷新", .Width = 80, .Height = 32}
        AddHandler applyBtn.Click, AddressOf ApplyClicked
        AddHandler refreshBtn.Click, Sub(s, e) RefreshList()
        bar.Controls.Add(applyBtn)
        bar.Controls.Add(refreshBtn)

        Controls.Add(_grid)
        Controls.Add(bar)

        ' The list loads once the form is first shown, so the constructor itself makes no service
        ' call.
        AddHandler Shown, Sub(s, e) RefreshList()
    End Sub

    ''' <summary>
    ''' Async Sub lets it be wired straight to events, but callers cannot await it, so the call in
    ''' ApplyClicked returns before the reload finishes.
    ''' </summary>
    Private Async Sub RefreshList()
        Try
            Dim list = Await _auth.ListJoinableOrganizationsAsync(_session.UserId)
            ' The await happens before the grid is cleared, so the old rows stay visible while
            ' loading and remain after a failed load.
            _grid.DataSource = Nothing
            _grid.DataSource = list
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Async Sub ApplyClicked(sender As Object, e As EventArgs)
        ' With no current row, or a row not bound to an OrganizationInfo, the click does nothing.
        If _grid.CurrentRow Is Nothing Then Return
        Dim org = TryCast(_grid.CurrentRow.DataBoundItem, OrganizationInfo)
        If org Is Nothing Then Return
        ' Using disposes the prompt whether the user cancels, the request succeeds or it fails.
        Using prompt As New PromptForm("申请加入组织", "申请理由", False, False)
            If prompt.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                ' LastValue is read from PromptForm itself, not from prompt, so it must be taken right
                ' after this dialog returns OK.
                Await _auth.ApplyJoinOrganizationAsync(_session.UserId, org.Id, PromptForm.LastValue)
                MessageBox.Show(Me, "申请已提交，等待组织管理员审批。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
                ' The reload runs only after a successful submit; a failure leaves the grid as it
                ' was.
                RefreshList()
            Catch ex As Exception
                MessageBox.Show(Me, "申请失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub
End Class
