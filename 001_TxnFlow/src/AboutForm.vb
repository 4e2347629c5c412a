''' <summary>
''' A fixed-size, centered dialog built entirely in its constructor; it shows a title banner, the
''' running assembly's version and static text, keeps no state of its own, and closes through a
''' single button that returns OK.
''' </summary>
Public Class AboutForm

    Public Sub New()
        Text = "关于 TxnFlow"
        Font = UiTheme.BaseFont
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(520, 390)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        BackColor = Color.White
        Icon = UiTheme.LoadAppIcon()

        ' The header is docked to the top, so its 96-pixel height sits above the content, and the
        ' two title labels are placed relative to this panel.
        Dim header As New Panel With {
            .Dock = DockStyle.Top,
            .Height = 96,
            .BackColor = UiTheme.Accent
        }
        header.Controls.Add(New Label With {.Text = "TxnFlow 事务进度管理",
                                              .ForeColor = Color.White,
                                              .Font = New Font("Microsoft YaHei UI", 18, FontStyle.Bold),
                                              .AutoSize = True,
                                              .Location = New Point(24, 20)})
        header.Controls.Add(New Label With {.Text = "个人、团队、组织事务与提醒",
                                              .ForeColor = Color.FromArgb(215, 230, 255),
                                              .Font = UiTheme.SmallFont,
                                              .AutoSize = True,
                                              .Location = New Point(27, 60)})
        Controls.Add(header)

        ' The version comes from the assembly running this code, so it follows that assembly's
        ' version attribute.
        Dim ver = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
        Dim displayVer = $"{ver.Major}.{ver.Minor:D2}.{ver.Build:D2}"
        ' Auto-sizing is off so the text wraps inside a fixed 460x210 box, which runs from y 118
        ' to 328 and ends just above the button at y 340.
        Dim info As New Label With {
            .Text = "版本：" & displayVer & Environment.NewLine & Environment.NewLine &
                    "作者：林若溪" & Environment.NewLine & Environment.NewLine &
                    "官网：https://www.txnflow-app.example" & Environment.NewLine & Environment.NewLine &
                    "© 2026 林若溪  保留所有权利",
            .AutoSize = False,
            .Location = New Point(28, 118),
            .Size = New Size(460, 210),
            .ForeColor = UiTheme.TextPrimary,
            .Font = New Font("Microsoft YaHei UI", 10.5F)
        }
        Controls.Add(info)

        ' Setting DialogResult makes a click close the form when it is shown with ShowDialog.
        Dim closeButton As New Button With {.Text = "关闭", .DialogResult = DialogResult.OK, .Location = New Point(405, 340), .Width = 85, .Height = 32}
        ' One button serves as both Accept and Cancel, so Enter and Esc both close the dialog with
        ' OK.
        AcceptButton = closeButton
        CancelButton = closeButton
        Controls.Add(closeButton)
    End Sub
End Class
