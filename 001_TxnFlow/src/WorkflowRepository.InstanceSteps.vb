' Creates workflow instances and reads an instance's current step, with the workflow and instance
' lookups limited to organizations that own a team in the TeamIdsSql list. CreateInstanceAsync
' checks that the workflow is active and visible, then inserts the instance at step 1 with
' created_by set to _me. GetCurrentStepAsync loads the instance, its workflow and the step
' matching current_step_order into a WorkflowStepInfo. LoadAssigneesAsync then fills that same
' object with the step's users and teams. Neither helper opens a connection; the caller passes one
' in.
Imports System.Text.Json
Imports TxnFlow.Data

Partial Public NotInheritable Class WorkflowRepository

    ' ---------------- 流程事务 ----------------
    Public Async Function CreateInstanceAsync(workflowId As Long, title As String) As Task(Of Long)
        ' An empty or whitespace-only title is rejected before any connection is opened, and the
        ' stored title is trimmed.
        If String.IsNullOrWhiteSpace(title) Then Throw New InvalidOperationException("请填写流程事务标题。")
        Using conn = Await OpenAsync()
            Dim teamObj As Object
            ' The lookup returns the workflow's own team_id, which becomes the instance's team; a
            ' missing, inactive or out-of-scope workflow yields no row.
            Using chk As New MySqlCommand("SELECT team_id FROM workflows WHERE id=@id AND is_active=1 AND org_id IN (SELECT org_id FROM teams WHERE id IN (" & TeamIdsSql() & "))", conn, Nothing)
                chk.Parameters.AddWithValue("@id", workflowId)
                teamObj = Await chk.ExecuteScalarAsync()
                ' ExecuteScalar gives Nothing when no row matches and DBNull when team_id is NULL,
                ' and both are reported as unavailable.
                If teamObj Is Nothing OrElse teamObj Is DBNull.Value Then Throw New InvalidOperationException("流程不存在或无权使用。")
                ' The instance's org_id is copied from the workflow by subquery, and a new
                ' instance always starts at step order 1.
                Using cmd As New MySqlCommand("INSERT INTO workflow_instances (workflow_id,team_id,org_id,title,created_by,current_step_order) VALUES (@wf,@team,(SELECT org_id FROM workflows WHERE id=@wf),@title,@user,1)", conn, Nothing)
                    cmd.Parameters.AddWithValue("@wf", workflowId)
                    cmd.Parameters.AddWithValue("@team", Convert.ToInt64(teamObj))
                    cmd.Parameters.AddWithValue("@title", title.Trim())
                    cmd.Parameters.AddWithValue("@user", _me)
                    Await cmd.ExecuteNonQueryAsync()
                    ' LastInsertedId is the auto-increment id of the row just inserted on this
                    ' connection.
                    Return cmd.LastInsertedId
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Throws if the instance is absent, outside the caller's organizations or already completed;
    ''' otherwise returns the step at the instance's current order.
    ''' </summary>
    Private Async Function GetCurrentStepAsync(conn As MySqlConnection, instanceId As Long) As Task(Of WorkflowStepInfo)
        Dim stepInfo As WorkflowStepInfo
        ' The LEFT JOIN keeps the instance even when no step exists at current_step_order. In that
        ' case Id becomes 0, Name is empty, all three flags are False and AffectedData falls back
        ' to "流程表格". Columns are read by position, so the SELECT order must match the indexes
        ' below.
        Using cmd As New MySqlCommand("SELECT i.status,i.current_step_order,i.workflow_id,s.id,s.name,s.can_create_table,s.can_review_table,s.can_print,s.affected_data,s.affected_variables,w.table_columns FROM workflow_instances i INNER JOIN workflows w ON w.id=i.workflow_id LEFT JOIN workflow_steps s ON s.workflow_id=i.workflow_id AND s.step_order=i.current_step_order WHERE i.id=@id AND i.org_id IN (SELECT org_id FROM teams WHERE id IN (" & TeamIdsSql() & "))", conn, Nothing)
            cmd.Parameters.AddWithValue("@id", instanceId)
            Using rd = Await cmd.ExecuteReaderAsync()
                If Not Await rd.ReadAsync() Then Throw New InvalidOperationException("流程事务不存在或无权访问。")
                If Convert.ToString(rd.GetValue(0)) = "completed" Then Throw New InvalidOperationException("流程已经完成。")
                stepInfo = New WorkflowStepInfo() With {
                    .WorkflowId = Convert.ToInt64(rd.GetValue(2)),
                    .StepOrder = Convert.ToInt32(rd.GetValue(1)),
                    .Id = If(rd.IsDBNull(3), 0L, Convert.ToInt64(rd.GetValue(3))),
                    .Name = If(rd.IsDBNull(4), "", Convert.ToString(rd.GetValue(4))),
                    .CanCreateTable = Not rd.IsDBNull(5) AndAlso Convert.ToInt32(rd.GetValue(5)) = 1,
                    .CanReviewTable = Not rd.IsDBNull(6) AndAlso Convert.ToInt32(rd.GetValue(6)) = 1,
                    .CanPrint = Not rd.IsDBNull(7) AndAlso Convert.ToInt32(rd.GetValue(7)) = 1,
                    .AffectedData = If(rd.IsDBNull(8), "流程表格", Convert.ToString(rd.GetValue(8))),
                    .TableColumns = If(rd.IsDBNull(10), "", Convert.ToString(rd.GetValue(10)))
                }
                ' affected_variables may be a JSON string array or a plain list split on CR, LF or
                ' commas. For example, "a, b,,c" becomes a, b, c.
                Dim affectedValue = If(rd.IsDBNull(9), "", Convert.ToString(rd.GetValue(9)))
                If Not String.IsNullOrWhiteSpace(affectedValue) Then
                    Try
                        Dim variables = JsonSerializer.Deserialize(Of List(Of String))(affectedValue)
                        ' A JSON literal null deserializes to Nothing and adds nothing, while JSON
                        ' that is not a string array throws and takes the split path.
                        If variables IsNot Nothing Then stepInfo.AffectedVariables.AddRange(variables)
                    Catch
                        ' Any parse failure falls back to splitting on CR, LF and commas, trimming
                        ' each item and dropping empties.
                        stepInfo.AffectedVariables.AddRange(affectedValue.Split(New Char() {ChrW(13), ChrW(10), ","c}).Select(Function(x) x.Trim()).Where(Function(x) x.Length > 0))
                    End Try
                End If
            End Using
        End Using
        Return stepInfo
    End Function

    ''' <summary>
    ''' Appends to currentStep without clearing it, so a second call on the same object adds every
    ''' row again; the same object is returned.
    ''' </summary>
    Private Async Function LoadAssigneesAsync(conn As MySqlConnection, currentStep As WorkflowStepInfo) As Task(Of WorkflowStepInfo)
        Using cmd As New MySqlCommand("SELECT u.id,u.display_name FROM workflow_step_users su INNER JOIN users u ON u.id=su.user_id WHERE su.step_id=@step ORDER BY u.id", conn, Nothing)
            cmd.Parameters.AddWithValue("@step", currentStep.Id)
            Using rd = Await cmd.ExecuteReaderAsync()
                Do While Await rd.ReadAsync()
                    currentStep.AssigneeIds.Add(Convert.ToInt64(rd.GetValue(0)))
                    ' Names are joined with "、" in id order. For example, users 3 "A" and 7 "B"
                    ' give "A、B" with AssigneeIds 3, 7.
                    If currentStep.AssigneeNames.Length > 0 Then currentStep.AssigneeNames &= "、"
                    currentStep.AssigneeNames &= Convert.ToString(rd.GetValue(1))
                Loop
            End Using
            ' The user reader is disposed before this query runs, because a MySQL connection
            ' allows only one open reader at a time.
            Using cmdTeam As New MySqlCommand("SELECT t.id,t.name FROM workflow_step_teams st INNER JOIN teams t ON t.id=st.team_id WHERE st.step_id=@step ORDER BY t.name", conn, Nothing)
                cmdTeam.Parameters.AddWithValue("@step", currentStep.Id)
                Using rd = Await cmdTeam.ExecuteReaderAsync()
                    Do While Await rd.ReadAsync()
                        ' Teams are ordered by name rather than id, and TeamIds follow the same
                        ' order as TeamNames.
                        currentStep.TeamIds.Add(Convert.ToInt64(rd.GetValue(0)))
                        If currentStep.TeamNames.Length > 0 Then currentStep.TeamNames &= "、"
                        currentStep.TeamNames &= Convert.ToString(rd.GetValue(1))
                    Loop
                End Using
            End Using
        End Using
        Return currentStep
    End Function

End Class
