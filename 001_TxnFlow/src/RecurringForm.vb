''' <summary>
''' A dialog that shows the current user's recurring notifications in a read-only grid and lets the
''' user add or delete them through the AuthService. Every path that changes or shows data (the
''' Shown event, the refresh button, a successful add or delete) ends in RefreshListAsync. That
''' method fetches the list for the session's user, rebinds the grid and writes a count or an error
''' to the status label. AddClicked builds a RecurringEventInfo from a chain of modal prompts,
''' checking each answer before it saves. DeleteClicked acts on the grid's current row. Failures
''' appear in the status label or a message box and are not rethrown.
''' </summary>
Public Class RecurringForm
    Inherits DpiForm

    Private ReadOnly _auth As AuthService
    Private ReadOnly _session As UserSession
    ''' <summary>
    ''' Holds the last list that loaded and serves as the grid's data source. Each successful
    ''' refresh replaces it with a new list.
    ''' </summary>
    Private _items As New List(Of RecurringEventInfo)

    Public Sub New(auth As AuthService, session As UserSession)
        _auth = auth
        _session = session
        InitializeUi()
    End Sub

    Private Sub InitializeUi()
        SuspendLayout()
        AutoScaleMode = AutoScaleMode.None
        Text = "周期通知"
        Font = UiTheme.BaseFont
        BackColor = Color.White
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(800, 500)
        Icon = UiTheme.LoadAppIcon()

        Dim header As New Panel() With {.Dock = DockStyle.Top, .Height = 64, .BackColor = Color.FromArgb(245, 248, 253)}
        header.Controls.Add(New Label() With {.Text = "个人周期通知", .Font = UiTheme.TitleFont, .ForeColor = UiTheme.TextPrimary, .AutoSize = True, .Location = New Point(20, 10)})
        header.Controls.Add(New Label() With {.Text = "每天 / 每星期 / 每月 / 每年，一个事件即可，不必建多个任务提醒", .Font = UiTheme.SmallFont, .ForeColor = UiTheme.TextMuted, .AutoSize = True, .Location = New Point(22, 40)})

        Dim actionPanel As New FlowLayoutPanel() With {.Dock = DockStyle.Top, .Height = 44, .Padding = New Padding(16, 6, 16, 4)}
        AddButton(actionPanel, "新增周期通知", AddressOf AddClicked, True)
        AddButton(actionPanel, "删除", AddressOf DeleteClicked)
        AddButton(actionPanel, "刷新", AddressOf RefreshClicked)

        ' Columns are not generated automatically, so only those added by AddColumn appear.
        ' Single, full-row selection makes CurrentRow name exactly one item for DeleteClicked.
        _grid = New DataGridView() With {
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
            .RowTemplate = New DataGridViewRow() With {.Height = 30}
        }
        ' Each column binds by DataPropertyName to a RecurringEventInfo property. Only the title
        ' column fills the leftover width.
        AddColumn("ID", "Id", 55)
        AddColumn("标题", "Title", 250, True)
        AddColumn("周期", "ScheduleText", 150)
        AddColumn("下次通知", "NextText", 150)
        AddColumn("内容", "Content", 240)

        _status = New Label() With {.Dock = DockStyle.Bottom, .Height = 34, .Padding = New Padding(20, 0, 20, 0), .TextAlign = ContentAlignment.MiddleLeft, .ForeColor = UiTheme.TextMuted, .Text = "加载中…"}

        ' Right-to-left flow places the close button at the panel's right edge.
        Dim buttonPanel As New FlowLayoutPanel() With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 52, .Padding = New Padding(16, 8, 16, 8)}
        Dim closeButton As New Button() With {
            .Text = "关闭", .Width = 88, .Height = 34, .FlatStyle = FlatStyle.System,
            .DialogResult = DialogResult.Cancel
        }
        ' DialogResult alone closes the form only when it is shown modally, so Close is also
        ' called here for a modeless show. CancelButton below lets Esc reach the same button.
        AddHandler closeButton.Click, Sub() Close()
        buttonPanel.Controls.Add(closeButton)

        ' Docked controls are laid out in reverse order of adding. So the header takes the top
        ' edge first with the action panel below it, the button panel and status take the bottom,
        ' and the grid, added first, fills what is left.
        Controls.Add(_grid)
        Controls.Add(_status)
        Controls.Add(buttonPanel)
        Controls.Add(actionPanel)
        Controls.Add(header)
        CancelButton = closeButton
        ' Loading waits for Shown, so the form is already visible with its loading text while the
        ' fetch runs.
        AddHandler Shown, AddressOf FormShown
        ResumeLayout(True)
    End Sub

    Private Sub AddColumn(title As String, prop As String, width As Integer, Optional fill As Boolean = False)
        _grid.Columns.Add(New DataGridViewTextBoxColumn() With {
            .HeaderText = title,
            .DataPropertyName = prop,
            .Width = width,
            .AutoSizeMode = If(fill, DataGridViewAutoSizeColumnMode.Fill, DataGridViewAutoSizeColumnMode.None)
        })
    End Sub

    ''' <summary>
    ''' FlatStyle.System draws with the OS and ignores BackColor. The primary button therefore
    ''' switches to Flat so its accent colour shows.
    ''' </summary>
    Private Shared Sub AddButton(panel As FlowLayoutPanel, text As String, handler As EventHandler, Optional primary As Boolean = False)
        Dim button As New Button() With {
            .Text = text, .AutoSize = True, .Height = 32, .Margin = New Padding(0, 0, 8, 0),
            .FlatStyle = FlatStyle.System, .Padding = New Padding(8, 0, 8, 0)
        }
        If primary Then
            button.BackColor = UiTheme.Accent
            button.ForeColor = Color.White
            button.FlatStyle = FlatStyle.Flat
            button.FlatAppearance.BorderSize = 0
        End If
        AddHandler button.Click, handler
        panel.Controls.Add(button)
    End Sub

    ''' <summary>
    ''' If the fetch throws, _items is not reassigned, so the grid keeps its old rows and only the
    ''' status text reports the error.
    ''' </summary>
    Private Async Function RefreshListAsync() As Task
        Try
            _items = Await _auth.ListRecurringEventsAsync(_session.UserId)
            ' Clearing the source first forces the grid to rebuild its rows, because a List does
            ' not signal changes to a grid it is already bound to.
            _grid.DataSource = Nothing
            _grid.DataSource = _items
            _status.Text = $"共 {_items.Count} 个周期通知"
        Catch ex As Exception
            _status.Text = "加载失败：" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Each prompt is modal and disposed by its Using block. Cancelling any prompt or entering
    ''' invalid text returns at once, and nothing is saved. PromptForm.LastValue is shared, so it is
    ''' read right after each dialog, before the next one opens.
    ''' </summary>
    Private Async Sub AddClicked(sender As Object, e As EventArgs)
        Dim title As String
        Dim content As String
        Dim frequency As String

        Using titleForm As New PromptForm("周期通知", "标题", False, False)
            If titleForm.ShowDialog(Me) <> DialogResult.OK Then Return
            title = PromptForm.LastValue

            Using contentForm As New PromptForm("周期通知", "通知内容", False, False)
                ' Only the content may be left empty; the title prompt does not allow that.
                contentForm.AllowEmpty = True
                If contentForm.ShowDialog(Me) <> DialogResult.OK Then Return
                content = PromptForm.LastValue

                Using frequencyForm As New PromptForm("周期通知", "周期：daily / weekly / monthly / yearly", False, False)
                    frequencyForm.SetValue("daily")
                    If frequencyForm.ShowDialog(Me) <> DialogResult.OK Then Return
                    ' Input is trimmed and lower-cased, so " Weekly " becomes "weekly" before the
                    ' check below.
                    frequency = PromptForm.LastValue.Trim().ToLowerInvariant()
                    If frequency <> "daily" AndAlso frequency <> "weekly" AndAlso frequency <> "monthly" AndAlso frequency <> "yearly" Then
                        MessageBox.Show(Me, "周期必须是 daily/weekly/monthly/yearly。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Return
                    End If

                    Using timeForm As New PromptForm("周期通知", "时间 HH:mm（24 小时制）", False, False)
                        timeForm.SetValue("09:00")
                        If timeForm.ShowDialog(Me) <> DialogResult.OK Then Return
                        Dim tod As TimeSpan
                        ' TryParse also accepts day and sign forms. For example, "1.02:00" parses
                        ' as 26 hours and fails the one-day bound, and "-01:00" fails the zero
                        ' bound. Only a time of day from 00:00 up to just under 24:00 passes.
                        If Not TimeSpan.TryParse(PromptForm.LastValue.Trim(), tod) OrElse tod < TimeSpan.Zero OrElse tod >= TimeSpan.FromDays(1) Then
                            MessageBox.Show(Me, "时间格式不正确。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                            Return
                        End If

                        ' Weekday, DayOfMonth and MonthOfYear default to 1, so fields the chosen
                        ' frequency does not use still hold in-range values. A daily event needs
                        ' no further prompts.
                        Dim item As New RecurringEventInfo() With {
                            .UserId = _session.UserId, .Title = title, .Content = content,
                            .Frequency = frequency, .TimeOfDay = tod, .Weekday = 1, .DayOfMonth = 1, .MonthOfYear = 1
                        }

                        ' This numbering runs 1 = Monday to 7 = Sunday, unlike .NET's DayOfWeek,
                        ' where Sunday is 0.
                        If frequency = "weekly" Then
                            Using wf As New PromptForm("周期通知", "星期几（1=周一 ... 7=周日）", False, False)
                                wf.SetValue("1")
                                If wf.ShowDialog(Me) <> DialogResult.OK Then Return
                                Dim wd As Integer
                                If Not Integer.TryParse(PromptForm.LastValue, wd) OrElse wd < 1 OrElse wd > 7 Then
                                    MessageBox.Show(Me, "星期几必须是 1 到 7。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                    Return
                                End If
                                item.Weekday = wd
                            End Using
                        ElseIf frequency = "monthly" OrElse frequency = "yearly" Then
                            ' Monthly and yearly events both ask for a day. Yearly ones then also
                            ' ask for a month. The day is checked only against 1 to 31, not
                            ' against the length of the month chosen.
                            Using df As New PromptForm("周期通知", "每月几号（1-31）", False, False)
                                df.SetValue("1")
                                If df.ShowDialog(Me) <> DialogResult.OK Then Return
                                Dim dom As Integer
                                If Not Integer.TryParse(PromptForm.LastValue, dom) OrElse dom < 1 OrElse dom > 31 Then
                                    MessageBox.Show(Me, "每月几号必须是 1 到 31。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                    Return
                                End If
                                item.DayOfMonth = dom
                            End Using
                            If frequency = "yearly" Then
                                Using mf As New PromptForm("周期通知", "几月（1-12）", False, False)
                                    mf.SetValue("1")
                                    If mf.ShowDialog(Me) <> DialogResult.OK Then Return
                                    Dim moy As Integer
                                    If Not Integer.TryParse(PromptForm.LastValue, moy) OrElse moy < 1 OrElse moy > 12 Then
                                        MessageBox.Show(Me, "月份必须是 1 到 12。", "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                        Return
                                    End If
                                    item.MonthOfYear = moy
                                End Using
                            End If
                        End If

                        ' The save and the reload that follows share one handler, so a failure in
                        ' either shows the same save-failed message.
                        Try
                            Await _auth.SaveRecurringEventAsync(item)
                            Await RefreshListAsync()
                        Catch ex As Exception
                            MessageBox.Show(Me, "保存失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        End Try
                    End Using
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Acts on the item bound to the grid's current row. It does nothing if there is no row or the
    ''' item is not a RecurringEventInfo. The user must answer Yes before anything is deleted.
    ''' </summary>
    Private Async Sub DeleteClicked(sender As Object, e As EventArgs)
        If _grid.CurrentRow Is Nothing Then Return
        Dim item = TryCast(_grid.CurrentRow.DataBoundItem, RecurringEventInfo)
        If item Is Nothing Then Return
        If MessageBox.Show(Me, $"确定删除「{item.Title}」吗？", "TxnFlow", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        Try
            ' The delete sends both the session's user id and the item's id.
            Await _auth.DeleteRecurringEventAsync(_session.UserId, item.Id)
            Await RefreshListAsync()
        Catch ex As Exception
            MessageBox.Show(Me, "删除失败：" & ex.Message, "TxnFlow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Just reloads the list. Errors are already caught inside RefreshListAsync, so this Async Sub
    ''' does not throw.
    ''' </summary>
    Private Async Sub RefreshClicked(sender As Object, e As EventArgs)
        Await RefreshListAsync()
    End Sub

    Private Async Sub FormShown(sender As Object, e As EventArgs)
        Await RefreshListAsync()
    End Sub
End Class
