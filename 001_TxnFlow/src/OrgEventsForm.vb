' Shows the current user's visible organization and team events in a read-only grid, and lets them
' hand the selected event to another user. The list loads when the form is first shown, when
' Refresh is clicked, and after each successful transfer, all through RefreshListAsync. The
' injected auth service both lists the events and turns a typed username into a user id. The
' session supplies the acting user's id for both calls.
Imports System.ComponentModel

''' <summary>看组织/团队可见事件列表，并支持移交（复用 TransferService.TransferEventAsync）。</summary>
Public Class OrgEventsForm
    Inherits DpiForm

    Private ReadOnly _auth As AuthService
    Private ReadOnly _session As UserSession
    Private _grid As DataGridView
    Private _status As Label

    Public Sub New(auth As AuthService, session As UserSession)
        _auth = auth
        _session = session
        InitializeUi()
    End Sub

    Private Sub InitializeUi()
        SuspendLayout()
        AutoScaleMode = AutoScaleMode.None
        Text = "组织事件"
        Font = UiTheme.BaseFont
        BackColor = Color.White
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(860, 520)
        Icon = UiTheme.LoadAppIcon()

        Dim header = New Panel With {.Dock = DockStyle.Top, .Height = 64, .BackColor = Color.FromArgb(245, 248, 253)}
        header.Controls.Add(New Label With {.Text = "组织事件 / 团队事件", .Font = UiTheme.TitleFont, .ForeColor = UiTheme.TextPrimary, .AutoSize = True, .Location = New Point(20, 10)})
        header.Controls.Add(New Label With {.Text = "组织事件全组织可见；团队事件仅团队成员可见", .Font = UiTheme.SmallFont, .ForeColor = UiTheme.TextMuted, .AutoSize = True, .Location = New Point(22, 40)})

        Dim toolbar As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 44, .Padding = New Padding(16, 6, 16, 4)}
        AddButton(toolbar, "移交", AddressOf TransferClicked)
        AddButton(toolbar, "刷新", AddressOf RefreshClicked)

        ' With AutoGenerateColumns off, the grid shows only the columns added by AddColumn. Each
        ' column's DataPropertyName must match a property of the bound items, or that column stays
        ' blank.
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
            .RowTemplate = New DataGridViewRow With {.Height = 30}
        }
        AddColumn("时间", "CreatedText", 145)
        AddColumn("范围", "ScopeText", 80)
        AddColumn("组织", "OrgName", 150)
        AddColumn("团队", "TeamName", 130)
        ' Only the title column uses Fill, so it takes up the spare width while the other columns
        ' keep their fixed widths.
        AddColumn("事件", "Title", 200, True)
        AddColumn("内容", "Content", 240)

        _status = New Label With {
            .Dock = DockStyle.Bottom,
            .Height = 34,
            .Padding = New Padding(20, 0, 20, 0),
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = UiTheme.TextMuted,
            .Text = "加载中…"
        }

        Dim footer As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 52, .Padding = New Padding(16, 8, 16, 8)}
        Dim closeBtn = New Button With {.Text = "关闭", .Width = 88, .Height = 34, .FlatStyle = FlatStyle.System, .DialogResult = DialogResult.Cancel}
        AddHandler closeBtn.Click, Sub()
                                       Close()
                                   End Sub
        footer.Controls.Add(closeBtn)

        ' Docked controls added later are laid out first, at the outer edge. The header therefore
        ' sits above the toolbar, the footer sits below the status label, and the grid, added
        ' first, fills the remaining middle.
        Controls.Add(_grid)
        Controls.Add(_status)
        Controls.Add(footer)
        Controls.Add(toolbar)
        Controls.Add(header)
        ' Pressing Esc triggers the close button.
        CancelButton = closeBtn

        ' Loading waits for Shown so the window is visible, showing the loading text, while the
        ' first async query runs.
        AddHandler Shown, AddressOf FormShown

        ResumeLayout(True)
    End Sub

    Private Sub AddColumn(title As String, prop As String, width As Integer, Optional fill As Boolean = False)
        _grid.Columns.Add(New DataGridViewTextBoxColumn With {
            .HeaderText = title,
            .DataPropertyName = prop,
            .Width = width,
            .AutoSizeMode = If(fill, DataGridViewAutoSizeColumnMode.Fill, DataGridViewAutoSizeColumnMode.None)
        })
    End Sub

    Private Shared Sub AddButton(panel As FlowLayoutPanel, text As String, handler As EventHandler)
        Dim btn = New Button With {
            .Text = text,
            .AutoSize = True,
            .Height = 32,
            .Margin = New Padding(0, 0, 8, 0),
            .FlatStyle = FlatStyle.System,
            .Padding = New Padding(8, 0, 8, 0)
        }
        AddHandler btn.Click, handler
        panel.Controls.Add(btn)
    End Sub

    Private Async Sub TransferClicked(sender As Object, e As EventArgs)
        ' With no current row, or a row not bound to an OrgEventInfo, the click does nothing.
        If _grid.CurrentRow Is Nothing Then Return
        Dim info = TryCast(_grid.CurrentRow.DataBoundItem, OrgEventInfo)
        If info Is Nothing Then Return

        Using prompt As New PromptForm("移交事件", "本组织/本团队接收人用户名", False, False)
            If prompt.ShowDialog(Me) <> DialogResult.OK Then Return
            ' After OK, the entered text is read from the shared PromptForm.LastValue rather than
            ' from the prompt instance.
            Dim receiver = PromptForm.LastValue.Trim()
            ' A blank or whitespace-only name stops here, before any service call.
            If receiver.Length = 0 Then Return
            Try
                Dim receiverId = Await _auth.ResolveUsernameAsync(receiver)
                ' The acting user is the session user. The call passes an empty fourth argument
                ' and a fixed manual-transfer label.
                Await New TransferService().TransferEventAsync(_session.UserId, info.Id, receiverId, "", "手动移交")
                ' The list reloads only after both awaits succeed. If name lookup or the transfer
                ' throws, the warning box appears and the grid keeps its old rows.
                Await RefreshListAsync()
            Catch ex As Exception
                MessageBox.Show(Me, "移交失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    Private Async Sub RefreshClicked(sender As Object, e As EventArgs)
        Await RefreshListAsync()
    End Sub

    Private Async Sub FormShown(sender As Object, e As EventArgs)
        Await RefreshListAsync()
    End Sub

    Private Async Function RefreshListAsync() As Task
        Try
            Dim infos = Await _auth.ListVisibleOrgEventsAsync(_session.UserId)
            ' Clearing DataSource first makes the grid drop its old binding and rebuild its rows
            ' from the new list.
            _grid.DataSource = Nothing
            _grid.DataSource = infos
            _status.Text = $"共 {infos.Count} 条可见事件"
        Catch ex As Exception
            ' On failure the grid keeps the previously loaded rows, and only the status text
            ' reports the error.
            _status.Text = "加载失败：" & ex.Message
        End Try
    End Function
End Class
