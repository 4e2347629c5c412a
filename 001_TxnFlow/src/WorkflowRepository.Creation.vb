' Creates a workflow and its ordered steps for an organisation in one MySQL transaction. After an
' admin check and basic validation, it inserts the workflows row, then for each draft step a
' workflow_steps row followed by its user and team assignment rows, each linked by the
' auto-increment id of the row before it. A failure before the commit, including a step rejected
' partway through the loop, leaves nothing saved; otherwise the caller receives the new workflow
' id.
Imports TxnFlow.Data

Partial Public NotInheritable Class WorkflowRepository
    Public Async Function CreateWorkflowAsync(orgId As Long, name As String, tableColumns As String, steps As List(Of WorkflowStepDraft)) As Task(Of Long)
        ' The admin check runs before any validation or database work, so a caller without rights
        ' is refused even when the input is also invalid.
        EnsureOrgAdmin(orgId)
        If String.IsNullOrWhiteSpace(name) Then Throw New InvalidOperationException("请填写流程名称。")
        If steps Is Nothing OrElse steps.Count = 0 Then Throw New InvalidOperationException("请至少添加一个步骤。")
        Using conn = Await OpenAsync()
            ' Every insert below shares this transaction; leaving the Using block without reaching
            ' Commit rolls back the workflow and any steps already written.
            Using tx = conn.BeginTransaction()
                Dim workflowId As Long
                ' The workflow belongs to its organisation's first team (the lowest undeleted id, the
                ' rule of GetDefaultTeamIdAsync); its runs take their team from it.
                Using cmd As New MySqlCommand("INSERT INTO workflows (org_id,team_id,name,table_columns,created_by) VALUES (@org,(SELECT MIN(id) FROM teams WHERE org_id=@org AND deleted_at IS NULL),@name,@cols,@user)", conn, tx)
                    cmd.Parameters.AddWithValue("@org", orgId)
                    cmd.Parameters.AddWithValue("@name", name.Trim())
                    ' A null column list is stored as an empty string rather than NULL.
                    cmd.Parameters.AddWithValue("@cols", If(tableColumns, "").Trim())
                    cmd.Parameters.AddWithValue("@user", _me)
                    Await cmd.ExecuteNonQueryAsync()
                    ' This id becomes the foreign key for every step row inserted below.
                    workflowId = cmd.LastInsertedId
                End Using
                ' Step order is 1-based and follows the list order, so three drafts get orders 1,
                ' 2 and 3.
                Dim order = 1
                For Each [step] In steps
                    ' Steps are checked only as they are reached, so a bad third step throws after
                    ' two steps were inserted, and the rollback discards them.
                    If String.IsNullOrWhiteSpace([step].Name) Then Throw New InvalidOperationException("步骤名称不能为空。")
                    If [step].UserIds.Count = 0 AndAlso [step].TeamIds.Count = 0 Then Throw New InvalidOperationException("每个步骤至少指定一个操作人或团队。")
                    Dim stepId As Long
                    Using cmd As New MySqlCommand("INSERT INTO workflow_steps (workflow_id,step_order,name,can_create_table,can_review_table,can_print,affected_data,affected_variables) VALUES (@wf,@order,@name,@create,@review,@print,@data,@vars)", conn, tx)
                        cmd.Parameters.AddWithValue("@wf", workflowId)
                        cmd.Parameters.AddWithValue("@order", order)
                        cmd.Parameters.AddWithValue("@name", [step].Name.Trim())
                        cmd.Parameters.AddWithValue("@create", If([step].CanCreateTable, 1, 0))
                        cmd.Parameters.AddWithValue("@review", If([step].CanReviewTable, 1, 0))
                        cmd.Parameters.AddWithValue("@print", If([step].CanPrint, 1, 0))
                        cmd.Parameters.AddWithValue("@data", If(String.IsNullOrWhiteSpace([step].AffectedData), "流程表格", [step].AffectedData.Trim()))
                        ' Variables are stored one per line; an empty list stores an empty string.
                        cmd.Parameters.AddWithValue("@vars", String.Join(Environment.NewLine, CType([step].AffectedVariables, IEnumerable(Of String))))
                        Await cmd.ExecuteNonQueryAsync()
                        stepId = cmd.LastInsertedId
                    End Using
                    For Each userId In [step].UserIds
                        Using cmd As New MySqlCommand("INSERT INTO workflow_step_users (step_id,user_id) VALUES (@step,@user)", conn, tx)
                            cmd.Parameters.AddWithValue("@step", stepId)
                            cmd.Parameters.AddWithValue("@user", userId)
                            Await cmd.ExecuteNonQueryAsync()
                        End Using
                    Next
                    For Each teamId In [step].TeamIds
                        Using cmd As New MySqlCommand("INSERT INTO workflow_step_teams (step_id,team_id) VALUES (@step,@team)", conn, tx)
                            cmd.Parameters.AddWithValue("@step", stepId)
                            cmd.Parameters.AddWithValue("@team", teamId)
                            Await cmd.ExecuteNonQueryAsync()
                        End Using
                    Next
                    order += 1
                Next
                ' The new id is returned only after the commit succeeds.
                tx.Commit()
                Return workflowId
            End Using
        End Using
    End Function
End Class
