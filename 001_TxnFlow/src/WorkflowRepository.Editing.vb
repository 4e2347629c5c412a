' Lets an administrator edit and delete workflows, limited to workflows whose org belongs to one
' of the caller's teams through TeamIdsSql. The update rewrites the workflow row, then deletes
' every existing step together with its user and team links, and reinserts the submitted steps in
' list order. All of this runs in one transaction, so if any statement throws, nothing is
' committed. Deletion is a single scoped statement with no transaction.
Imports TxnFlow.Data

Partial Public NotInheritable Class WorkflowRepository
    ''' <summary>更新流程及其步骤。</summary>
    Public Async Function UpdateWorkflowAsync(workflowId As Long, name As String, tableColumns As String,
                                              steps As List(Of WorkflowStepDraft)) As Task
        EnsureAdmin()
        If String.IsNullOrWhiteSpace(name) Then Throw New InvalidOperationException("请填写流程名称。")
        If steps.Count = 0 Then Throw New InvalidOperationException("请至少添加一个步骤。")
        Using conn = Await OpenAsync(), tx = conn.BeginTransaction()
            Using cmd = New MySqlCommand("UPDATE workflows SET name=@name,table_columns=@cols " &
                "WHERE id=@id AND org_id IN (SELECT org_id FROM teams WHERE id IN (" & TeamIdsSql() & "))", conn, tx)
                cmd.Parameters.AddWithValue("@name", name.Trim())
                cmd.Parameters.AddWithValue("@cols", If(tableColumns, "").Trim())
                cmd.Parameters.AddWithValue("@id", workflowId)
                Dim affected = Await cmd.ExecuteNonQueryAsync()
                If affected = 0 Then Throw New InvalidOperationException("流程不存在或无权修改。")
            End Using
            ' The link rows go first because they find their steps through workflow_steps. If the
            ' steps were deleted before them, this subquery would match nothing and the links
            ' would stay behind.
            Using d1 = New MySqlCommand("DELETE FROM workflow_step_users WHERE step_id IN (SELECT id FROM workflow_steps WHERE workflow_id=@wf)", conn, tx)
                d1.Parameters.AddWithValue("@wf", workflowId) : Await d1.ExecuteNonQueryAsync()
            End Using
            Using d2 = New MySqlCommand("DELETE FROM workflow_step_teams WHERE step_id IN (SELECT id FROM workflow_steps WHERE workflow_id=@wf)", conn, tx)
                d2.Parameters.AddWithValue("@wf", workflowId) : Await d2.ExecuteNonQueryAsync()
            End Using
            Using d3 = New MySqlCommand("DELETE FROM workflow_steps WHERE workflow_id=@wf", conn, tx)
                d3.Parameters.AddWithValue("@wf", workflowId) : Await d3.ExecuteNonQueryAsync()
            End Using
            ' The position in the submitted list decides the order, so the third draft is saved
            ' with step_order 3.
            Dim order = 1
            For Each st In steps
                Dim stepId As Long
                Using cmd = New MySqlCommand("INSERT INTO workflow_steps (workflow_id,step_order,name,can_create_table,can_review_table,can_print,affected_data,affected_variables) " &
                                             "VALUES (@wf,@order,@name,@create,@review,@print,@data,@vars)", conn, tx)
                    cmd.Parameters.AddWithValue("@wf", workflowId)
                    cmd.Parameters.AddWithValue("@order", order)
                    cmd.Parameters.AddWithValue("@name", st.Name.Trim())
                    cmd.Parameters.AddWithValue("@create", If(st.CanCreateTable, 1, 0))
                    cmd.Parameters.AddWithValue("@review", If(st.CanReviewTable, 1, 0))
                    cmd.Parameters.AddWithValue("@print", If(st.CanPrint, 1, 0))
                    ' A blank AffectedData is stored as the default "流程表格" rather than as an empty
                    ' value.
                    cmd.Parameters.AddWithValue("@data", If(String.IsNullOrWhiteSpace(st.AffectedData), "流程表格", st.AffectedData.Trim()))
                    ' The variables are saved as a single text value. For example, "a" and "b"
                    ' become "a", a newline, then "b".
                    cmd.Parameters.AddWithValue("@vars", String.Join(Environment.NewLine, st.AffectedVariables))
                    ' The new step's generated id is read right after the insert, and both link
                    ' loops below use it as their step_id.
                    Await cmd.ExecuteNonQueryAsync() : stepId = cmd.LastInsertedId
                End Using
                For Each uid In st.UserIds
                    Using cmd = New MySqlCommand("INSERT INTO workflow_step_users (step_id,user_id) VALUES (@step,@user)", conn, tx)
                        cmd.Parameters.AddWithValue("@step", stepId) : cmd.Parameters.AddWithValue("@user", uid) : Await cmd.ExecuteNonQueryAsync()
                    End Using
                Next
                For Each tid In st.TeamIds
                    Using cmd = New MySqlCommand("INSERT INTO workflow_step_teams (step_id,team_id) VALUES (@step,@team)", conn, tx)
                        cmd.Parameters.AddWithValue("@step", stepId) : cmd.Parameters.AddWithValue("@team", tid) : Await cmd.ExecuteNonQueryAsync()
                    End Using
                Next
                order += 1
            Next
            ' Commit is reached only after every insert succeeds. An exception before this point
            ' leaves the transaction uncommitted when the Using block ends.
            tx.Commit()
        End Using
    End Function

    ''' <summary>删除流程。</summary>
    Public Async Function DeleteWorkflowAsync(workflowId As Long) As Task
        EnsureAdmin()
        Using conn = Await OpenAsync(),
                cmd = New MySqlCommand("DELETE FROM workflows WHERE id=@id AND org_id IN (SELECT org_id FROM teams WHERE id IN (" & TeamIdsSql() & "))", conn, Nothing)
            cmd.Parameters.AddWithValue("@id", workflowId)
            Dim n = Await cmd.ExecuteNonQueryAsync()
            ' Zero rows means the id does not exist or lies outside the caller's teams.
            If n = 0 Then Throw New InvalidOperationException("流程不存在或无权删除。")
        End Using
    End Function
End Class
