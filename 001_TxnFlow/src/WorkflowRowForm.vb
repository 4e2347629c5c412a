''' <summary>
''' Shows one labelled text box per column name it is given and, when OK is clicked, copies each
''' box's trimmed text into Data under that column's name. Data stays empty until OK is clicked, and
''' Cancel leaves it as it was.
''' </summary>
Public Class WorkflowRowForm
    Inherits DpiForm
    Private _Data As New Dictionary(Of String, String)
    Public ReadOnly Property Data As Dictionary(Of String, String)
        Get
            Return _Data
        End Get
    End Property

    Public Sub New(columns As List(Of String))
        Text = "新建表格行"
        Font = UiTheme.BaseFont
        StartPosition = FormStartPosition.CenterParent
        ' The height allows 110 plus 52 per column, capped at 620. For example, 3 columns give
        ' 266, while 10 columns give 630, which is cut to 620, and the panel scrolls.
        ClientSize = New Size(520, Math.Min(620, 110 + columns.Count * 52))
        BackColor = Color.White
        Icon = UiTheme.LoadAppIcon()
        Dim panel As New Panel With {.Dock = DockStyle.Fill, .AutoScroll = True}
        Controls.Add(panel)
        Dim boxes As New Dictionary(Of String, TextBox)
        Dim y As Integer = 18
        For Each col In columns
            panel.Controls.Add(New Label With {.Text = col, .AutoSize = True, .Location = New Point(20, y)})
            Dim box As New TextBox With {.Location = New Point(20, y + 22), .Width = 460}
            panel.Controls.Add(box)
            ' A repeated column name replaces the earlier entry here, so only its last box is read
            ' into Data.
            boxes(col) = box
            y += 52
        Next
        ' The buttons go at the client bottom or below the last box, whichever is lower. With 12
        ' columns, y is 642, which is past 572, so they sit inside the scrolled area.
        Dim ok As New Button With {.Text = "确定", .DialogResult = DialogResult.OK, .Location = New Point(310, Math.Max(ClientSize.Height - 48, y)), .Width = 80}
        Dim cancel As New Button With {.Text = "取消", .DialogResult = DialogResult.Cancel, .Location = New Point(400, Math.Max(ClientSize.Height - 48, y)), .Width = 80}
        panel.Controls.Add(ok)
        panel.Controls.Add(cancel)
        AcceptButton = ok
        CancelButton = cancel
        AddHandler ok.Click, Sub(s, e)
                                 _Data.Clear()
                                 For Each item In boxes
                                     _Data(item.Key) = item.Value.Text.Trim()
                                 Next
                             End Sub

    End Sub
End Class
