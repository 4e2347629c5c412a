' A modal picker that lists the organisation's saved table templates, followed by every workflow
' that has table columns, and hands the chosen definition back to the caller. The list fills when
' the form is first shown. "使用模板" copies the selected definition into SelectedDefinition and
' closes the dialog with OK. "复制为新模板" asks for a name, saves the selected definition under it
' through the repository, then rebuilds the list. Both buttons rely on every list item being a
' TableTemplateRecord.
Imports System.ComponentModel

''' <summary>
''' 表格模板选择器：列出已保存的表格模板，选择后返回其定义，也可复制为新模板。
''' </summary>
Public Class TableTemplatePickerForm
    Inherits DpiForm

    ''' <summary>
    ''' The repository and organisation id passed in scope every list query and every save made from
    ''' this dialog.
    ''' </summary>
    Private ReadOnly _repo As WorkflowRepository
    Private ReadOnly _orgId As Long
    Private ReadOnly _list As ListBox

    ''' <summary>
    ''' Hidden keeps the designer from writing this property into generated code. Callers read it
    ''' only after ShowDialog returns OK.
    ''' </summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property SelectedDefinition As String = ""

    Public Sub New(repo As WorkflowRepository, orgId As Long)
        _repo = repo
        _orgId = orgId
        Text = "选择表格模板"
        Font = UiTheme.BaseFont
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(420, 380)
        BackColor = Color.White
        Icon = UiTheme.LoadAppIcon()

        Controls.Add(New Label With {.Text = "已保存的表格模板", .AutoSize = True, .Location = New Point(16, 14)})
        _list = New ListBox With {.Location = New Point(16, 38), .Size = New Size(388, 250)}
        Controls.Add(_list)

        Dim btnLoad As New Button() With {.Text = "使用模板", .Location = New Point(210, 310), .Width = 90}
        Dim btnCopy As New Button() With {.Text = "复制为新模板", .Location = New Point(306, 310), .Width = 98}
        Dim btnCancel As New Button() With {.Text = "取消", .DialogResult = DialogResult.Cancel, .Location = New Point(120, 310), .Width = 80}
        Controls.Add(btnLoad)
        Controls.Add(btnCopy)
        Controls.Add(btnCancel)
        CancelButton = btnCancel

        ' Loading starts on Shown rather than in the constructor, so the empty form is on screen
        ' while the repository calls are awaited.
        AddHandler Shown, Async Sub() Await LoadTemplatesAsync()
        AddHandler btnLoad.Click,
            Sub()
                ' With nothing selected the click is ignored and the dialog stays open.
                If _list.SelectedIndex >= 0 Then
                    SelectedDefinition = CType(_list.SelectedItem, TableTemplateRecord).Definition
                    ' Setting DialogResult on a modal form closes it, and ShowDialog then returns
                    ' OK to the caller.
                    DialogResult = DialogResult.OK
                End If
            End Sub
        ' 将选中的模板复制为一个新的表格模板。
        AddHandler btnCopy.Click,
            Async Sub()
                If _list.SelectedIndex < 0 Then Return
                Dim selected = CType(_list.SelectedItem, TableTemplateRecord)
                ' The template is saved only when the name prompt returns OK. Cancelling the
                ' prompt leaves the list untouched.
                Using form As New PromptForm("复制模板", "新模板名称", False, False)
                    If form.ShowDialog(Me) <> DialogResult.OK Then
                        Return
                    End If
                    Try
                        ' A failed save is reported in the Catch below, and the list is not
                        ' reloaded.
                        Await _repo.SaveTableTemplateAsync(_orgId, form.Value, selected.Definition)
                        ' Reloading clears the list and selects the first item again, so the new
                        ' template appears but the previous selection is lost.
                        Await LoadTemplatesAsync()
                    Catch ex As Exception
                        MessageBox.Show(Me, ex.Message, "表格模板", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    End Try
                End Using
            End Sub
    End Sub

    Private Async Function LoadTemplatesAsync() As Task
        Try
            ' The list is cleared first, so calling this again after a copy rebuilds it instead of
            ' appending duplicates.
            _list.Items.Clear()
            For Each item In Await _repo.ListTableTemplatesAsync(_orgId)
                _list.Items.Add(item)
            Next
            For Each wf In Await _repo.ListWorkflowsAsync(_orgId)
                ' Workflows whose TableColumns is blank are skipped. Only workflows that define
                ' columns become pickable entries.
                If Not String.IsNullOrWhiteSpace(wf.TableColumns) Then
                    ' Each workflow is wrapped as a record whose Id is the negated workflow id
                    ' (workflow 7 is listed with Id -7). Its name carries the workflow-template
                    ' suffix, and its Definition is the workflow's TableColumns.
                    _list.Items.Add(New TableTemplateRecord With {
                        .Id = -wf.Id,
                        .OrgId = _orgId,
                        .Name = wf.Name & "（流程模板）",
                        .Definition = wf.TableColumns
                    })
                End If
            Next
            ' The first entry is preselected so "使用模板" works without an extra click.
            If _list.Items.Count > 0 Then
                _list.SelectedIndex = 0
            End If
        Catch ex As Exception
            ' If a load fails partway, the items already added stay in the list and the error is
            ' shown as a warning.
            MessageBox.Show(Me, ex.Message, "表格模板", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Function
End Class
