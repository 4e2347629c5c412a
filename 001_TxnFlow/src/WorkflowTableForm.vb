' Shows one workflow instance's table rows in a read-only grid and lets the user add a row,
' approve or reject the selected row, print the rows through a preview, or reload. RefreshAsync is
' the hub. It loads the current step, parses the table template, narrows the columns to those the
' step names, rebuilds the grid's DataTable and applies the template's fonts and heights. It also
' fills the subtitle and footer through FormatInfo. The add, review and print handlers all read
' the _step, _template, _columns and _rows it stores. The first refresh runs when the form is
' shown; until then _step is Nothing, so adding and reviewing are refused.
Imports System.Drawing.Printing

Public Class WorkflowTableForm
    Inherits DpiForm

    Private ReadOnly _repo As WorkflowRepository
    Private ReadOnly _instance As WorkflowInstanceInfo
    Private _grid As DataGridView
    ''' <summary>
    ''' Column names in display order, rebuilt by each refresh; print and the new-row dialog use the
    ''' same list, so they always match the grid.
    ''' </summary>
    Private _columns As New List(Of String)
    ''' <summary>
    ''' Rows from the last refresh; printing filters or prints this list as it stands and does not
    ''' fetch again.
    ''' </summary>
    Private _rows As New List(Of WorkflowTableRowInfo)
    ''' <summary>
    ''' Current step of the instance; its permission flags gate adding and reviewing, and its
    ''' AffectedVariables select both the visible columns and which placeholders FormatInfo fills.
    ''' </summary>
    Private _step As WorkflowStepInfo
    ''' <summary>
    ''' Parsed template; it stays Nothing until the first refresh completes.
    ''' </summary>
    Private _template As TableTemplateInfo
    Private _infoLabel As Label
    Private _subtitleLabel As Label
    Private _footerLabel As Label
    Private _titleLabel As Label
    Private ReadOnly _session As UserSession

    ''' <summary>
    ''' Fills the operator, time and date placeholders in source for one area (the subtitle and
    ''' footer areas are passed in). When the step names placeholders for this area, only those
    ''' placeholders, or only their numbered occurrences, are replaced; an empty or whitespace
    ''' source gives "".
    ''' </summary>
    Private Function FormatInfo(source As String, area As String) As String
        If String.IsNullOrWhiteSpace(source) Then
            Return ""
        End If
        Dim operatorName As String = If(_session Is Nothing, "", _session.DisplayName)
        Dim names As New Dictionary(Of String, String) From {
            {"{操作人}", operatorName},
            {"{当前时间}", DateTime.Now.ToString("yyyy-MM-dd HH:mm")},
            {"{当前日期}", DateTime.Now.ToString("yyyy-MM-dd")}
        }
        Dim result As String = source
        For Each item In names
            Dim baseName = item.Key
            ' The selector name is the area, a colon and the placeholder name with its braces
            ' stripped and some words swapped, so "{当前时间}" in area "表前" becomes "表前:时间" and
            ' "{操作人}" becomes "表前:操作员".
            Dim prefix = area & ":" & baseName.Replace("{", "").Replace("}", "").Replace("当前", "").Replace("操作人", "操作员")
            Dim used As New HashSet(Of Integer)
            ' Without a step, or with a step that lists no variables, every occurrence is filled.
            Dim replaceAll As Boolean = _step Is Nothing OrElse _step.AffectedVariables.Count = 0
            If Not replaceAll Then
                ' The step may name the subtitle placeholders under the "表外:" area instead, so
                ' both spellings are accepted; for other areas the two prefixes are identical.
                Dim altPrefix = prefix.Replace("表前:", "表外:")
                For Each affected In _step.AffectedVariables
                    If affected = prefix OrElse affected = altPrefix Then
                        replaceAll = True
                    End If
                    Dim occurrence As Integer
                    ' A selector such as "表前:日期#2" records occurrence 2, so only the second date
                    ' placeholder is filled; a bare selector without "#" fills all of them.
                    If affected.StartsWith(prefix & "#") AndAlso Integer.TryParse(affected.Substring(prefix.Length + 1), occurrence) Then used.Add(occurrence)
                    Dim altOccurrence As Integer
                    If affected.StartsWith(altPrefix & "#") AndAlso Integer.TryParse(affected.Substring(altPrefix.Length + 1), altOccurrence) Then used.Add(altOccurrence)
                Next
            End If
            ' If the step lists variables but none of them refer to this placeholder, it is filled
            ' everywhere rather than left raw.
            If Not replaceAll AndAlso used.Count = 0 Then
                replaceAll = True
            End If
            ' Splitting on the placeholder makes part i follow occurrence i. For "A{当前日期}B{当前日期}"
            ' with used = {2}, the parts are "A", "B" and "", so the first placeholder is kept and
            ' the second is replaced by the date.
            Dim parts = result.Split(New String() {baseName}, StringSplitOptions.None)
            If parts.Length > 1 Then
                Dim replaced = parts(0)
                For i As Integer = 1 To parts.Length - 1
                    replaced &= If(replaceAll OrElse used.Contains(i), item.Value, baseName)
                    replaced &= parts(i)
                Next
                result = replaced
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Builds the layout only; no data is loaded until the Shown handler runs the first refresh.
    ''' </summary>
    Public Sub New(repo As WorkflowRepository, instance As WorkflowInstanceInfo, Optional session As UserSession = Nothing)
        _repo = repo
        _instance = instance
        _session = session
        Text = "流程表格 - " & instance.Title
        Font = UiTheme.BaseFont
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(900, 560)
        BackColor = Color.White
        Icon = UiTheme.LoadAppIcon()

        ' The grid is display-only; rows change through the buttons and the repository, never by
        ' editing cells.
        _grid = New DataGridView() With {
            .Dock = DockStyle.Fill,
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False,
            .RowHeadersVisible = False,
            .BackgroundColor = Color.White
        }

        _titleLabel = New Label() With {
            .Text = instance.Title,
            .Dock = DockStyle.Top,
            .Height = 36,
            .Font = New Font("Microsoft YaHei UI", 14, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleCenter
        }
        _subtitleLabel = New Label() With {
            .Dock = DockStyle.Top,
            .Height = 24,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Padding = New Padding(12, 0, 0, 0),
            .ForeColor = UiTheme.TextMuted
        }
        _footerLabel = New Label() With {
            .Dock = DockStyle.Bottom,
            .Height = 30,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Padding = New Padding(12, 0, 0, 0),
            .ForeColor = UiTheme.TextMuted
        }
        Controls.Add(_subtitleLabel)
        Controls.Add(_titleLabel)
        Controls.Add(_footerLabel)
        ' The footer label is never shown as a control; its text is drawn under the last grid row
        ' by the RowPostPaint handler.
        _footerLabel.Visible = False
        AddHandler _grid.RowPostPaint, Sub(s, ev)
                                           ' The footer text is set only after _template is
                                           ' loaded, so an empty text also keeps this handler from
                                           ' reading a missing template.
                                           If _footerLabel Is Nothing OrElse String.IsNullOrWhiteSpace(_footerLabel.Text) OrElse ev.RowIndex <> _grid.Rows.Count - 1 Then
                                               Return
                                           End If
                                           ' The font size is clamped to at least 6 so a zero or
                                           ' negative template size cannot produce an invalid
                                           ' font.
                                           Using footerFont As New Font(_grid.Font.FontFamily, Math.Max(6, _template.FooterFontSize), FontStyle.Regular)
                                               ev.Graphics.DrawString(_footerLabel.Text, footerFont, Brushes.Black, ev.RowBounds.Left + 8, ev.RowBounds.Bottom + 8)
                                           End Using
                                       End Sub
        Controls.Add(_grid)
        ' Docking runs from the last control to the first: the title is docked before the
        ' subtitle below it, and the grid, put first, fills what the labels and buttons leave.
        _grid.BringToFront()

        ' Docked to the bottom and added after the footer label, so the buttons sit below the
        ' grid.
        Dim actions As New FlowLayoutPanel() With {.Dock = DockStyle.Bottom, .Height = 52, .Padding = New Padding(12, 8, 12, 0), .WrapContents = False}
        AddButton(actions, "新建表格行", AddressOf AddRowClicked)
        AddButton(actions, "通过选中行", AddressOf ApproveClicked)
        AddButton(actions, "驳回选中行", AddressOf RejectClicked)
        AddButton(actions, "打印表格", AddressOf PrintClicked)
        AddButton(actions, "刷新", AddressOf RefreshClicked)
        _infoLabel = New Label() With {.AutoSize = True, .ForeColor = UiTheme.TextMuted, .Margin = New Padding(18, 10, 0, 0)}
        actions.Controls.Add(_infoLabel)
        Controls.Add(actions)
        ' Loading on Shown rather than in the constructor lets the form appear first, and the
        ' refresh can show its error box over it.
        AddHandler Shown, Async Sub(s, e)
                              Await RefreshAsync()
                          End Sub
    End Sub

    ''' <summary>
    ''' Wires one handler per button; all the handlers are Async Sub methods, so each catches its
    ''' own errors.
    ''' </summary>
    Private Sub AddButton(container As Control, caption As String, handler As EventHandler)
        Dim b As New Button() With {.Text = caption, .AutoSize = True}
        AddHandler b.Click, handler
        container.Controls.Add(b)
    End Sub

    Private Async Sub PrintClicked(sender As Object, e As EventArgs)
        Try
            ' Permission is checked against the server on every print rather than cached with the
            ' step.
            If Not Await _repo.GetPrintPermissionAsync(_instance.Id) Then
                MessageBox.Show(Me, "当前账号没有打印权限。", "流程表格", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            Using choiceForm As New PrintChoiceForm()
                If choiceForm.ShowDialog(Me) <> DialogResult.OK Then
                    Return
                End If
                ' With the approved-only choice, rows are filtered by the raw status "approved";
                ' otherwise the loaded list is printed as is.
                Dim rows = If(choiceForm.OnlyApproved, _rows.Where(Function(x) x.Status = "approved").ToList(), _rows)
                PrintRows(rows)
            End Using
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "流程表格", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Lays out the rows across as many pages as needed and shows them in a print preview; the user
    ''' prints from the preview dialog.
    ''' </summary>
    Private Sub PrintRows(rows As List(Of WorkflowTableRowInfo))
        Using pages As New PrintDocument()
            Dim startRow As Integer = 0
            ' startRow lives outside the handler so each PrintPage call resumes where the
            ' previous page stopped; every page repeats the title, subtitle and column header.
            ' Each run (the preview, then the printout from it) starts again at the first row.
            AddHandler pages.BeginPrint, Sub(s, e) startRow = 0
            AddHandler pages.PrintPage, Sub(s, e)
                                            Dim g = e.Graphics
                                            Dim y As Integer = e.MarginBounds.Top
                                            ' Body text uses the template font size and the title
                                            ' its name font size, each clamped to at least 6.
                                            Using printFont As New Font("Microsoft YaHei UI", Math.Max(6, _template.FontSize)), boldFont As New Font(printFont.FontFamily, Math.Max(6, _template.NameFontSize), FontStyle.Bold)
                                                g.DrawString(_titleLabel.Text, boldFont, Brushes.Black, e.MarginBounds.Left, y)
                                                y += 34
                                                ' The subtitle is printed only when the template
                                                ' enables it and the filled text is not blank, and
                                                ' it takes 24 units like the other lines.
                                                If _template.ShowSubtitle AndAlso Not String.IsNullOrWhiteSpace(FormatInfo(_template.Subtitle, "表前")) Then
                                                    Using subtitleFont As New Font(printFont.FontFamily, Math.Max(6, _template.SubtitleFontSize))
                                                        g.DrawString(FormatInfo(_template.Subtitle, "表前"), subtitleFont, Brushes.Black, e.MarginBounds.Left, y)
                                                    End Using
                                                    y += 24
                                                End If
                                                ' Print widths are the widths of the template
                                                ' columns of the same name scaled to fill the margin
                                                ' width, with 120 for columns not in the template.
                                                ' Template widths 100 and 300 plus one extra column
                                                ' give a total of 520; on a 650 margin width they
                                                ' become 125, 375 and 150.
                                                Dim total As Double = 0
                                                For Each column In _columns
                                                    total += If(_template.Columns.FirstOrDefault(Function(c) c.Name = column)?.Width, 120)
                                                Next
                                                Dim widths As New List(Of Double)
                                                For Each column In _columns
                                                    Dim columnWidth = If(_template.Columns.FirstOrDefault(Function(c) c.Name = column)?.Width, 120)
                                                    widths.Add(e.MarginBounds.Width * columnWidth / Math.Max(1, total))
                                                Next
                                                Dim x As Double = e.MarginBounds.Left
                                                For i = 0 To _columns.Count - 1
                                                    g.DrawString(_columns(i), printFont, Brushes.Black, CSng(x), y)
                                                    x += widths(i)
                                                Next
                                                ' The status column is drawn after the last template
                                                ' column, in the space that remains, and takes no
                                                ' part in the width scaling.
                                                g.DrawString("状态", printFont, Brushes.Black, CSng(x), y)
                                                y += 24
                                                ' Each page starts at the row where the previous
                                                ' page stopped.
                                                For index = startRow To rows.Count - 1
                                                    Dim row = rows(index)
                                                    x = e.MarginBounds.Left
                                                    For i = 0 To _columns.Count - 1
                                                        ' A row that has no value for a column prints blank.
                                                        Dim value = If(row.Data.ContainsKey(_columns(i)), row.Data(_columns(i)), "")
                                                        g.DrawString(value, printFont, Brushes.Black, CSng(x), y)
                                                        x += widths(i)
                                                    Next
                                                    g.DrawString(row.StatusText, printFont, Brushes.Black, CSng(x), y)
                                                    y += 24
                                                    ' The page ends once less than one 24-unit line
                                                    ' remains, and the next page starts with the
                                                    ' following row, if there is one.
                                                    If y > e.MarginBounds.Bottom - 24 AndAlso index < rows.Count - 1 Then
                                                        startRow = index + 1
                                                        e.HasMorePages = True
                                                        Return
                                                    End If
                                                Next
                                                ' Reaching this point means every row fit, so
                                                ' HasMorePages stays False and printing ends.
                                                startRow = rows.Count
                                            End Using
                                        End Sub
            ' The preview dialog drives the PrintDocument; the document is disposed once the
            ' dialog closes.
            Using preview As New PrintPreviewDialog()
                preview.Document = pages
                preview.Width = 1000
                preview.Height = 700
                preview.ShowDialog(Me)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Reloads everything from the repository and rebuilds the grid. Any failure is shown in a
    ''' message box, and the fields already assigned keep their new values.
    ''' </summary>
    Private Async Function RefreshAsync() As Task
        Try
            _step = Await _repo.GetCurrentStepInfoAsync(_instance.Id)
            Dim columnsText = Await _repo.GetTableColumnsAsync(_instance.Id)
            _template = TableTemplateInfo.Parse(columnsText)
            ' Duplicate template column names are collapsed, because each row stores one value per
            ' name.
            _columns = _template.ColumnNames().Distinct().ToList()
            If _step IsNot Nothing AndAlso _step.AffectedVariables.Count > 0 Then
                ' Variables with an area prefix are placeholder selectors for FormatInfo; the rest
                ' select table columns.
                Dim templateColumns = _step.AffectedVariables.Where(Function(v) Not v.StartsWith("表前:") AndAlso Not v.StartsWith("表外:") AndAlso Not v.StartsWith("表底:")).ToList()
                If templateColumns.Count > 0 Then
                    Dim displayColumns As New List(Of String)
                    Dim counters As New Dictionary(Of String, Integer)
                    For Each column In _template.Columns
                        Dim currentIndex As Integer = 1
                        ' Repeated template column names are numbered by occurrence, so for
                        ' columns A, B, A the selector "A#2" matches the second A and "A" matches
                        ' every A. A row holds one value per name, so each name is shown once.
                        If counters.ContainsKey(column.Name) Then currentIndex = counters(column.Name) + 1
                        counters(column.Name) = currentIndex
                        ' Column order follows the template, not the step's list, and each name is
                        ' added once even if several of its occurrences are selected.
                        If Not displayColumns.Contains(column.Name) AndAlso (templateColumns.Contains(column.Name) OrElse templateColumns.Contains(column.Name & "#" & currentIndex)) Then
                            displayColumns.Add(column.Name)
                        End If
                    Next
                    ' If the step selects no template column, the list stays empty and falls back
                    ' to the default columns below.
                    _columns = displayColumns
                End If
            End If
            ' Used when the template has no columns or the step's selection matched none.
            If _columns.Count = 0 Then _columns.AddRange(New String() {"项目", "内容", "数量", "备注"})
            _rows = Await _repo.GetTableRowsAsync(_instance.Id)
            ' The hidden Id column carries each row's key for review; the status and creator
            ' columns always come after the template columns.
            Dim dt As New DataTable()
            dt.Columns.Add("Id", GetType(Long))
            For Each column In _columns
                dt.Columns.Add(column, GetType(String))
            Next
            dt.Columns.Add("状态", GetType(String))
            dt.Columns.Add("创建人", GetType(String))
            For Each row In _rows
                Dim values As New List(Of Object) From {row.Id}
                For Each column In _columns
                    values.Add(If(row.Data.ContainsKey(column), row.Data(column), ""))
                Next
                values.Add(row.StatusText)
                values.Add(row.CreatedByName)
                dt.Rows.Add(values.ToArray())
            Next
            _grid.DataSource = dt
            ' The Id column is kept in the table but hidden, so ReviewAsync can read it from the
            ' current row.
            If _grid.Columns.Contains("Id") Then _grid.Columns("Id").Visible = False
            ' Grid widths are taken from the template column of the same name, with a minimum of
            ' 40; columns not in the template keep the grid's width.
            For Each column In _columns
                Dim templateColumn = _template.Columns.FirstOrDefault(Function(c) c.Name = column)
                If templateColumn IsNot Nothing AndAlso _grid.Columns.Contains(column) Then _grid.Columns(column).Width = Math.Max(40, templateColumn.Width)
            Next
            ' Prefers the template name over the instance title and appends the organization name
            ' in full-width parentheses when present.
            Dim displayTitle = If(String.IsNullOrWhiteSpace(_template.Name), _instance.Title, _template.Name)
            If Not String.IsNullOrWhiteSpace(_template.OrgName) Then displayTitle &= "（" & _template.OrgName & "）"
            _titleLabel.Text = displayTitle
            _titleLabel.Font = New Font("Microsoft YaHei UI", Math.Max(6, _template.NameFontSize), FontStyle.Bold)
            _subtitleLabel.Font = New Font(_grid.Font.FontFamily, Math.Max(6, _template.SubtitleFontSize))
            _footerLabel.Font = New Font(_grid.Font.FontFamily, Math.Max(6, _template.FooterFontSize))
            _infoLabel.Text = "模板：" & _template.Name & "　列数：" & _columns.Count & "　行高：" & _template.RowHeight & "px"
            _subtitleLabel.Visible = _template.ShowSubtitle
            ' A zero height keeps the hidden subtitle from taking space in the docked layout.
            _subtitleLabel.Height = If(_template.ShowSubtitle, 24, 0)
            _subtitleLabel.Text = If(_template.ShowSubtitle, FormatInfo(_template.Subtitle, "表前"), "")
            _footerLabel.Text = FormatInfo(_template.Footer, "表底")
            ' Setting the grid font may resize rows, so the row heights are applied afterwards,
            ' both for new rows through RowTemplate and for rows already bound.
            _grid.Font = New Font(_grid.Font.FontFamily, Math.Max(6, _template.FontSize))
            _grid.RowTemplate.Height = _template.RowHeight
            For Each row As DataGridViewRow In _grid.Rows
                row.Height = _template.RowHeight
            Next
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "流程表格", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Function

    Private Async Sub AddRowClicked(sender As Object, e As EventArgs)
        ' Refused until a refresh has loaded a step that allows creating table rows.
        If _step Is Nothing OrElse Not _step.CanCreateTable Then
            MessageBox.Show(Me, "当前步骤没有新建表格权限。", "流程表格", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' The row dialog is built from the current columns, so its fields match what the grid
        ' shows.
        Using rowForm As New WorkflowRowForm(_columns)
            If rowForm.ShowDialog(Me) = DialogResult.OK Then
                Try
                    ' After a successful add, the whole table is reloaded rather than the new row
                    ' being inserted locally.
                    Await _repo.AddTableRowAsync(_instance.Id, rowForm.Data)
                    Await RefreshAsync()
                Catch ex As Exception
                    MessageBox.Show(Me, ex.Message, "流程表格", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End Try
            End If
        End Using
    End Sub

    Private Async Sub ApproveClicked(sender As Object, e As EventArgs)
        Await ReviewAsync(True)
    End Sub

    Private Async Sub RejectClicked(sender As Object, e As EventArgs)
        Await ReviewAsync(False)
    End Sub

    ''' <summary>
    ''' Approves when approve is True and rejects otherwise; both use the same permission check and
    ''' repository call.
    ''' </summary>
    Private Async Function ReviewAsync(approve As Boolean) As Task
        If _step Is Nothing OrElse Not _step.CanReviewTable Then
            MessageBox.Show(Me, "当前步骤没有审核表格权限。", "流程表格", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' With no current row, the click does nothing and no message is shown.
        If _grid.CurrentRow Is Nothing Then Return
        ' The key comes from the hidden Id column of the selected row.
        Dim rowId = Convert.ToInt64(_grid.CurrentRow.Cells("Id").Value)
        Try
            ' A reload follows so the status column shows the review result.
            Await _repo.ReviewTableRowAsync(_instance.Id, rowId, approve)
            Await RefreshAsync()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "流程表格", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Function

    ''' <summary>
    ''' Reloads the step, template and rows, so permission or template changes made elsewhere
    ''' appear.
    ''' </summary>
    Private Async Sub RefreshClicked(sender As Object, e As EventArgs)
        Await RefreshAsync()
    End Sub
End Class
