' A window for managing workflows, with two parts. The upper grid lists workflow definitions for
' the organisation chosen in the top combo. The lower panel lists running instances: users start a
' run of one of those definitions and then act on the selected run. The constructor builds the
' docked layout and wires the handlers. RefreshAllAsync is the single reload path, run on Shown,
' on organisation change, on Refresh and after definition, start and step changes; it loads
' definitions, refills the start combo from that same list, then loads instances. Handlers read
' the current grid row through SelectedWorkflow or SelectedInstance and then open a dialog or call
' the repository.
Option Strict On
Option Explicit On

Imports System.Drawing
Imports System.Windows.Forms

Public Class WorkflowForm
    Inherits DpiForm

    ''' <summary>
    ''' Held only to be handed on to WorkflowDesignForm; the form itself makes no calls on it.
    ''' </summary>
    Private ReadOnly _auth As AuthService
    Private ReadOnly _repo As WorkflowRepository
    ''' <summary>
    ''' Supplies the roles and the organisation list that both the combo contents and the
    ''' organisation lookups depend on.
    ''' </summary>
    Private ReadOnly _session As UserSession

    Private _grid As DataGridView
    Private _workflowCombo As ComboBox
    Private _titleBox As TextBox
    ''' <summary>
    ''' Replaced by a fresh list on each refresh and bound to the lower grid.
    ''' </summary>
    Private _instances As New List(Of WorkflowInstanceInfo)
    ''' <summary>
    ''' Bound to the upper grid and also copied into _workflowCombo, so both show the same
    ''' definitions in the same order.
    ''' </summary>
    Private _workflows As New List(Of WorkflowInfo)
    Private _orgCombo As ComboBox
    Private _newButton As Button
    Private _instanceGrid As DataGridView

    Public Sub New(auth As AuthService, repo As WorkflowRepository, session As UserSession)
        _auth = auth
        _repo = repo
        _session = session
        Me.Text = "流程定义"
        Me.Font = UiTheme.BaseFont
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(1080, 650)
        Me.BackColor = Color.White
        Me.Icon = UiTheme.LoadAppIcon()

        Dim orgBar As New FlowLayoutPanel With {
            .Dock = DockStyle.Top, .Height = 46,
            .Padding = New Padding(12, 8, 12, 0), .WrapContents = False}
        orgBar.Controls.Add(New Label With {.Text = "组织", .AutoSize = True, .Margin = New Padding(0, 8, 8, 0)})
        _orgCombo = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 260, .Margin = New Padding(0, 4, 0, 0)}
        ' For super admins, index 0 is the "all organisations" entry, so every later index is one
        ' past its position in _session.Organizations. With two organisations, index 2 maps to
        ' Organizations(1).
        If _session.IsSuperAdmin Then _orgCombo.Items.Add("全部组织")
        For Each org In _session.Organizations
            _orgCombo.Items.Add(org.Name)
        Next
        ' The selection is made before the handler below is attached, so it loads nothing; the
        ' first load waits for Shown.
        If _orgCombo.Items.Count > 0 Then _orgCombo.SelectedIndex = 0
        orgBar.Controls.Add(_orgCombo)
        AddHandler _orgCombo.SelectedIndexChanged, Async Sub(s, e) Await RefreshAllAsync()
        Me.Controls.Add(orgBar)

        _grid = New DataGridView With {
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
        Me.Controls.Add(_grid)
        ' Docking runs from the last control to the first, so the grid goes first to fill what the
        ' bars leave instead of lying under the organisation bar.
        _grid.BringToFront()

        Dim buttons As New FlowLayoutPanel With {
            .Dock = DockStyle.Bottom, .Height = 52,
            .Padding = New Padding(12, 8, 12, 0), .WrapContents = False}
        ' Only admins see the definition buttons, and NewWorkflowClicked narrows this further per
        ' organisation.
        If _session.IsAdmin OrElse _session.IsSuperAdmin Then
            AddButton(buttons, "新建流程", AddressOf NewWorkflowClicked)
            AddButton(buttons, "编辑流程", AddressOf EditWorkflowClicked)
            AddButton(buttons, "删除流程", AddressOf DeleteWorkflowClicked)
        End If
        AddButton(buttons, "刷新", AddressOf RefreshClicked)
        Me.Controls.Add(buttons)

        ' The running workflows of the user's organisations: start one of the listed workflows,
        ' then work on the selected run. The grid is added first so that it fills what the two
        ' bars leave.
        Dim instancePanel As New Panel With {.Dock = DockStyle.Bottom, .Height = 300}
        _instanceGrid = New DataGridView With {
            .Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill, .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False, .RowHeadersVisible = False, .BackgroundColor = Color.White}
        instancePanel.Controls.Add(_instanceGrid)
        Dim startBar As New FlowLayoutPanel With {
            .Dock = DockStyle.Top, .Height = 46,
            .Padding = New Padding(12, 8, 12, 0), .WrapContents = False}
        startBar.Controls.Add(New Label With {.Text = "流程事务", .AutoSize = True, .Margin = New Padding(0, 8, 8, 0)})
        ' DisplayMember makes the combo show each WorkflowInfo's DisplayText property instead of
        ' its ToString.
        _workflowCombo = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 300, .DisplayMember = "DisplayText", .Margin = New Padding(0, 4, 12, 0)}
        startBar.Controls.Add(_workflowCombo)
        startBar.Controls.Add(New Label With {.Text = "标题", .AutoSize = True, .Margin = New Padding(0, 8, 8, 0)})
        _titleBox = New TextBox With {.Width = 300, .Margin = New Padding(0, 4, 8, 0)}
        startBar.Controls.Add(_titleBox)
        _newButton = New Button With {.Text = "发起流程", .AutoSize = True}
        AddHandler _newButton.Click, AddressOf NewInstanceClicked
        startBar.Controls.Add(_newButton)
        instancePanel.Controls.Add(startBar)
        Dim instanceButtons As New FlowLayoutPanel With {
            .Dock = DockStyle.Bottom, .Height = 52,
            .Padding = New Padding(12, 8, 12, 0), .WrapContents = False}
        AddButton(instanceButtons, "流程表格", AddressOf TableClicked)
        AddButton(instanceButtons, "流程日志", AddressOf LogsClicked)
        AddButton(instanceButtons, "完成当前步骤", AddressOf CompleteStepClicked)
        AddButton(instanceButtons, "添加记录", AddressOf AddNoteClicked)
        instancePanel.Controls.Add(instanceButtons)
        ' This panel is added last and so is docked first at the bottom edge, which leaves the
        ' definition buttons bar sitting between the upper grid and this panel.
        Me.Controls.Add(instancePanel)

        ' The first load runs when the form is shown because the constructor cannot await.
        AddHandler Me.Shown, Async Sub(s, e) Await RefreshAllAsync()
    End Sub

    Private Sub AddButton(parent As Control, text As String, handler As EventHandler)
        Dim button As New Button With {.Text = text, .AutoSize = True}
        AddHandler button.Click, handler
        parent.Controls.Add(button)
    End Sub

    Private Function SelectedWorkflow() As WorkflowInfo
        ' CurrentRow is Nothing on an empty grid, so the result is Nothing and every caller
        ' returns early.
        Return TryCast(_grid.CurrentRow?.DataBoundItem, WorkflowInfo)
    End Function

    Private Function SelectedInstance() As WorkflowInstanceInfo
        Return TryCast(_instanceGrid.CurrentRow?.DataBoundItem, WorkflowInstanceInfo)
    End Function

    Private Async Function RefreshAllAsync() As Task
        ' With no organisation entries the definition grid is emptied, while the instance grid
        ' keeps what it had.
        If _orgCombo.SelectedIndex < 0 Then
            _workflows.Clear()
            _grid.DataSource = Nothing
            Return
        End If
        Try
            ' An orgId of 0 goes to the repository for "all organisations" and also when the
            ' mapped index is out of range. For a non-super admin at index 1 it is
            ' Organizations(1).Id.
            Dim orgId As Long = 0
            If Not (_session.IsSuperAdmin AndAlso _orgCombo.SelectedIndex = 0) Then
                Dim selectedIndex = If(_session.IsSuperAdmin, _orgCombo.SelectedIndex - 1, _orgCombo.SelectedIndex)
                If selectedIndex >= 0 AndAlso selectedIndex < _session.Organizations.Count Then
                    orgId = _session.Organizations(selectedIndex).Id
                End If
            End If
            _workflows = Await _repo.ListWorkflowsAsync(orgId)
            Logging.Info($"流程定义组织 {orgId}，共 {_workflows.Count} 条")
            ' Unbinding first makes the grid drop its previous binding before the new list is
            ' attached.
            _grid.DataSource = Nothing
            _grid.DataSource = _workflows
            ' Columns are generated from WorkflowInfo's public properties; the Contains checks
            ' skip any property that does not exist.
            If _grid.Columns.Count > 0 Then
                If _grid.Columns.Contains("Id") Then _grid.Columns("Id").Visible = False
                If _grid.Columns.Contains("TeamId") Then _grid.Columns("TeamId").Visible = False
                If _grid.Columns.Contains("TableColumns") Then _grid.Columns("TableColumns").Visible = False
                If _grid.Columns.Contains("DisplayText") Then _grid.Columns("DisplayText").Visible = False
                If _grid.Columns.Contains("Name") Then _grid.Columns("Name").HeaderText = "流程名称"
                If _grid.Columns.Contains("TeamName") Then _grid.Columns("TeamName").Visible = False
                If _grid.Columns.Contains("OrgName") Then _grid.Columns("OrgName").HeaderText = "所属组织"
                If _grid.Columns.Contains("StepCount") Then _grid.Columns("StepCount").HeaderText = "步骤数"
                If _grid.Columns.Contains("CreatedByName") Then _grid.Columns("CreatedByName").HeaderText = "创建人"
                If _grid.Columns.Contains("CreatedAt") Then _grid.Columns("CreatedAt").HeaderText = "创建时间"
            End If
            ' The workflows that can be started are those listed above, and the chosen one stays
            ' chosen while it is still listed; the runs are those of all the user's organisations.
            Dim chosen = TryCast(_workflowCombo.SelectedItem, WorkflowInfo)
            _workflowCombo.Items.Clear()
            _workflowCombo.Items.AddRange(_workflows.ToArray())
            ' FindIndex gives -1 when nothing was chosen or the chosen workflow is no longer
            ' listed, and Math.Max turns that into 0. If Id 7 sits at position 3 the combo
            ' reselects 3; after it is deleted the combo falls back to 0.
            If _workflowCombo.Items.Count > 0 Then _workflowCombo.SelectedIndex = Math.Max(0, _workflows.FindIndex(Function(w) chosen IsNot Nothing AndAlso w.Id = chosen.Id))
            ' The runs are loaded without the organisation filter used for definitions.
            _instances = Await _repo.ListInstancesAsync()
            _instanceGrid.DataSource = Nothing
            _instanceGrid.DataSource = _instances
            If _instanceGrid.Columns.Count > 0 Then
                ' Unlike the definition grid, these columns are indexed directly, so a missing
                ' property throws and ends up in the Catch below.
                For Each col In {"Id", "WorkflowId", "Status", "CurrentStepOrder", "CurrentStepName"}
                    _instanceGrid.Columns(col).Visible = False
                Next
                For Each h In {("WorkflowName", "流程"), ("TeamName", "团队"), ("Title", "标题"), ("CreatedByName", "发起人"),
                               ("CreatedAt", "发起时间"), ("CompletedAt", "完成时间"), ("StatusText", "状态"), ("CurrentStepText", "当前步骤")}
                    _instanceGrid.Columns(h.Item1).HeaderText = h.Item2
                Next
            End If
        Catch ex As Exception
            Logging.WriteError("刷新流程定义失败", ex)
            ' The full exception text is shown here, whereas the other handlers show only
            ' ex.Message.
            MessageBox.Show(Me, ex.ToString(), "流程定义", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Function

    Private Async Sub NewWorkflowClicked(sender As Object, e As EventArgs)
        If _orgCombo.SelectedIndex < 0 Then Return
        ' Uses the same offset rule as RefreshAllAsync, so the "all organisations" entry maps to
        ' -1 and is rejected on the next line.
        Dim selIdx = If(_session.IsSuperAdmin, _orgCombo.SelectedIndex - 1, _orgCombo.SelectedIndex)
        If selIdx < 0 OrElse selIdx >= _session.Organizations.Count Then Return
        Dim org = _session.Organizations(selIdx)
        ' For non-super admins, the admin role alone is not enough: the user must be this
        ' organisation's admin user or its creator.
        If Not _session.IsSuperAdmin AndAlso org.AdminUserId <> _session.UserId AndAlso org.CreatedBy <> _session.UserId Then
            MessageBox.Show(Me, "只有组织管理员或组织创建者可以新建流程。", "流程定义", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' Nothing as the workflow id opens the designer for a new definition; the list reloads
        ' only when the dialog returns OK.
        Using dlg As New WorkflowDesignForm(_auth, _repo, _session, org.Id, Nothing)
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                Await RefreshAllAsync()
            End If
        End Using
    End Sub

    Private Async Sub EditWorkflowClicked(sender As Object, e As EventArgs)
        Dim wf = SelectedWorkflow()
        If wf Is Nothing Then Return
        ' The designer receives the workflow's own OrgId, not the combo's organisation, which
        ' matters when "all organisations" is selected.
        Using dlg As New WorkflowDesignForm(_auth, _repo, _session, wf.OrgId, wf.Id)
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                Await RefreshAllAsync()
            End If
        End Using
    End Sub

    Private Async Sub DeleteWorkflowClicked(sender As Object, e As EventArgs)
        Dim wf = SelectedWorkflow()
        If wf Is Nothing Then Return
        ' Nothing happens unless the user answers Yes; the message warns that the workflow's
        ' transactions go with it.
        If MessageBox.Show(Me, "删除该流程及其事务？", "流程", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then Return
        Try
            Await _repo.DeleteWorkflowAsync(wf.Id)
            Await RefreshAllAsync()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "流程", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Async Sub RefreshClicked(sender As Object, e As EventArgs)
        Await RefreshAllAsync()
    End Sub

    Private Async Sub NewInstanceClicked(sender As Object, e As EventArgs)
        Dim wf = TryCast(_workflowCombo.SelectedItem, WorkflowInfo)
        If wf Is Nothing Then Return
        Try
            ' The title is passed as typed, and may be empty. The box is cleared only after
            ' success, so a failed attempt keeps the text for another try.
            Await _repo.CreateInstanceAsync(wf.Id, _titleBox.Text)
            _titleBox.Clear()
            Await RefreshAllAsync()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "流程", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub TableClicked(sender As Object, e As EventArgs)
        Dim item = SelectedInstance()
        If item Is Nothing Then Return
        ' Both the table and log dialogs are modal and trigger no refresh when they close.
        Using dlg As New WorkflowTableForm(_repo, item, _session)
            dlg.ShowDialog(Me)
        End Using
    End Sub

    Private Sub LogsClicked(sender As Object, e As EventArgs)
        Dim item = SelectedInstance()
        If item Is Nothing Then Return
        Using dlg As New WorkflowLogsForm(_repo, item)
            dlg.ShowDialog(Me)
        End Using
    End Sub

    Private Async Sub CompleteStepClicked(sender As Object, e As EventArgs)
        Dim item = SelectedInstance()
        If item Is Nothing Then Return
        Try
            ' True means the last step was completed and the run closed.
            Dim finished = Await _repo.CompleteStepAsync(item.Id)
            MessageBox.Show(Me, If(finished, "流程已完成。", "已进入下一步骤。"), "流程", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' The reload brings the lower grid's status and current-step columns up to date.
            Await RefreshAllAsync()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "流程", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Async Sub AddNoteClicked(sender As Object, e As EventArgs)
        Dim item = SelectedInstance()
        If item Is Nothing Then Return
        Using dlg As New PromptForm("添加记录", "操作内容")
            ' Returning inside Using still disposes the dialog. A note added successfully triggers
            ' no refresh, since the grid shows no log data.
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                Await _repo.AddLogAsync(item.Id, dlg.Value)
            Catch ex As Exception
                MessageBox.Show(Me, ex.Message, "流程", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

End Class
