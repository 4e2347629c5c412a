''' <summary>
''' Create or edit a workflow: name + table template + ordered steps.
''' </summary>
Partial Public Class WorkflowDesignForm
    Inherits DpiForm

    Private ReadOnly _auth As AuthService
    Private ReadOnly _repo As WorkflowRepository
    Private ReadOnly _session As UserSession
    ''' <summary>
    ''' Ordered step drafts; each list box row is at the same index as its draft, so the selected
    ''' index addresses this list directly.
    ''' </summary>
    Private ReadOnly _steps As New List(Of WorkflowStepDraft)
    ''' <summary>
    ''' Team whose organization limits which teams and members a step can be assigned. It starts as
    ''' the first session team and is replaced by the loaded workflow's team when editing.
    ''' </summary>
    Private _originTeam As TeamInfo
    ''' <summary>
    ''' Nothing means a new workflow is created on save; a value means that workflow is loaded on
    ''' Shown and updated on save.
    ''' </summary>
    Private ReadOnly _editWorkflowId As Long?
    Private ReadOnly _orgId As Long
    ''' <summary>
    ''' Default four-column template. It is replaced by the picker, the editor or a loaded workflow,
    ''' and StepVariables reparses it on every step edit.
    ''' </summary>
    Private _templateJson As String = TableTemplateInfo.Parse("项目,内容,数量,备注").ToJson()

    Public Sub New(auth As AuthService,
                   repo As WorkflowRepository,
                   session As UserSession,
                   orgId As Long,
                   Optional editWorkflowId As Long? = Nothing)
        _auth = auth
        _repo = repo
        _session = session
        _orgId = orgId
        _editWorkflowId = editWorkflowId
        ' Teams may still be empty here; EnsureScopeAsync fills them later and then sets this
        ' field if it is still Nothing.
        _originTeam = _session.Teams.FirstOrDefault()
        Text = If(editWorkflowId.HasValue, "编辑流程", "新建流程")
        Font = UiTheme.BaseFont
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(620, 500)
        BackColor = Color.White
        Icon = UiTheme.LoadAppIcon()

        Controls.Add(New Label() With {.Text = "流程名称", .AutoSize = True, .Location = New Point(22, 18)})
        _nameBox = New TextBox() With {.Location = New Point(22, 40), .Width = 560}
        Controls.Add(_nameBox)

        ' Table template: column definition + default row height.
        Controls.Add(New Label() With {.Text = "表格模板", .AutoSize = True, .Location = New Point(22, 136)})
        Dim editTemplateBtn As New Button() With {
            .Text = "编辑表格模板…",
            .Location = New Point(22, 158),
            .Width = 150
        }
        ' Fixed text for the default template; each path that changes the template rewrites it
        ' from the parsed column count and row height.
        _templateLabel = New Label() With {
            .Text = "4 列，默认行高 30",
            .AutoSize = True,
            .Location = New Point(182, 164)
        }
        Controls.Add(editTemplateBtn)
        Controls.Add(_templateLabel)

        Dim pickTemplateBtn As New Button() With {
            .Text = "选择模板…",
            .Location = New Point(340, 156),
            .Width = 100
        }
        Dim saveTemplateBtn As New Button() With {
            .Text = "另存模板…",
            .Location = New Point(448, 156),
            .Width = 100
        }
        Controls.Add(pickTemplateBtn)
        Controls.Add(saveTemplateBtn)
        ' The template is replaced only when the picker returns OK with a non-blank definition;
        ' cancelling leaves the current template and label untouched.
        AddHandler pickTemplateBtn.Click,
            Async Sub(s, e)
                Using picker As New TableTemplatePickerForm(_repo, _orgId)
                    If picker.ShowDialog(Me) = DialogResult.OK AndAlso Not String.IsNullOrWhiteSpace(picker.SelectedDefinition) Then
                        _templateJson = picker.SelectedDefinition
                        Dim def = TableTemplateInfo.Parse(_templateJson)
                        _templateLabel.Text = def.Columns.Count.ToString() & " 列，行高 " & CStr(def.RowHeight)
                    End If
                End Using
            End Sub
        AddHandler saveTemplateBtn.Click,
            Async Sub(s, e)
                Using dlg As New PromptForm("另存表格模板", "模板名称", False, False)
                    If dlg.ShowDialog(Me) = DialogResult.OK Then
                        Try
                            ' Stores the current template under the name typed in the prompt. A
                            ' failure only shows a warning, and the form's template stays as it
                            ' was.
                            Await _repo.SaveTableTemplateAsync(_orgId, dlg.Value, _templateJson)
                            MessageBox.Show(Me, "模板已保存。", "表格模板", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Catch ex As Exception
                            MessageBox.Show(Me, ex.Message, "表格模板", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        End Try
                    End If
                End Using
            End Sub
        AddHandler editTemplateBtn.Click,
            Sub(s, e)
                ' Organization name for the editor, looked up by _orgId in the session. It becomes
                ' an empty string when the organization is not in the session list.
                Dim organization = _session.Organizations.FirstOrDefault(Function(x) x.Id = _orgId)?.Name
                Using dlg As New TableTemplateForm(_templateJson, _nameBox.Text, If(organization, ""))
                    If dlg.ShowDialog(Me) = DialogResult.OK Then
                        _templateJson = dlg.TemplateJson
                        Dim def = TableTemplateInfo.Parse(_templateJson)
                        _templateLabel.Text = def.Columns.Count.ToString() & " 列，行高 " & CStr(def.RowHeight)
                    End If
                End Using
            End Sub

        Controls.Add(New Label() With {.Text = "流程步骤（按顺序执行）", .AutoSize = True, .Location = New Point(22, 192)})
        _stepList = New ListBox() With {.Location = New Point(22, 214), .Size = New Size(430, 200)}
        Controls.Add(_stepList)
        Dim addBtn As New Button() With {.Text = "添加步骤", .Location = New Point(468, 214), .Width = 114, .Height = 34}
        Dim editStepBtn As New Button() With {.Text = "修改步骤", .Location = New Point(468, 258), .Width = 114, .Height = 34}
        Dim delBtn As New Button() With {.Text = "删除步骤", .Location = New Point(468, 302), .Width = 114, .Height = 34}
        Controls.Add(addBtn)
        Controls.Add(editStepBtn)
        Controls.Add(delBtn)
        AddHandler addBtn.Click, AddressOf AddStepClicked
        AddHandler editStepBtn.Click, AddressOf EditStepClicked
        AddHandler delBtn.Click, AddressOf DeleteStepClicked

        _errorLabel = New Label() With {.ForeColor = UiTheme.Danger, .AutoSize = True, .Location = New Point(22, 428)}
        Controls.Add(_errorLabel)

        Dim saveBtn As New Button() With {.Text = "保存流程", .Location = New Point(390, 450), .Width = 100, .Height = 34}
        Dim cancelBtn As New Button() With {.Text = "取消", .DialogResult = DialogResult.Cancel, .Location = New Point(500, 450), .Width = 82, .Height = 34}
        Controls.Add(saveBtn)
        Controls.Add(cancelBtn)
        CancelButton = cancelBtn
        AddHandler saveBtn.Click, AddressOf SaveClicked

        ' Loading waits for Shown, so the form is already displayed while the awaited loads run
        ' and any warning has a visible owner.
        If _editWorkflowId.HasValue Then
            AddHandler Shown,
                Async Sub(s, e) Await LoadWorkflowAsync(_editWorkflowId.Value)
        End If
    End Sub

    ''' <summary>
    ''' Variables a step may reference: every table-template column followed by the
    ''' header/footer meta variables for the subtitle and footer.
    ''' </summary>
    Private Function StepVariables() As List(Of String)
        Dim list As New List(Of String)()
        Dim def = TableTemplateInfo.Parse(_templateJson)
        Dim seen As New Dictionary(Of String, Integer)
        For Each column In def.Columns
            ' Repeated column names get an occurrence suffix, and the first keeps its bare name.
            ' For example, columns 数量, 备注, 数量 give 数量, 备注, 数量#2.
            Dim n = If(seen.ContainsKey(column.Name), seen(column.Name) + 1, 1)
            seen(column.Name) = n
            list.Add(If(n = 1, column.Name, column.Name & "#" & CStr(n)))
        Next
        ' Subtitle variables come before footer variables, and both come after all column
        ' variables.
        AddMetaVariables(list, "表前", def.Subtitle)
        AddMetaVariables(list, "表底", def.Footer)
        Return list
    End Function

    ''' <summary>
    ''' Adds one variable per placeholder per occurrence in the text. With no occurrence, one
    ''' unnumbered variable is still added, such as "表前:操作员". A footer containing {当前日期} twice
    ''' yields "表底:日期#1" and "表底:日期#2". Unlike columns, numbering here starts at #1.
    ''' </summary>
    Private Shared Sub AddMetaVariables(vars As List(Of String), location As String, text As String)
        Dim meta As New Dictionary(Of String, String) From {
            {"{操作人}", "操作员"},
            {"{当前日期}", "日期"},
            {"{当前时间}", "时间"}
        }
        For Each pair In meta
            Dim count = 0
            Dim idx = text.IndexOf(pair.Key, StringComparison.Ordinal)
            While idx >= 0
                count += 1
                ' The search resumes after the end of the previous match, so each occurrence is
                ' counted once.
                idx = text.IndexOf(pair.Key, idx + pair.Key.Length, StringComparison.Ordinal)
            End While
            If count = 0 Then
                vars.Add(location & ":" & pair.Value)
            Else
                For i = 1 To count
                    vars.Add(location & ":" & pair.Value & "#" & CStr(i))
                Next
            End If
        Next
    End Sub

    Private Sub DeleteStepClicked(sender As Object, e As EventArgs)
        If _stepList.SelectedIndex >= 0 Then
            ' Removal uses the list box index, which matches _steps. RefreshSteps then renumbers
            ' the remaining rows from 1.
            _steps.RemoveAt(_stepList.SelectedIndex)
            RefreshSteps()
        End If
    End Sub

    Private Sub RefreshSteps()
        _stepList.Items.Clear()
        For i = 0 To _steps.Count - 1
            _stepList.Items.Add((i + 1).ToString() & ". " & _steps(i).Name)
        Next
    End Sub

    ''' <summary>
    ''' Fetches teams and organizations only when the session has none, and stores them on the
    ''' shared session. If no origin team was set at construction, it takes the first fetched team.
    ''' </summary>
    Private Async Function EnsureScopeAsync() As Task
        If _session.Teams.Count = 0 Then
            _session.Teams = Await _auth.GetUserTeamsAsync(_session.UserId)
        End If
        If _session.Organizations.Count = 0 Then
            _session.Organizations = Await _auth.GetUserOrganizationsAsync(_session.UserId)
        End If
        If _originTeam Is Nothing Then _originTeam = _session.Teams.FirstOrDefault()
    End Function

    Private Async Function LoadWorkflowAsync(workflowId As Long) As Task
        Try
            Await EnsureScopeAsync()
            Dim workflow = Await _repo.GetWorkflowAsync(workflowId)
            ' Uses the workflow's own team when the user belongs to it; otherwise it falls back to
            ' the first session team, which may still be Nothing.
            _originTeam = _session.Teams.FirstOrDefault(Function(x) x.Id = workflow.TeamId)
            If _originTeam Is Nothing Then _originTeam = _session.Teams.FirstOrDefault()
            _nameBox.Text = workflow.Name
            _templateJson = workflow.TableColumns
            Dim def = TableTemplateInfo.Parse(_templateJson)
            _templateLabel.Text = def.Columns.Count.ToString() & " 列，行高 " & CStr(def.RowHeight)

            ' Both the drafts and the rows are cleared before reloading, so they stay
            ' index-aligned. Each row uses the same "n. name" format as RefreshSteps.
            _steps.Clear()
            _stepList.Items.Clear()
            For Each [step] In Await _repo.GetWorkflowStepsAsync(workflowId)
                Dim draft As New WorkflowStepDraft With {
                    .Name = [step].Name,
                    .UserIds = [step].AssigneeIds,
                    .TeamIds = [step].TeamIds,
                    .CanCreateTable = [step].CanCreateTable,
                    .CanReviewTable = [step].CanReviewTable,
                    .CanPrint = [step].CanPrint,
                    .AffectedData = [step].AffectedData,
                    .AffectedVariables = [step].AffectedVariables
                }
                _steps.Add(draft)
                _stepList.Items.Add(_steps.Count.ToString() & ". " & draft.Name)
            Next
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "流程", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Function

    Private Async Sub AddStepClicked(sender As Object, e As EventArgs)
        Await EditStepAsync(-1)
    End Sub

    Private Async Sub EditStepClicked(sender As Object, e As EventArgs)
        If _stepList.SelectedIndex < 0 Then Return
        Await EditStepAsync(_stepList.SelectedIndex)
    End Sub

    ''' <summary>
    ''' An index of -1 adds a new step. Any other index edits that draft object in place, since only
    ''' new drafts are appended.
    ''' </summary>
    Private Async Function EditStepAsync(index As Integer) As Task
        Try
            Await EnsureScopeAsync()
            Dim scopeTeam = If(_originTeam, _session.Teams.FirstOrDefault())
            ' Without any team there is no scope for choosing assignees, so the error ends up in
            ' the warning box below.
            If scopeTeam Is Nothing Then Throw New InvalidOperationException("当前账号没有可用的组织团队。")

            Dim current = If(index >= 0, _steps(index), Nothing)
            ' When the scope team has no organization, every session team is offered. Otherwise
            ' only teams with the same organization id are offered.
            Dim scopedTeams = _session.Teams.Where(Function(x) If(scopeTeam.OrgId Is Nothing, True, x.OrgId IsNot Nothing AndAlso x.OrgId.Value = scopeTeam.OrgId.Value)).ToList()
            ' The scope team itself is kept as a fallback, so the dialog always gets at least one
            ' team.
            If scopedTeams.Count = 0 Then scopedTeams.Add(scopeTeam)

            Dim users As New List(Of UserInfo)()
            For Each team As TeamInfo In scopedTeams
                ' Members are requested team by team and merged by user Id. A user in several
                ' teams appears once, in first-seen order.
                For Each user In Await _auth.ListTeamMembersAsync(team.Id)
                    If Not users.Any(Function(x) x.Id = user.Id) Then users.Add(user)
                Next
            Next

            Using dlg As New WorkflowStepForm(If(index >= 0, "修改步骤", "添加步骤"),
                                              users,
                                              If(current Is Nothing, Nothing, current.UserIds),
                                              If(current Is Nothing, "", current.Name),
                                              current IsNot Nothing AndAlso current.CanCreateTable,
                                              current IsNot Nothing AndAlso current.CanReviewTable,
                                              current IsNot Nothing AndAlso current.CanPrint,
                                              scopedTeams,
                                              If(current Is Nothing, "流程表格", current.AffectedData),
                                              StepVariables(),
                                              If(current Is Nothing, Nothing, current.AffectedVariables),
                                              If(current Is Nothing, Nothing, current.TeamIds))
                If dlg.ShowDialog(Me) = DialogResult.OK Then
                    ' Reusing the existing draft means an edit changes the entry already in
                    ' _steps; only a new draft needs the Add below.
                    Dim [step] = If(current, New WorkflowStepDraft())
                    [step].Name = dlg.StepName
                    [step].UserIds = dlg.SelectedUserIds
                    [step].TeamIds = dlg.SelectedTeamIds
                    [step].AffectedData = dlg.AffectedData
                    [step].AffectedVariables = dlg.AffectedVariables
                    [step].CanCreateTable = dlg.CanCreateTable
                    [step].CanReviewTable = dlg.CanReviewTable
                    [step].CanPrint = dlg.CanPrint
                    If index < 0 Then _steps.Add([step])
                    RefreshSteps()
                End If
            End Using
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "流程", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Function

    ''' <summary>
    ''' Saving needs at least one step. The update or create call is chosen by _editWorkflowId, and
    ''' the step order in _steps is the order passed to the repository.
    ''' </summary>
    Private Async Sub SaveClicked(sender As Object, e As EventArgs)
        Logging.Info("开始保存流程")
        Try
            ' Scope is loaded before the checks, so a failure to fetch teams is reported through
            ' the same error path as a failed save.
            Await EnsureScopeAsync()
            If _steps.Count = 0 Then Throw New InvalidOperationException("请至少添加一个步骤。")
            If _editWorkflowId.HasValue Then
                Await _repo.UpdateWorkflowAsync(_editWorkflowId.Value, _nameBox.Text, _templateJson, _steps)
            Else
                Await _repo.CreateWorkflowAsync(_orgId, _nameBox.Text, _templateJson, _steps)
            End If
            Logging.Info("流程保存成功")
            ' Setting DialogResult closes the modal form and tells the caller the save succeeded.
            ' On failure the form stays open.
            DialogResult = DialogResult.OK
        Catch ex As Exception
            Logging.WriteError("保存流程失败", ex)
            ' The short message stays on the form, while the message box shows the full exception
            ' text.
            _errorLabel.Text = ex.Message
            MessageBox.Show(Me, ex.ToString(), "保存流程失败", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
