' Edits a workflow's name and its table template JSON, and returns both through WorkflowName and
' TableColumns only when the user saves. Template edits go through a nested TableTemplateForm and
' are held in a local copy until then. If the user cancels, both properties stay empty strings.
' The label beside the edit button shows how many columns the current template parses to.
Imports System.Drawing
Imports System.Windows.Forms

Public Class WorkflowRenameForm
    Inherits DpiForm

    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property WorkflowName As String = ""

    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property TableColumns As String = ""

    Public Sub New(name As String, columns As String)
        Text = "编辑流程"
        Font = UiTheme.BaseFont
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(520, 230)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        BackColor = Color.White

        Controls.Add(New Label() With {.Text = "流程名称", .AutoSize = True, .Location = New Point(20, 18)})
        Dim nameBox As New TextBox() With {.Text = name, .Location = New Point(20, 40), .Width = 470}
        Controls.Add(nameBox)

        Controls.Add(New Label() With {.Text = "表格模板", .AutoSize = True, .Location = New Point(20, 78)})
        ' Local copy captured by both click handlers. It changes only when the nested dialog
        ' returns OK, and it reaches TableColumns only on save.
        Dim workingColumns = columns
        Dim colCountLabel As New Label() With {
            .Text = TableTemplateInfo.Parse(columns).Columns.Count.ToString() & " 列",
            .AutoSize = True, .Location = New Point(150, 80)
        }
        Dim editBtn As New Button With {.Text = "编辑模板…", .Location = New Point(20, 100), .Width = 120}
        Controls.Add(editBtn)
        Controls.Add(colCountLabel)

        AddHandler editBtn.Click, Sub(s, e)
                                      ' Passes the name as currently typed, not the one the form
                                      ' was opened with.
                                      Using dlg As New TableTemplateForm(workingColumns, nameBox.Text, "")
                                          If dlg.ShowDialog(Me) = DialogResult.OK Then
                                              workingColumns = dlg.TemplateJson
                                              colCountLabel.Text = TableTemplateInfo.Parse(workingColumns).Columns.Count.ToString() & " 列"
                                          End If
                                      End Using
                                  End Sub

        ' This button carries DialogResult.OK, so clicking it or pressing Enter closes the form
        ' unless the Click handler resets the result.
        Dim okBtn As New Button With {.Text = "保存", .DialogResult = DialogResult.OK, .Location = New Point(310, 170), .Width = 80}
        Dim cancelBtn As New Button With {.Text = "取消", .DialogResult = DialogResult.Cancel, .Location = New Point(400, 170), .Width = 80}
        Controls.Add(okBtn)
        Controls.Add(cancelBtn)
        AcceptButton = okBtn
        CancelButton = cancelBtn

        AddHandler okBtn.Click, Sub(s, e)
                                    If String.IsNullOrWhiteSpace(nameBox.Text) Then
                                        MessageBox.Show(Me, "请填写流程名称。", "流程", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                        ' Resetting to None keeps the dialog open after the
                                        ' warning so the name can still be filled in.
                                        DialogResult = DialogResult.None
                                    Else
                                        ' Surrounding whitespace is trimmed; blank names never
                                        ' reach this branch.
                                        WorkflowName = nameBox.Text.Trim()
                                        TableColumns = workingColumns
                                    End If
                                End Sub
    End Sub

End Class
