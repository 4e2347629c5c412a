''' <summary>
''' Shows a read-only grid of completed tasks fetched from the repository that the caller supplies.
''' The constructor lays out two labels, a refresh button and the grid, then adds fixed columns
''' bound by property name. LoadData fills the grid when the form is first shown and again on each
''' refresh click.
''' </summary>
Public Class OldCompletedForm
    Inherits DpiForm

    Private ReadOnly _repo As TaskRepository
    Private _grid As DataGridView

    Public Sub New(repo As TaskRepository)
        _repo = repo
        Text = "历史完成查询（超过两个月）"
        Font = UiTheme.BaseFont
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(900, 560)
        BackColor = Color.White
        Icon = UiTheme.LoadAppIcon()

        Dim lblTitle As New Label() With {
            .Text = "超过两个月已完成事务",
            .Font = UiTheme.TitleFont,
            .AutoSize = True,
            .Location = New Point(20, 14)
        }

        Dim lblDesc As New Label() With {
            .Text = "仅查询完成时间超过两个月的历史事务",
            .ForeColor = UiTheme.TextMuted,
            .AutoSize = True,
            .Location = New Point(22, 50)
        }

        Dim btnRefresh As New Button() With {
            .Text = "刷新",
            .Location = New Point(780, 14),
            .Width = 90,
            .Height = 30
        }
        AddHandler btnRefresh.Click, Sub(s, e) LoadData()

        _grid = New DataGridView() With {
            .Location = New Point(20, 85),
            .Size = New Size(860, 450),
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .AutoGenerateColumns = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .BackgroundColor = Color.White,
            .RowHeadersVisible = False,
            .AllowUserToResizeRows = False
        }
        ' Each column binds to a task property by name, and automatic column generation is off, so
        ' a renamed property leaves its column empty.
        AddColumn("标题", "Title", 300)
        AddColumn("类型", "ScopeText", 80)
        AddColumn("状态", "StatusText", 80)
        AddColumn("创建人", "OwnerName", 100)
        AddColumn("处理人", "HandlerDisplay", 100)
        AddColumn("完成时间", "CompletedText", 150)

        Controls.Add(lblTitle)
        Controls.Add(lblDesc)
        Controls.Add(btnRefresh)
        Controls.Add(_grid)

        ' The first load waits for Shown, so the fetch starts only once the window is on screen.
        AddHandler Shown, Sub(s, e) LoadData()
    End Sub

    Private Sub AddColumn(header As String, prop As String, width As Integer)
        Dim column As New DataGridViewTextBoxColumn() With {
            .HeaderText = header,
            .DataPropertyName = prop,
            .Width = width
        }
        _grid.Columns.Add(column)
    End Sub

    ''' <summary>
    ''' Being an Async Sub, it can serve directly as an event handler, but its errors cannot reach
    ''' any caller, so they are caught and reported here.
    ''' </summary>
    Private Async Sub LoadData()
        Try
            ' Clearing the source first leaves the grid empty while the request is pending and
            ' also after a failure.
            _grid.DataSource = Nothing
            ' These fixed arguments alone decide which tasks come back, and the grid shows the
            ' returned list unchanged.
            Dim tasks = Await _repo.ListTasksAsync("done", "", "", False, Nothing, False, True)
            _grid.DataSource = tasks
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Class
