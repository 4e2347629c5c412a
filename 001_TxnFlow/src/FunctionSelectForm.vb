Public Class FunctionSelectForm
    Inherits Form

    Public ReadOnly Property TeamName As String
    Public ReadOnly Property SelectedFunction As String

    Public Sub New()
        _TeamName = ""
        _SelectedFunction = ""

        Text = "选择功能"
        Font = UiTheme.BaseFont

        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(420, 235)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        BackColor = Color.White
        Icon = UiTheme.LoadAppIcon()

        Dim teamNameLabel = New Label With {
            .Text = "团队名称：",
            .AutoSize = True,
            .Location = New Point(20, 18)
        }

        Dim teamNameBox = New TextBox With {
            .Location = New Point(20, 42),
            .Width = 380
        }

        Dim functionLabel = New Label With {
            .Text = "选择对应功能：",
            .AutoSize = True,
            .Location = New Point(20, 80)
        }

        Dim functionCombo = New ComboBox With {
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Location = New Point(20, 104),
            .Width = 380
        }
        functionCombo.Items.AddRange(New Object() {
            "组织延期",
            "创建组织审批",
            "团队数量管理",
            "账号管理",
            "组织删除恢复",
            "组织创建"
        })
        functionCombo.SelectedIndex = 0

        Dim okButton = New Button With {
            .Text = "确定",
            .DialogResult = DialogResult.OK,
            .Location = New Point(240, 165),
            .Width = 75, .Height = 32
        }

        Dim cancelBtn = New Button With {
            .Text = "取消",
            .DialogResult = DialogResult.Cancel,
            .Location = New Point(325, 165),
            .Width = 75, .Height = 32
        }

        AddHandler okButton.Click, Sub(s, e)
                                       ' Reading the controls here, rather than after the dialog
                                       ' closes, captures the values while they are still on
                                       ' screen. The name is trimmed, so a name made only of
                                       ' spaces becomes "", and no empty check blocks OK.
                                       _TeamName = teamNameBox.Text.Trim()
                                       _SelectedFunction = Convert.ToString(functionCombo.SelectedItem)
                                   End Sub

        AcceptButton = okButton
        CancelButton = cancelBtn

        Controls.Add(teamNameLabel)
        Controls.Add(teamNameBox)
        Controls.Add(functionLabel)
        Controls.Add(functionCombo)
        Controls.Add(okButton)
        Controls.Add(cancelBtn)

    End Sub
End Class
