''' <summary>
''' Shows one task's details in a read-only dialog. The constructor stores the task and its two
''' lists, then `InitializeUi` builds the whole form. The layout is a header strip with the title,
''' metadata and due info; a tab for the step list and a tab for the operation log; and a close
''' button along the bottom. Each tab holds a grid made by `BuildGrid` with explicit columns from
''' `MakeColumn`, so only the named properties appear. A `CellFormatting` handler on each grid
''' colours a row's text by that row's status or action.
''' </summary>
Public Class HistoryForm
    Inherits DpiForm

    Private ReadOnly _task As TaskItem
    ''' <summary>
    ''' Bound directly as a grid `DataSource` and also counted in the header line, so the count and
    ''' the rows come from the same list.
    ''' </summary>
    Private ReadOnly _steps As List(Of TaskStep)
    Private ReadOnly _entries As List(Of ProgressEntry)

    Public Sub New(task As TaskItem, steps As List(Of TaskStep), entries As List(Of ProgressEntry))
        _task = task
        _steps = steps
        _entries = entries
        ' Must run after the fields are assigned, because `InitializeUi` reads `_task`, `_steps`
        ' and `_entries` while building labels and grids.
        InitializeUi()
    End Sub

    Private Sub InitializeUi()
        ' Paired with `ResumeLayout(True)` at the end, so docking is calculated once after every
        ' control has been added.
        SuspendLayout()
        AutoScaleMode = AutoScaleMode.None
        Text = "事务进度"
        Font = UiTheme.BaseFont
        BackColor = Color.White
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(780, 540)
        MinimumSize = New Size(640, 420)
        ShowInTaskbar = False
        Icon = UiTheme.LoadAppIcon()

        ' ── 顶部信息条 ──
        Dim topBar As New Panel()
        topBar.Dock = DockStyle.Top
        topBar.Height = 92
        topBar.Padding = New Padding(18, 12, 18, 8)
        topBar.BackColor = Color.FromArgb(248, 250, 253)

        Dim titleLabel As New Label() With {.Text = _task.Title, .Font = UiTheme.TitleFont, .ForeColor = UiTheme.TextPrimary, .AutoSize = False, .Dock = DockStyle.Top, .Height = 34, .AutoEllipsis = True}
        Dim metaLabel As New Label() With {.Text = $"类型：{_task.ScopeText}    状态：{_task.StatusText}    创建人：{_task.OwnerName}    处理人：{_task.HandlerDisplay}    最后处理：{_task.LastProcessedText}", .Font = UiTheme.SmallFont, .ForeColor = UiTheme.TextMuted, .AutoSize = False, .Dock = DockStyle.Top, .Height = 24}
        ' A null `DueAt` shows "无". Otherwise the date is formatted with minutes, for example
        ' 14:05 on a given day becomes "yyyy-MM-dd 14:05".
        Dim dueLabel As New Label() With {.Text = $"截止：{If(_task.DueAt.HasValue, _task.DueAt.Value.ToString("yyyy-MM-dd HH:mm"), "无")}    提前提醒：{_task.RemindBeforeText}    处理步骤 {_steps.Count} 条 / 操作流水 {_entries.Count} 条", .Font = UiTheme.SmallFont, .ForeColor = UiTheme.TextMuted, .AutoSize = False, .Dock = DockStyle.Bottom, .Height = 22}

        ' Docked controls are laid out starting from the last one added. `titleLabel` is added
        ' last, so it takes the top edge first and `metaLabel` sits under it; `dueLabel` docks to
        ' the bottom.
        topBar.Controls.Add(dueLabel)
        topBar.Controls.Add(metaLabel)
        topBar.Controls.Add(titleLabel)

        ' ── Tab 页 ──
        Dim tabs As New TabControl() With {.Dock = DockStyle.Fill, .Font = UiTheme.BaseFont, .Padding = New Point(14, 6)}

        ' Tab1: 处理步骤
        Dim tabSteps As New TabPage("处理步骤")
        tabSteps.BackColor = Color.White
        ' `AutoGenerateColumns` is off in `BuildGrid`, so these four columns are the only ones
        ' shown. Each column reads the property named in its `DataPropertyName`.
        Dim stepsGrid As DataGridView = BuildGrid()
        ' For an `AllCells` column, the width argument becomes the minimum width. The `Fill`
        ' column ignores its 0 and gets a 200 minimum instead.
        stepsGrid.Columns.Add(MakeColumn("时间", "CreatedText", 150, DataGridViewAutoSizeColumnMode.AllCells))
        stepsGrid.Columns.Add(MakeColumn("处理人", "UserName", 100, DataGridViewAutoSizeColumnMode.AllCells))
        stepsGrid.Columns.Add(MakeColumn("处理内容", "Content", 0, DataGridViewAutoSizeColumnMode.Fill))
        stepsGrid.Columns.Add(MakeColumn("状态变化", "StatusChangeText", 140, DataGridViewAutoSizeColumnMode.AllCells))
        stepsGrid.DataSource = _steps
        AddHandler stepsGrid.CellFormatting, Sub(sender, e)
                                                 ' A negative row index means the header row, which
                                                 ' has no bound item.
                                                 If e.RowIndex < 0 Then Return
                                                 Dim stepItem As TaskStep = TryCast(stepsGrid.Rows(e.RowIndex).DataBoundItem, TaskStep)
                                                 ' `TryCast` returns Nothing for anything that is not
                                                 ' a `TaskStep`; such rows keep the default style.
                                                 If stepItem Is Nothing Then Return
                                                 ' The handler runs for every cell, so a step ending
                                                 ' in "done" turns the whole row green. Any other
                                                 ' status keeps the default colour.
                                                 If stepItem.StatusAfter = "done" Then
                                                     e.CellStyle.ForeColor = UiTheme.Success
                                                 End If
                                             End Sub
        tabSteps.Controls.Add(stepsGrid)

        ' Tab2: 操作流水
        Dim tabEntries As New TabPage("操作流水")
        tabEntries.BackColor = Color.White
        Dim entriesGrid As DataGridView = BuildGrid()
        entriesGrid.Columns.Add(MakeColumn("时间", "CreatedText", 150, DataGridViewAutoSizeColumnMode.AllCells))
        entriesGrid.Columns.Add(MakeColumn("操作人", "UserDisplay", 90, DataGridViewAutoSizeColumnMode.AllCells))
        entriesGrid.Columns.Add(MakeColumn("动作", "ActionText", 80, DataGridViewAutoSizeColumnMode.AllCells))
        entriesGrid.Columns.Add(MakeColumn("状态变化", "StatusChangeText", 140, DataGridViewAutoSizeColumnMode.AllCells))
        entriesGrid.Columns.Add(MakeColumn("说明", "Note", 0, DataGridViewAutoSizeColumnMode.Fill))
        entriesGrid.DataSource = _entries
        AddHandler entriesGrid.CellFormatting, Sub(sender, e)
                                                   If e.RowIndex < 0 Then Return
                                                   Dim entry As ProgressEntry = TryCast(entriesGrid.Rows(e.RowIndex).DataBoundItem, ProgressEntry)
                                                   If entry Is Nothing Then Return
                                                   ' Each cell in the row gets the colour chosen by its
                                                   ' entry's action: "complete" is green, "delete" is
                                                   ' red, and "remind" or "snooze" are muted. Any other
                                                   ' action keeps the default colour.
                                                   Select Case entry.Action
                                                       Case "complete"
                                                           e.CellStyle.ForeColor = UiTheme.Success
                                                       Case "delete"
                                                           e.CellStyle.ForeColor = UiTheme.Danger
                                                       Case "remind", "snooze"
                                                           e.CellStyle.ForeColor = UiTheme.TextMuted
                                                   End Select
                                               End Sub
        tabEntries.Controls.Add(entriesGrid)

        tabs.TabPages.Add(tabSteps)
        tabs.TabPages.Add(tabEntries)

        ' ── 底部关闭按钮 ──
        Dim bottomBar As New Panel()
        bottomBar.Dock = DockStyle.Bottom
        bottomBar.Height = 54
        bottomBar.BackColor = Color.White
        bottomBar.Padding = New Padding(18, 10, 18, 10)

        Dim closeButton As New Button()
        closeButton.Text = "关闭"
        closeButton.Width = 92
        closeButton.Height = 32
        closeButton.Dock = DockStyle.Right
        closeButton.FlatStyle = FlatStyle.System
        AddHandler closeButton.Click, Sub() Close()
        bottomBar.Controls.Add(closeButton)

        ' ── 组装 ──
        Controls.Add(tabs)
        Controls.Add(bottomBar)
        Controls.Add(topBar)

        ' Makes Esc press the close button, which closes the dialog.
        CancelButton = closeButton
        ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Builds a fresh grid for each tab. The grid is read-only, has no add or delete rows and
    ''' selects one full row at a time; the caller must add its own columns.
    ''' </summary>
    Private Shared Function BuildGrid() As DataGridView
        Dim grid As New DataGridView()
        grid.Dock = DockStyle.Fill
        grid.BackgroundColor = Color.White
        grid.BorderStyle = BorderStyle.None
        grid.RowHeadersVisible = False
        grid.AllowUserToAddRows = False
        grid.AllowUserToDeleteRows = False
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        grid.AutoGenerateColumns = False
        grid.EnableHeadersVisualStyles = False
        grid.ColumnHeadersHeight = 34
        ' New rows are copied from this template, so every row is 30 pixels high.
        grid.RowTemplate = New DataGridViewRow() With {.Height = 30}
        grid.DefaultCellStyle = New DataGridViewCellStyle() With {.Font = UiTheme.BaseFont, .ForeColor = UiTheme.TextPrimary, .SelectionBackColor = Color.FromArgb(219, 234, 254), .SelectionForeColor = UiTheme.TextPrimary, .Padding = New Padding(4, 0, 4, 0)}
        grid.ColumnHeadersDefaultCellStyle = New DataGridViewCellStyle() With {.BackColor = Color.FromArgb(243, 245, 249), .ForeColor = UiTheme.TextMuted, .Font = UiTheme.BoldFont}
        Return grid
    End Function

    ''' <summary>
    ''' Makes a text column bound to `prop`. For example, ("时间", "CreatedText", 150, AllCells) gives
    ''' a column at least 150 wide that grows with its contents. A `Fill` column gets a 200 minimum
    ''' and takes the leftover width.
    ''' </summary>
    Private Shared Function MakeColumn(header As String, prop As String, width As Integer, mode As DataGridViewAutoSizeColumnMode) As DataGridViewTextBoxColumn
        Dim col As New DataGridViewTextBoxColumn()
        col.HeaderText = header
        col.DataPropertyName = prop
        col.AutoSizeMode = mode
        ' Header clicks do nothing, so the rows stay in the order of the bound list.
        col.SortMode = DataGridViewColumnSortMode.NotSortable
        If mode = DataGridViewAutoSizeColumnMode.AllCells Then col.MinimumWidth = width
        If mode = DataGridViewAutoSizeColumnMode.Fill Then col.MinimumWidth = 200
        Return col
    End Function
End Class
