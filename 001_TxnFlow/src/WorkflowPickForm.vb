' Lets the user pick one workflow of an organisation and returns its Id through
' SelectedWorkflowId. The list is filled asynchronously when the form is first shown. The OK
' handler maps the selected row back to the loaded records by position. Cancel closes the dialog
' and leaves SelectedWorkflowId at Nothing.
Imports System.Drawing
Imports System.Windows.Forms

Public Class WorkflowPickForm
    Inherits DpiForm

    Private ReadOnly _repo As WorkflowRepository
    Private ReadOnly _orgId As Long
    Private _list As ListBox
    ''' <summary>
    ''' Starts empty, so a failed or unfinished load still gives the OK handler a valid list. Item i
    ''' of _list always comes from element i here.
    ''' </summary>
    Private _workflows As New List(Of WorkflowInfo)

    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property SelectedWorkflowId As Long?

    Public Sub New(repo As WorkflowRepository, orgId As Long)
        _repo = repo
        _orgId = orgId
        Text = "选择流程"
        Font = UiTheme.BaseFont
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(520, 420)
        BackColor = Color.White
        Icon = UiTheme.LoadAppIcon()

        _list = New ListBox() With {.Location = New Point(20, 20), .Size = New Size(480, 310)}
        Controls.Add(_list)

        ' This button has no DialogResult, so the dialog stays open until the Click handler closes
        ' it.
        Dim okBtn As New Button With {.Text = "确定", .Location = New Point(320, 350), .Width = 80}
        Dim cancelBtn As New Button With {.Text = "取消", .DialogResult = DialogResult.Cancel, .Location = New Point(410, 350), .Width = 80}
        Controls.Add(okBtn)
        Controls.Add(cancelBtn)
        AcceptButton = okBtn
        CancelButton = cancelBtn

        AddHandler Me.Shown, Async Sub(s, e)
                                 Try
                                     ' The list is replaced before any item is added, which keeps
                                     ' the indexes aligned. On failure only a warning is shown and
                                     ' the list stays empty.
                                     _workflows = Await _repo.ListWorkflowsAsync(_orgId)
                                     For Each w In _workflows
                                         _list.Items.Add(w.DisplayText)
                                     Next
                                 Catch ex As Exception
                                     MessageBox.Show(Me, ex.Message, "流程", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                 End Try
                             End Sub

        AddHandler okBtn.Click, Sub(s, e)
                                    ' This also catches clicks made before loading finishes, when
                                    ' the list has no items yet.
                                    If _list.SelectedIndex < 0 Then
                                        MessageBox.Show(Me, "请选择流程。", "流程", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                    Else
                                        SelectedWorkflowId = _workflows(_list.SelectedIndex).Id
                                        DialogResult = DialogResult.OK
                                    End If
                                End Sub
    End Sub

End Class
