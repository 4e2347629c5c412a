''' <summary>
''' 回收站：查看已删除的事务，恢复或彻底删除。
''' </summary>
Public Class RecycleBinForm
    Inherits DpiForm

    Private ReadOnly _repo As TaskRepository
    ''' <summary>
    ''' Decides which toolbar buttons are built (IsSuperAdmin) and who may restore a task (its
    ''' owner, or any user with IsAdmin).
    ''' </summary>
    Private ReadOnly _session As UserSession

    Private _grid As DataGridView
    Private _statusLabel As Label
    ''' <summary>
    ''' Replaced by a new list on each successful refresh, and the grid is bound straight to it, so
    ''' the selected row's DataBoundItem is one of these items.
    ''' </summary>
    Private _tasks As New List(Of TaskItem)
    ''' <summary>
    ''' Re-entry guard for RefreshTasksAsync. A call made while a load is still running returns at
    ''' once without reloading, so the Shown load and a Refresh click cannot overlap.
    ''' </summary>
    Private _busy As Boolean

    ''' <summary>
    ''' 恢复或彻底删除后触发(事务表有刷新)。
    ''' </summary>
    Public Event Changed As EventHandler

    ''' <summary>
    ''' Only builds the controls here; the first data load waits for the Shown event.
    ''' </summary>
    Public Sub New(repo As TaskRepository, session As UserSession)
        _repo = repo
        _session = session
        InitializeUi()
    End Sub

    Private Sub InitializeUi()
        SuspendLayout()
        AutoScaleMode = AutoScaleMode.None

        Text = "回收站"
        Font = UiTheme.BaseFont
        BackColor = Color.White
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(980, 560)
        MinimumSize = New Size(820, 460)
        Icon = UiTheme.LoadAppIcon()

        Dim header As New Panel With {
            .Dock = DockStyle.Top,
            .Height = 72,
            .BackColor = Color.FromArgb(245, 248, 253)
        }
        header.Controls.Add(New Label With {
            .Text = "回收站",
            .Font = UiTheme.TitleFont,
            .ForeColor = UiTheme.TextPrimary,
            .AutoSize = True,
            .Location = New Point(20, 10)
        })
        header.Controls.Add(New Label With {
            .Text = "已删除事务保留 1 年；创建人或管理员可恢复，超过 1 年自动清理",
            .Font = UiTheme.SmallFont,
            .ForeColor = UiTheme.TextMuted,
            .AutoSize = True,
            .Location = New Point(22, 44)
        })

        Dim toolbar As New FlowLayoutPanel With {
            .Dock = DockStyle.Top,
            .Height = 46,
            .Padding = New Padding(16, 6, 16, 4),
            .WrapContents = False
        }
        ' Restore is always offered and styled as the primary action. The two purge actions exist
        ' only for super admins, so on this form that permission is enforced by whether the button
        ' is created at all.
        AddButton(toolbar, "恢复选中", AddressOf RestoreClicked, True)
        If _session.IsSuperAdmin Then
            AddButton(toolbar, "彻底删除", AddressOf PurgeClicked)
            AddButton(toolbar, "清理超过一年", AddressOf PurgeExpiredClicked)
        End If
        AddButton(toolbar, "刷新", AddressOf RefreshClicked)

        ' Read-only, single-select, full-row selection, so CurrentRow always stands for exactly
        ' one task. AutoGenerateColumns is off, so only the columns added through AddColumn
        ' appear.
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
        ' Only the title column takes up leftover width; the other columns keep their fixed pixel
        ' widths.
        AddColumn("事务", NameOf(TaskItem.Title), 320, fill:=True)
        AddColumn("范围", NameOf(TaskItem.ScopeText), 80)
        AddColumn("创建人", NameOf(TaskItem.OwnerName), 100)
        AddColumn("处理人", NameOf(TaskItem.HandlerDisplay), 100)
        AddColumn("删除时间", NameOf(TaskItem.DeletedText), 150)
        AddColumn("剩余保留", NameOf(TaskItem.PurgeRemainText), 100)

        _statusLabel = New Label With {
            .Dock = DockStyle.Bottom,
            .Height = 36,
            .Padding = New Padding(20, 0, 20, 0),
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = UiTheme.TextMuted,
            .Font = UiTheme.SmallFont,
            .Text = "加载中…"
        }

        Dim footer As New FlowLayoutPanel With {
            .Dock = DockStyle.Bottom,
            .FlowDirection = FlowDirection.RightToLeft,
            .Height = 56,
            .Padding = New Padding(16, 10, 16, 10)
        }
        Dim btnClose As New Button With {
            .Text = "关闭",
            .Width = 88,
            .Height = 34,
            .FlatStyle = FlatStyle.System,
            .DialogResult = DialogResult.Cancel
        }
        AddHandler btnClose.Click, Sub()
                                       Close()
                                   End Sub
        footer.Controls.Add(btnClose)

        ' WinForms docks controls in reverse order of adding. The header therefore takes the top
        ' edge first, then the toolbar below it, then the footer at the bottom with the status
        ' label above it, and the Fill grid gets whatever space remains.
        Controls.Add(_grid)
        Controls.Add(_statusLabel)
        Controls.Add(footer)
        Controls.Add(toolbar)
        Controls.Add(header)
        ' Lets Esc close the form through the same button.
        CancelButton = btnClose
        ' Loading on Shown lets the window appear first, showing the "加载中…" status text until the
        ' data arrives.
        AddHandler Shown, AddressOf FormShown
        ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' DataPropertyName ties the column to a TaskItem property by name, and callers pass NameOf so
    ''' a property rename breaks the build instead of leaving an empty column.
    ''' </summary>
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
    ''' A primary button switches to Flat style because System-style buttons ignore BackColor.
    ''' Without that switch the accent color would not show.
    ''' </summary>
    Private Shared Sub AddButton(panel As FlowLayoutPanel, text As String, handler As EventHandler, Optional primary As Boolean = False)
        Dim b As New Button With {
            .Text = text,
            .AutoSize = True,
            .Height = 32,
            .Margin = New Padding(0, 0, 8, 0),
            .FlatStyle = FlatStyle.System,
            .Padding = New Padding(8, 0, 8, 0)
        }
        If primary Then
            b.BackColor = UiTheme.Accent
            b.ForeColor = Color.White
            b.FlatStyle = FlatStyle.Flat
            b.FlatAppearance.BorderSize = 0
        End If
        AddHandler b.Click, handler
        panel.Controls.Add(b)
    End Sub

    ''' <summary>
    ''' Returns Nothing when the grid has no current row, for example when the list is empty; every
    ''' action handler then exits without doing anything.
    ''' </summary>
    Private Function SelectedTask() As TaskItem
        Return TryCast(_grid.CurrentRow?.DataBoundItem, TaskItem)
    End Function

    Private Async Sub FormShown(sender As Object, e As EventArgs)
        Await RefreshTasksAsync()
    End Sub

    Private Async Function RefreshTasksAsync() As Task
        If _busy Then Return
        _busy = True
        Try
            _tasks = Await _repo.ListDeletedTasksAsync()
            ' Clearing DataSource before rebinding makes the grid drop its old rows and rebuild
            ' from the new list, because a plain List raises no change notifications.
            _grid.DataSource = Nothing
            _grid.DataSource = _tasks
            _statusLabel.Text = $"共 {_tasks.Count} 条已删除事务"
        Catch ex As Exception
            _statusLabel.Text = "加载失败：" & ex.Message
        Finally
            ' Clears the guard even when loading throws, so later refreshes are not blocked for
            ' good.
            _busy = False
        End Try
    End Function

    Private Async Sub RefreshClicked(sender As Object, e As EventArgs)
        Await RefreshTasksAsync()
    End Sub

    Private Async Sub RestoreClicked(sender As Object, e As EventArgs)
        Dim selected = SelectedTask()
        If selected Is Nothing Then Return
        ' Client-side permission check. For example, user 5 selecting a task whose OwnerId is 7,
        ' while not an admin, gets the message and nothing is sent to the repository.
        If selected.OwnerId <> _session.UserId AndAlso Not _session.IsAdmin Then
            MessageBox.Show(Me, "只有创建人或管理员可以恢复该事务。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            ' Runs in this order: change the data, reload this list, then raise Changed so
            ' listeners refresh their task table after the data has changed. If a refresh is
            ' already running, the reload here returns early and the grid keeps the rows from that
            ' other load.
            Await _repo.RestoreTaskAsync(selected.Id)
            Await RefreshTasksAsync()
            RaiseEvent Changed(Me, EventArgs.Empty)
        Catch ex As Exception
            MessageBox.Show(Me, "恢复失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Async Sub PurgeClicked(sender As Object, e As EventArgs)
        Dim selected = SelectedTask()
        If selected Is Nothing Then Return
        ' Button2 (No) is the default button, so pressing Enter cancels. Only an explicit Yes goes
        ' on to purge.
        If MessageBox.Show(Me, $"确定彻底删除「{selected.Title}」吗？{Environment.NewLine}处理步骤和流水也会被删除，且不可恢复。", "彻底删除",
                           MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        Try
            Await _repo.PurgeDeletedTaskAsync(selected.Id)
            Await RefreshTasksAsync()
            RaiseEvent Changed(Me, EventArgs.Empty)
        Catch ex As Exception
            MessageBox.Show(Me, "彻底删除失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Async Sub PurgeExpiredClicked(sender As Object, e As EventArgs)
        If MessageBox.Show(Me, "确定清理所有删除超过一年的事务吗？此操作不可恢复。", "清理超过一年",
                           MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        Try
            ' Returns the number of tasks the repository removed, and that number is shown once
            ' the list has been reloaded.
            Dim removed = Await _repo.PurgeExpiredDeletedAsync()
            Await RefreshTasksAsync()
            MessageBox.Show(Me, $"已清理 {removed} 条超期事务。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' Raised even when the count is zero, so listeners refresh after every confirmed
            ' clean-up that did not throw.
            RaiseEvent Changed(Me, EventArgs.Empty)
        Catch ex As Exception
            MessageBox.Show(Me, "清理失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Class
