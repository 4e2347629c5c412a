Imports TxnFlow.Data

Partial Public NotInheritable Class WorkflowRepository

    ''' <summary>
    ''' Builds the run list from a single query. A scalar subquery supplies the current step's name.
    ''' The INNER JOIN on teams drops any run whose team_id matches no team row, including a NULL
    ''' team_id.
    ''' </summary>
    Public Async Function ListInstancesAsync() As Task(Of List(Of WorkflowInstanceInfo))
        Dim list As New List(Of WorkflowInstanceInfo)()
        Using conn = Await OpenAsync()
            ' A run is listed when its organisation matches one of the user's teams. Newest runs
            ' come first.
            Using cmd As New MySqlCommand(
                "SELECT i.id,i.workflow_id,w.name,i.title,i.status,i.current_step_order,i.created_at,i.completed_at," &
                "t.name AS team_name,cu.display_name AS creator_name," &
                "(SELECT s.name FROM workflow_steps s WHERE s.workflow_id=i.workflow_id AND s.step_order=i.current_step_order) AS step_name " &
                "FROM workflow_instances i " &
                "INNER JOIN workflows w ON w.id=i.workflow_id " &
                "INNER JOIN teams t ON t.id=i.team_id " &
                "LEFT JOIN users cu ON cu.id=i.created_by " &
                "WHERE i.org_id IN (SELECT org_id FROM teams WHERE id IN (" & TeamIdsSql() & ")) " &
                "ORDER BY i.id DESC", conn, Nothing)
                ' Columns are read by position, so indices 0 to 10 below must stay in step with
                ' the SELECT list's order.
                Using rd = Await cmd.ExecuteReaderAsync()
                    Do While Await rd.ReadAsync()
                        ' A missing creator or a step order with no matching step becomes "".
                        list.Add(New WorkflowInstanceInfo With {
                            .Id = Convert.ToInt64(rd.GetValue(0)),
                            .WorkflowId = Convert.ToInt64(rd.GetValue(1)),
                            .WorkflowName = Convert.ToString(rd.GetValue(2)),
                            .Title = Convert.ToString(rd.GetValue(3)),
                            .Status = Convert.ToString(rd.GetValue(4)),
                            .CurrentStepOrder = Convert.ToInt32(rd.GetValue(5)),
                            .CreatedAt = Convert.ToDateTime(rd.GetValue(6)),
                            .CompletedAt = If(rd.IsDBNull(7), DirectCast(Nothing, DateTime?), Convert.ToDateTime(rd.GetValue(7))),
                            .TeamName = Convert.ToString(rd.GetValue(8)),
                            .CreatedByName = If(rd.IsDBNull(9), "", Convert.ToString(rd.GetValue(9))),
                            .CurrentStepName = If(rd.IsDBNull(10), "", Convert.ToString(rd.GetValue(10)))})
                    Loop
                End Using
            End Using
        End Using
        ' Empty when no run's organisation matches any of the user's teams.
        Return list
    End Function

    ''' <summary>
    ''' Starts a run tied to a task at step order 1. It copies the workflow's team_id, and a NULL
    ''' team is stored as NULL rather than refused.
    ''' </summary>
    Public Async Function CreateInstanceForTaskAsync(workflowId As Long, taskId As Long, title As String) As Task(Of Long)
        Using conn = Await OpenAsync()
            Dim teamObj As Object
            ' A workflow is usable when it is active and belongs to an organisation of any of the
            ' user's teams, not only the workflow's own team.
            Using tc As New MySqlCommand("SELECT team_id FROM workflows WHERE id=@id AND is_active=1 AND org_id IN (SELECT org_id FROM teams WHERE id IN (" & TeamIdsSql() & "))", conn, Nothing)
                tc.Parameters.AddWithValue("@id", workflowId)
                teamObj = Await tc.ExecuteScalarAsync()
                ' ExecuteScalar gives Nothing when no row matches, so missing, inactive and
                ' out-of-organisation workflows all end here. A matching row with a NULL team_id
                ' yields DBNull and carries on.
                If teamObj Is Nothing Then Throw New InvalidOperationException("流程不存在或无权使用。")
                ' The org_id subquery reads the workflow again, so the run's organisation always
                ' equals its workflow's. It runs without a transaction, so the check above and
                ' this insert are separate statements.
                Using cmd As New MySqlCommand(
                    "INSERT INTO workflow_instances (workflow_id,task_id,team_id,org_id,title,created_by,current_step_order) " &
                    "VALUES (@wf,@task,@team,(SELECT org_id FROM workflows WHERE id=@wf),@title,@user,1)", conn, Nothing)
                    cmd.Parameters.AddWithValue("@wf", workflowId)
                    cmd.Parameters.AddWithValue("@task", taskId)
                    ' The If needs both branches typed Object. DBNull stays DBNull; otherwise the
                    ' team id is boxed as Int64.
                    cmd.Parameters.AddWithValue("@team", If(teamObj Is DBNull.Value, DBNull.Value, DirectCast(Convert.ToInt64(teamObj), Object)))
                    ' title must not be Nothing, because Trim would throw.
                    cmd.Parameters.AddWithValue("@title", title.Trim())
                    cmd.Parameters.AddWithValue("@user", _me)
                    Await cmd.ExecuteNonQueryAsync()
                    ' LastInsertedId belongs to this INSERT on this connection.
                    Return cmd.LastInsertedId
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns Nothing both for an unknown run and for a run whose task_id is NULL.
    ''' </summary>
    Private Async Function GetInstanceTaskIdAsync(conn As MySqlConnection, instanceId As Long) As Task(Of Long?)
        ' Looks the run up by id only, with no team or organisation condition on the query.
        Using cmd As New MySqlCommand("SELECT task_id FROM workflow_instances WHERE id=@id", conn, Nothing)
            cmd.Parameters.AddWithValue("@id", instanceId)
            Dim taskIdValue = Await cmd.ExecuteScalarAsync()
            If taskIdValue Is Nothing OrElse taskIdValue Is DBNull.Value Then Return Nothing
            Return Convert.ToInt64(taskIdValue)
        End Using
    End Function

    ''' <summary>
    ''' Adds a 'workflow' progress entry to the run's linked task, recorded as the current user. The
    ''' lookup and the insert run one after the other on the caller's connection. The insert is
    ''' passed no transaction, so the entry is written on its own rather than with any transaction
    ''' the caller holds.
    ''' </summary>
    Private Async Function LogToTaskAsync(conn As MySqlConnection, instanceId As Long, note As String) As Task
        Dim taskId = Await GetInstanceTaskIdAsync(conn, instanceId)
        ' A run without a task, or an unknown run, writes no progress entry.
        If taskId Is Nothing Then Return
        ' The note is stored as given, with no trimming or length cut here.
        Using cmd As New MySqlCommand("INSERT INTO task_progress (task_id,user_id,action,note) VALUES (@task,@user,'workflow',@note)", conn, Nothing)
            cmd.Parameters.AddWithValue("@task", taskId.Value)
            cmd.Parameters.AddWithValue("@user", _me)
            cmd.Parameters.AddWithValue("@note", note)
            Await cmd.ExecuteNonQueryAsync()
        End Using
    End Function

End Class
