' Records work on the current step of a workflow instance: it adds a free-text operation note,
' completes the step, or reads the step with its assignees. Each public method opens its own
' connection, fetches the current step and loads its assignees onto it. The two writing methods
' pass that step to EnsureCanOperate before they write anything. Completing a step writes a log
' row and then either advances the instance or marks it completed. On completion it also marks the
' linked task done, and these statements share one transaction that is committed at the end.
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports TxnFlow.Data

Partial Public NotInheritable Class WorkflowRepository
    Public Async Function AddLogAsync(instanceId As Long, note As String) As Task
        ' A blank or whitespace-only note is rejected before any connection opens, and the trimmed
        ' note is the text stored in both logs.
        If String.IsNullOrWhiteSpace(note) Then Throw New InvalidOperationException("请填写操作内容。")
        Using connection = Await OpenAsync()
            Dim [step] = Await GetCurrentStepAsync(connection, instanceId)
            ' The step returned with its assignees replaces the fetched one, so the check below
            ' sees who is assigned.
            [step] = Await LoadAssigneesAsync(connection, [step])
            EnsureCanOperate([step])

            Using command As New MySqlCommand("INSERT INTO workflow_logs (instance_id,step_id,user_id,action,note) VALUES (@inst,@step,@user,'operate',@note)", connection, Nothing)
                command.Parameters.AddWithValue("@inst", instanceId)
                command.Parameters.AddWithValue("@step", [step].Id)
                command.Parameters.AddWithValue("@user", _me)
                command.Parameters.AddWithValue("@note", note.Trim())
                Await command.ExecuteNonQueryAsync()
            End Using
            Await LogToTaskAsync(connection, instanceId, $"流程操作：{note.Trim()}")
        End Using
    End Function

    Public Async Function CompleteStepAsync(instanceId As Long) As Task(Of Boolean)
        Using connection = Await OpenAsync()
            Using transaction = connection.BeginTransaction()
                Dim [step] = Await GetCurrentStepAsync(connection, instanceId)
                [step] = Await LoadAssigneesAsync(connection, [step])
                EnsureCanOperate([step])

                Using command As New MySqlCommand("INSERT INTO workflow_logs (instance_id,step_id,user_id,action,note) VALUES (@inst,@step,@user,'complete','完成步骤')", connection, transaction)
                    command.Parameters.AddWithValue("@inst", instanceId)
                    command.Parameters.AddWithValue("@step", [step].Id)
                    command.Parameters.AddWithValue("@user", _me)
                    Await command.ExecuteNonQueryAsync()
                End Using
                Await LogToTaskAsync(connection, instanceId, $"完成流程步骤：{[step].Name}")

                Dim maxStatement = "SELECT MAX(step_order) FROM workflow_steps WHERE workflow_id=@wf"
                Dim maxOrder As Integer
                Using command As New MySqlCommand(maxStatement, connection, transaction)
                    command.Parameters.AddWithValue("@wf", [step].WorkflowId)
                    ' If the workflow has no steps, MAX yields NULL and this conversion throws, so
                    ' no update is made.
                    maxOrder = Convert.ToInt32(Await command.ExecuteScalarAsync())
                End Using
                ' For steps ordered 1 to 3, finishing step 3 completes the instance, while
                ' finishing step 2 moves it to step 3. The >= test also treats any order past the
                ' maximum as the last step.
                Dim completes = [step].StepOrder >= maxOrder
                Using command As New MySqlCommand(If(
                        completes,
                        "UPDATE workflow_instances SET status='completed',completed_at=NOW() WHERE id=@id",
                        "UPDATE workflow_instances SET current_step_order=current_step_order+1 WHERE id=@id"), connection, transaction)
                    command.Parameters.AddWithValue("@id", instanceId)
                    Await command.ExecuteNonQueryAsync()
                End Using
                ' Only the final step touches the tasks table, and an instance with no linked task
                ' simply completes.
                If completes Then
                    Dim linkedTaskId = Await GetInstanceTaskIdAsync(connection, instanceId)
                    If linkedTaskId.HasValue Then
                        Using command As New MySqlCommand("UPDATE tasks SET status='done',completed_at=NOW(),last_processed_at=NOW() WHERE id=@task", connection, transaction)
                            command.Parameters.AddWithValue("@task", linkedTaskId.Value)
                            Await command.ExecuteNonQueryAsync()
                        End Using
                    End If
                End If
                ' Commit is reached only if every statement above succeeds. Otherwise the Using
                ' block disposes the uncommitted transaction, which rolls it back.
                transaction.Commit()
                ' True means the instance finished, and False means it advanced to the next step.
                Return completes
            End Using
        End Using
    End Function

    ''' <summary>
    ''' This read path runs no EnsureCanOperate check and opens no transaction.
    ''' </summary>
    Public Async Function GetCurrentStepInfoAsync(instanceId As Long) As Task(Of WorkflowStepInfo)
        Using connection = Await OpenAsync()
            Dim [step] = Await GetCurrentStepAsync(connection, instanceId)
            Return Await LoadAssigneesAsync(connection, [step])
        End Using
    End Function
End Class
