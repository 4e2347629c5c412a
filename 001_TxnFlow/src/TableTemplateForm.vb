''' <summary>
''' A dialog for editing a table template: it loads a parsed template into a column grid, numeric
''' size controls, subtitle and footer boxes and a checkbox, and redraws an A4-shaped preview
''' whenever any of them changes. PreviewPaint and the save handler each rebuild a fresh
''' TableTemplateInfo from the controls using the same rules: blank column names are skipped, bad
''' widths become 120, and widths are floored at 40. Only after a successful save does TemplateJson
''' hold the serialized template and DialogResult become OK, so a caller should read TemplateJson
''' only after an OK result.
''' </summary>
Public Class TableTemplateForm : Inherits DpiForm

    Private _grid As DataGridView
    Private _preview As Panel
    Private _rowHeight As NumericUpDown
    Private _headerHeight As NumericUpDown
    Private _fontSize As NumericUpDown
    Private _nameFont As NumericUpDown
    Private _subtitleFont As NumericUpDown
    Private _footerFont As NumericUpDown
    ''' <summary>
    ''' Seeds the controls' initial values only; the preview and the save both read the controls,
    ''' not this object.
    ''' </summary>
    Private _template As TableTemplateInfo
    Private _nameBox As TextBox
    Private _subtitleBox As TextBox
    Private _footerBox As TextBox
    Private _showSubtitle As CheckBox
    Private _infoLabel As Label
    ''' <summary>
    ''' Hidden from designer serialization so the designer never writes this runtime value into
    ''' generated code; it stays empty unless the save handler succeeds.
    ''' </summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property TemplateJson As String = ""

    ''' <summary>
    ''' Parses raw once, then builds the two-panel layout: the editors on the left, and the name box
    ''' with the preview on the right.
    ''' </summary>
    Public Sub New(raw As String, Optional tableName As String = "", Optional orgName As String = "")
        _template = TableTemplateInfo.Parse(raw)
        ' 若模板文件里没存表名（如仅靠文件夹名），用传入的表名兜底
        If Not String.IsNullOrWhiteSpace(tableName) AndAlso String.IsNullOrWhiteSpace(_template.Name) Then
            _template.Name = tableName
        End If
        ' Unlike tableName, a non-blank orgName always replaces whatever the template stored.
        If Not String.IsNullOrWhiteSpace(orgName) Then _template.OrgName = orgName
        Text = "表格模板设计" : Font = UiTheme.BaseFont
        StartPosition = FormStartPosition.CenterParent : ClientSize = New Size(900, 820)
        BackColor = Color.White : Icon = UiTheme.LoadAppIcon()

        Dim leftPanel As New Panel() With {.Location = New Point(16, 16), .Size = New Size(420, 760), .BorderStyle = BorderStyle.FixedSingle}
        Controls.Add(leftPanel)
        leftPanel.Controls.Add(New Label() With {.Text = "列名 / 列宽(px)", .AutoSize = True, .Location = New Point(10, 8)})

        _grid = New DataGridView() With {.Location = New Point(10, 30), .Size = New Size(398, 380),
                                         .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        _grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "colName", .HeaderText = "列名"})
        _grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "colWidth", .HeaderText = "列宽"})
        leftPanel.Controls.Add(_grid)
        For Each c In _template.Columns
            ' Rows keep the template's column order, and grid order is the column order that gets
            ' saved.
            _grid.Rows.Add(c.Name, c.Width)
        Next

        Dim addBtn As New Button() With {.Text = "添加列", .Location = New Point(10, 420), .Width = 90}
        Dim delBtn As New Button() With {.Text = "删除列", .Location = New Point(110, 420), .Width = 90}
        Dim upBtn As New Button() With {.Text = "上移", .Location = New Point(210, 420), .Width = 80}
        Dim downBtn As New Button() With {.Text = "下移", .Location = New Point(300, 420), .Width = 80}
        leftPanel.Controls.Add(addBtn) : leftPanel.Controls.Add(delBtn) : leftPanel.Controls.Add(upBtn) : leftPanel.Controls.Add(downBtn)
        ' A new column defaults to width 120, which is also the fallback width used when a width
        ' cell does not parse.
        AddHandler addBtn.Click, Sub(s, e) _grid.Rows.Add("新列", 120)
        ' Does nothing when the grid has no current row; a removal raises RowsRemoved, which
        ' repaints the preview.
        AddHandler delBtn.Click, Sub(s, e) If _grid.CurrentRow IsNot Nothing Then _grid.Rows.Remove(_grid.CurrentRow)
        AddHandler upBtn.Click, Sub(s, e) MoveRow(-1)
        AddHandler downBtn.Click, Sub(s, e) MoveRow(1)

        leftPanel.Controls.Add(New Label() With {.Text = "行高", .AutoSize = True, .Location = New Point(10, 462)})
        ' NumericUpDown throws if Value is set outside Minimum–Maximum, so the template's
        ' RowHeight and HeaderHeight must lie in 16–200 or construction fails.
        _rowHeight = New NumericUpDown() With {.Location = New Point(70, 458), .Width = 70, .Minimum = 16, .Maximum = 200, .Value = _template.RowHeight}
        leftPanel.Controls.Add(_rowHeight)
        leftPanel.Controls.Add(New Label() With {.Text = "表头高", .AutoSize = True, .Location = New Point(170, 462)})
        _headerHeight = New NumericUpDown() With {.Location = New Point(240, 458), .Width = 70, .Minimum = 16, .Maximum = 200, .Value = _template.HeaderHeight}
        leftPanel.Controls.Add(_headerHeight)

        leftPanel.Controls.Add(New Label() With {.Text = "字号", .AutoSize = True, .Location = New Point(320, 462)})
        ' A FontSize of zero or below falls back to 10; any other value must still lie within
        ' 6–36, because setting Value outside the range throws.
        _fontSize = New NumericUpDown() With {.Location = New Point(356, 458), .Width = 52, .Minimum = 6, .Maximum = 36, .DecimalPlaces = 1, .Increment = 0.5D, .Value = CDec(If(_template.FontSize <= 0, 10, _template.FontSize))}
        leftPanel.Controls.Add(_fontSize)
        ' The handler is attached after Value is set, so it does not fire while _preview is still
        ' Nothing; it is created further down.
        AddHandler _fontSize.ValueChanged, Sub(s, e) _preview.Invalidate()

        leftPanel.Controls.Add(New Label() With {.Text = "表名字号", .AutoSize = True, .Location = New Point(10, 500)})
        ' The name font falls back to 14, while the other font sizes fall back to 10.
        _nameFont = New NumericUpDown() With {.Location = New Point(80, 496), .Width = 52, .Minimum = 6, .Maximum = 36, .DecimalPlaces = 1, .Increment = 0.5D, .Value = CDec(If(_template.NameFontSize <= 0, 14, _template.NameFontSize))}
        leftPanel.Controls.Add(_nameFont)
        leftPanel.Controls.Add(New Label() With {.Text = "表前字号", .AutoSize = True, .Location = New Point(150, 500)})
        _subtitleFont = New NumericUpDown() With {.Location = New Point(220, 496), .Width = 52, .Minimum = 6, .Maximum = 36, .DecimalPlaces = 1, .Increment = 0.5D, .Value = CDec(If(_template.SubtitleFontSize <= 0, 10, _template.SubtitleFontSize))}
        leftPanel.Controls.Add(_subtitleFont)
        leftPanel.Controls.Add(New Label() With {.Text = "表底字号", .AutoSize = True, .Location = New Point(290, 500)})
        _footerFont = New NumericUpDown() With {.Location = New Point(360, 496), .Width = 48, .Minimum = 6, .Maximum = 36, .DecimalPlaces = 1, .Increment = 0.5D, .Value = CDec(If(_template.FooterFontSize <= 0, 10, _template.FooterFontSize))}
        leftPanel.Controls.Add(_footerFont)
        AddHandler _nameFont.ValueChanged, Sub(s, e) _preview.Invalidate()
        AddHandler _subtitleFont.ValueChanged, Sub(s, e) _preview.Invalidate()
        AddHandler _footerFont.ValueChanged, Sub(s, e) _preview.Invalidate()

        leftPanel.Controls.Add(New Label() With {.Text = "表前信息（名称下方，如日期）", .AutoSize = True, .Location = New Point(10, 540)})
        _subtitleBox = New TextBox() With {.Location = New Point(10, 562), .Width = 398, .Height = 50, .Multiline = True, .Text = _template.Subtitle}
        leftPanel.Controls.Add(_subtitleBox)
        _showSubtitle = New CheckBox() With {.Text = "显示表前信息", .Checked = _template.ShowSubtitle, .AutoSize = True, .Location = New Point(10, 618)}
        leftPanel.Controls.Add(_showSubtitle)
        Dim insOrg As New Button() With {.Text = "操作人", .Location = New Point(130, 614), .Width = 70, .Height = 26}
        Dim insTime As New Button() With {.Text = "当前时间", .Location = New Point(204, 614), .Width = 76, .Height = 26}
        Dim insDate As New Button() With {.Text = "当前日期", .Location = New Point(284, 614), .Width = 76, .Height = 26}
        leftPanel.Controls.Add(insOrg) : leftPanel.Controls.Add(insTime) : leftPanel.Controls.Add(insDate)
        ' Appends a literal placeholder token at the end of the text; nothing here substitutes it,
        ' so the preview draws the braces as typed.
        AddHandler insOrg.Click, Sub(s, e) _subtitleBox.Text &= "{操作人}"
        AddHandler insTime.Click, Sub(s, e) _subtitleBox.Text &= "{当前时间}"
        AddHandler insDate.Click, Sub(s, e) _subtitleBox.Text &= "{当前日期}"

        leftPanel.Controls.Add(New Label() With {.Text = "底部模板（审批人/签字等）", .AutoSize = True, .Location = New Point(10, 650)})
        Dim insOrgF As New Button() With {.Text = "操作人", .Location = New Point(170, 646), .Width = 64, .Height = 24}
        Dim insTimeF As New Button() With {.Text = "当前时间", .Location = New Point(238, 646), .Width = 70, .Height = 24}
        Dim insDateF As New Button() With {.Text = "当前日期", .Location = New Point(312, 646), .Width = 70, .Height = 24}
        leftPanel.Controls.Add(insOrgF) : leftPanel.Controls.Add(insTimeF) : leftPanel.Controls.Add(insDateF)
        _footerBox = New TextBox() With {.Location = New Point(10, 672), .Width = 398, .Height = 50, .Multiline = True, .Text = _template.Footer}
        leftPanel.Controls.Add(_footerBox)
        AddHandler insOrgF.Click, Sub(s, e) _footerBox.Text &= "{操作人}"
        AddHandler insTimeF.Click, Sub(s, e) _footerBox.Text &= "{当前时间}"
        AddHandler insDateF.Click, Sub(s, e) _footerBox.Text &= "{当前日期}"

        Dim rightPanel As New Panel() With {.Location = New Point(450, 16), .Size = New Size(430, 760), .BorderStyle = BorderStyle.FixedSingle}
        Controls.Add(rightPanel)
        rightPanel.Controls.Add(New Label() With {.Text = "表格名称", .AutoSize = True, .Location = New Point(10, 8)})
        _nameBox = New TextBox() With {.Location = New Point(10, 28), .Width = 405, .Text = _template.Name}
        rightPanel.Controls.Add(_nameBox)

        _preview = New Panel() With {.Location = New Point(10, 60), .Size = New Size(405, 420),
                                     .BackColor = Color.White, .AutoScroll = True, .BorderStyle = BorderStyle.FixedSingle}
        rightPanel.Controls.Add(_preview)
        _infoLabel = New Label() With {.AutoSize = True, .Location = New Point(10, 488), .ForeColor = UiTheme.TextMuted}
        rightPanel.Controls.Add(_infoLabel)

        ' Every editor below only invalidates the preview, so PreviewPaint always rebuilds the
        ' whole picture from current control values rather than tracking deltas.
        AddHandler _preview.Paint, AddressOf PreviewPaint
        ' CellValueChanged fires once an edit is committed, so the preview catches up when the
        ' cell is left, not on each keystroke.
        AddHandler _grid.CellValueChanged, Sub(s, e) _preview.Invalidate()
        AddHandler _grid.RowsRemoved, Sub(s, e) _preview.Invalidate()
        AddHandler _grid.RowsAdded, Sub(s, e) _preview.Invalidate()
        AddHandler _rowHeight.ValueChanged, Sub(s, e) _preview.Invalidate()
        AddHandler _headerHeight.ValueChanged, Sub(s, e) _preview.Invalidate()
        AddHandler _nameBox.TextChanged, Sub(s, e) _preview.Invalidate()
        AddHandler _subtitleBox.TextChanged, Sub(s, e) _preview.Invalidate()
        AddHandler _footerBox.TextChanged, Sub(s, e) _preview.Invalidate()
        AddHandler _showSubtitle.CheckedChanged, Sub(s, e) _preview.Invalidate()

        Dim ok As New Button() With {.Text = "保存模板", .Location = New Point(680, 720), .Width = 100}
        Dim cancel As New Button() With {.Text = "取消", .DialogResult = DialogResult.Cancel, .Location = New Point(790, 720), .Width = 80}
        ' Brought to the front: added after the right panel, they would lie under it.
        Controls.Add(ok) : Controls.Add(cancel) : ok.BringToFront() : cancel.BringToFront()
        AcceptButton = ok : CancelButton = cancel

        ' Builds the saved template from the controls, not from _template, so it carries only the
        ' properties set here plus the columns.
        AddHandler ok.Click, Sub(s, e)
                                 Dim t As New TableTemplateInfo() With {
                                     .Name = _nameBox.Text.Trim(), .ShowSubtitle = _showSubtitle.Checked, .Subtitle = _subtitleBox.Text.Trim(), .Footer = _footerBox.Text.Trim(),
                                     .RowHeight = CInt(_rowHeight.Value), .HeaderHeight = CInt(_headerHeight.Value),
                                     .FontSize = CSng(_fontSize.Value), .NameFontSize = CSng(_nameFont.Value), .SubtitleFontSize = CSng(_subtitleFont.Value), .FooterFontSize = CSng(_footerFont.Value)}
                                 ' A blank name is saved as the same default title that the
                                 ' preview shows for an empty name.
                                 If t.Name.Length = 0 Then t.Name = "流程表格"
                                 For Each r As DataGridViewRow In _grid.Rows
                                     ' Convert.ToString turns an empty cell's Nothing into an
                                     ' empty string, so such rows are skipped instead of throwing.
                                     Dim columnName As String = Convert.ToString(r.Cells("colName").Value).Trim()
                                     If columnName.Length = 0 Then Continue For
                                     Dim w As Integer = 120
                                     ' TryParse sets w to 0 on failure, which is why it is reset
                                     ' to 120 here; for example "abc" gives 120, and "10" parses
                                     ' and is then raised to 40 by Math.Max.
                                     If Not Integer.TryParse(Convert.ToString(r.Cells("colWidth").Value), w) Then w = 120
                                     t.Columns.Add(New TableTemplateColumn() With {.Name = columnName, .Width = Math.Max(40, w)})
                                 Next
                                 ' Returns without setting DialogResult, so the dialog stays open
                                 ' and TemplateJson is left unchanged.
                                 If t.Columns.Count = 0 Then MessageBox.Show(Me, "至少保留一列。", "模板", MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
                                 TemplateJson = t.ToJson()
                                 ' Assigning DialogResult on a modal form closes it, with OK as
                                 ' the result.
                                 DialogResult = DialogResult.OK
                             End Sub
    End Sub

    ''' <summary>
    ''' Moves the current row by delta by removing it and reinserting its first two cell values at
    ''' the target index. Only the name and width cells are copied.
    ''' </summary>
    Private Sub MoveRow(delta As Integer)
        If _grid.CurrentRow Is Nothing Then Return
        Dim i As Integer = _grid.CurrentRow.Index
        Dim j As Integer = i + delta
        ' Moving the top row up or the bottom row down is a no-op.
        If j < 0 OrElse j >= _grid.Rows.Count Then Return
        Dim nameValue As Object = _grid.Rows(i).Cells(0).Value, widthValue As Object = _grid.Rows(i).Cells(1).Value
        ' Inserting at j after the removal gives the right place in both directions: with rows
        ' A,B,C and i=1, j=2, removing B leaves A,C, and inserting at 2 gives A,C,B.
        _grid.Rows.RemoveAt(i) : _grid.Rows.Insert(j, nameValue, widthValue)
        ' Keeps the moved row current, so repeated clicks keep moving the same column.
        _grid.CurrentCell = _grid.Rows(j).Cells(0)
    End Sub

    ''' <summary>
    ''' Rebuilds the template with the same filtering as the save handler but reads cells by index 0
    ''' and 1 rather than by column name; the two must agree for the preview to match what is saved.
    ''' </summary>
    Private Sub PreviewPaint(sender As Object, e As PaintEventArgs)
        Dim t As New TableTemplateInfo() With {
            .Name = _nameBox.Text.Trim(), .ShowSubtitle = _showSubtitle.Checked, .Subtitle = _subtitleBox.Text.Trim(), .Footer = _footerBox.Text.Trim(),
            .RowHeight = CInt(_rowHeight.Value), .HeaderHeight = CInt(_headerHeight.Value),
            .FontSize = CSng(_fontSize.Value), .NameFontSize = CSng(_nameFont.Value), .SubtitleFontSize = CSng(_subtitleFont.Value), .FooterFontSize = CSng(_footerFont.Value)}
        For Each r As DataGridViewRow In _grid.Rows
            Dim columnName As String = Convert.ToString(r.Cells(0).Value).Trim()
            If columnName.Length = 0 Then Continue For
            Dim w As Integer = 120
            If Not Integer.TryParse(Convert.ToString(r.Cells(1).Value), w) Then w = 120
            t.Columns.Add(New TableTemplateColumn() With {.Name = columnName, .Width = Math.Max(40, w)})
        Next

        Dim g As Graphics = e.Graphics
        ' AutoScrollPosition is negative once scrolled, so translating by it shifts the drawing
        ' with the scrollbars.
        g.TranslateTransform(_preview.AutoScrollPosition.X, _preview.AutoScrollPosition.Y)
        ' The 380×537 page keeps roughly the 1:√2 ratio of A4, and it is offset 8px inside the
        ' panel.
        Dim pw As Integer = 380, ph As Integer = 537, px As Integer = 8, py As Integer = 8
        ' Set on every paint so the panel, which is shorter than the page plus the 30px margin,
        ' shows a vertical scrollbar.
        _preview.AutoScrollMinSize = New Size(pw + 30, ph + 30)
        g.FillRectangle(Brushes.White, px, py, pw, ph)
        g.DrawRectangle(Pens.Gray, px, py, pw, ph)
        Using fmt As New StringFormat() With {.Alignment = StringAlignment.Center}
            ' Each size is clamped to 6 as a floor. These fonts are disposed by hand at the end of
            ' the block, not by Using.
            Dim fHeader As New Font(Font.FontFamily, Math.Max(6, t.FontSize))
            Dim fSub As New Font(Font.FontFamily, Math.Max(6, t.SubtitleFontSize))
            Dim fFooter As New Font(Font.FontFamily, Math.Max(6, t.FooterFontSize))
            Dim fName As New Font(Font.FontFamily, Math.Max(6, t.NameFontSize), FontStyle.Bold)
            ' Centered in a 30px strip near the top of the page by the Center alignment in fmt.
            g.DrawString(If(t.Name.Length = 0, "流程表格", t.Name), fName, Brushes.Black, New RectangleF(px, py + 12, pw, 30), fmt)
            If t.ShowSubtitle AndAlso t.Subtitle.Length > 0 Then g.DrawString(t.Subtitle, fSub, Brushes.Black, New RectangleF(px + 16, py + 44, pw - 32, 24))
            ' The floor of 1 avoids a division by zero when every column was skipped.
            Dim total = Math.Max(1, t.Columns.Sum(Function(c) c.Width))
            ' Shrinks columns to fit the 356px inner width but never enlarges them. For example,
            ' widths 200+200+312 = 712 give widthScale = 0.5, so each column is drawn at half width.
            ' Heights are not scaled.
            Dim widthScale As Double = Math.Min(1, (pw - 24) / total)
            ' A 12px inset on each side leaves the 356px inner width that widthScale is computed
            ' against.
            Dim leftX As Single = px + 12
            ' The table starts 68px below the page top when a subtitle is drawn and 50px when it
            ' is not.
            Dim topY As Single = py + If(t.ShowSubtitle AndAlso t.Subtitle.Length > 0, 68, 50)
            Using pen As New Pen(Color.Gray)
                Dim x As Single = leftX
                For Each c As TableTemplateColumn In t.Columns
                    Dim w As Single = CSng(c.Width * widthScale)
                    ' Header height is drawn unscaled, so only widths shrink to fit.
                    g.FillRectangle(Brushes.LightSteelBlue, x, topY, w, t.HeaderHeight)
                    g.DrawRectangle(pen, x, topY, w, t.HeaderHeight)
                    g.DrawString(c.Name, fHeader, Brushes.Black, New RectangleF(x + 3, topY + 6, w - 6, t.HeaderHeight - 8))
                    x += w
                Next
                ' Draws six empty sample rows under the header to show the row height.
                For i As Integer = 0 To 5
                    x = leftX
                    For Each c As TableTemplateColumn In t.Columns
                        Dim w As Single = CSng(c.Width * widthScale)
                        g.DrawRectangle(pen, x, topY + t.HeaderHeight + i * t.RowHeight, w, t.RowHeight)
                        x += w
                    Next
                Next
            End Using
            ' The footer sits 12px below the six sample rows; for example, with HeaderHeight 32,
            ' RowHeight 28 and no subtitle, topY is 58 and the footer starts at 58+32+168+12 =
            ' 270.
            If t.Footer.Length > 0 Then g.DrawString(t.Footer, fFooter, Brushes.Black, New RectangleF(px + 16, topY + t.HeaderHeight + 6 * t.RowHeight + 12, pw - 32, 60))
            Using fArea As New Font(Font.FontFamily, 8)
                ' Labels the bottom-left corner of the page outline as the print area.
                g.DrawString("A4 打印区域", fArea, Brushes.Gray, px + 8, py + ph - 16)
            End Using
            fHeader.Dispose() : fSub.Dispose() : fFooter.Dispose() : fName.Dispose()
        End Using
        ' Refreshed on every paint, so the column count shown matches the filtered columns rather
        ' than the raw grid row count.
        _infoLabel.Text = "A4 预览　列数：" & t.Columns.Count & "　行高：" & t.RowHeight & "px　表头：" & t.HeaderHeight & "px"
    End Sub

End Class
