''' <summary>
''' Modal dialog that asks whether to print the whole table or only the approved part, and reports
''' the choice through OnlyApproved once it closes with OK.
''' </summary>
Public Class PrintChoiceForm
    Inherits DpiForm

    ''' <summary>
    ''' Hidden keeps the designer from serializing this runtime-only value.
    ''' </summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property OnlyApproved As Boolean

    Public Sub New()
        Text = "打印表格"
        Font = UiTheme.BaseFont
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(360, 190)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        BackColor = Color.White

        ' The whole-table option starts checked, so an untouched dialog reports False.
        Dim rbAll As New RadioButton With {.Text = "打印整个表格", .Checked = True, .AutoSize = True, .Location = New Point(28, 30)}
        Dim rbApproved As New RadioButton With {.Text = "只打印通过审核的部分", .AutoSize = True, .Location = New Point(28, 66)}
        Controls.Add(rbAll)
        Controls.Add(rbApproved)

        ' DialogResult on each button closes the modal dialog with that result without extra code.
        Dim ok As New Button With {.Text = "打印", .DialogResult = DialogResult.OK, .Location = New Point(160, 130), .Width = 80}
        Dim cancel As New Button With {.Text = "取消", .DialogResult = DialogResult.Cancel, .Location = New Point(250, 130), .Width = 80}
        Controls.Add(ok)
        Controls.Add(cancel)
        AcceptButton = ok
        CancelButton = cancel

        ' OnlyApproved is set only in the OK click; because ok is also the AcceptButton, pressing
        ' Enter runs it too, while Cancel leaves the previous value.
        AddHandler ok.Click, Sub(s, e) OnlyApproved = rbApproved.Checked
    End Sub
End Class
