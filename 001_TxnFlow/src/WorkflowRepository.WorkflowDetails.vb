Imports TxnFlow.Data

Partial Public NotInheritable Class WorkflowRepository

    ''' <summary>
    ''' Fills only Id, Name, TeamId, OrgId and TableColumns. Team, organization and creator names
    ''' and the step count keep their defaults, unlike the rows ListWorkflowsAsync builds.
    ''' </summary>
    Public Async Function GetWorkflowAsync(workflowId As Long) As Task(Of WorkflowInfo)
        Using conn = Await OpenAsync()
            ' A workflow is visible only if it is active and its org contains one of the user's
            ' teams. A missing workflow and a forbidden one raise the same error.
            Using cmd = New MySqlCommand(
                "SELECT w.id,w.name,w.team_id,w.org_id,w.table_columns FROM workflows w " &
                "WHERE w.id=@id AND w.is_active=1 AND w.org_id IN (SELECT org_id FROM teams WHERE id IN (" & TeamIdsSql() & "))", conn, Nothing)
                cmd.Parameters.AddWithValue("@id", workflowId)
                Using rd As MySqlDataReader = Await cmd.ExecuteReaderAsync()
                    ' Only the first row is read. When there is no row, this throw is the only way
                    ' out of the method.
                    If Not Await rd.ReadAsync() Then
                        Throw New InvalidOperationException("流程不存在或无权修改。")
                    End If
                    ' A NULL team_id maps to 0 and a NULL table_columns maps to an empty string,
                    ' the same as in ListWorkflowsAsync.
                    Return New WorkflowInfo() With {
                        .Id = Convert.ToInt64(rd.GetValue(0)),
                        .Name = Convert.ToString(rd.GetValue(1)),
                        .TeamId = If(rd.IsDBNull(2), 0L, Convert.ToInt64(rd.GetValue(2))),
                        .OrgId = Convert.ToInt64(rd.GetValue(3)),
                        .TableColumns = If(rd.IsDBNull(4), "", Convert.ToString(rd.GetValue(4)))}
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Builds the steps in step_order, then fills each step's assignee and team id lists on the
    ''' same connection. An unknown workflow id gives an empty list rather than an error. WorkflowId
    ''' is copied from the argument, not read from the row.
    ''' </summary>
    Public Async Function GetWorkflowStepsAsync(workflowId As Long) As Task(Of List(Of WorkflowStepInfo))
        Dim result As New List(Of WorkflowStepInfo)
        Using conn = Await OpenAsync()
            Using cmd = New MySqlCommand(
                "SELECT id,step_order,name,can_create_table,can_review_table,can_print,affected_data,affected_variables FROM workflow_steps " &
                "WHERE workflow_id=@wf ORDER BY step_order", conn, Nothing)
                cmd.Parameters.AddWithValue("@wf", workflowId)
                Using rd As MySqlDataReader = Await cmd.ExecuteReaderAsync()
                    While Await rd.ReadAsync()
                        ' Each permission flag is True only when its column equals exactly 1, so 0
                        ' or 2 both read as False. A NULL affected_data falls back to the fixed
                        ' label 流程表格.
                        Dim [step] As New WorkflowStepInfo() With {
                            .Id = Convert.ToInt64(rd.GetValue(0)),
                            .WorkflowId = workflowId,
                            .StepOrder = Convert.ToInt32(rd.GetValue(1)),
                            .Name = Convert.ToString(rd.GetValue(2)),
                            .CanCreateTable = Convert.ToInt32(rd.GetValue(3)) = 1,
                            .CanReviewTable = Convert.ToInt32(rd.GetValue(4)) = 1,
                            .CanPrint = Convert.ToInt32(rd.GetValue(5)) = 1,
                            .AffectedData = If(rd.IsDBNull(6), "流程表格", Convert.ToString(rd.GetValue(6)))}
                        ' NULL and whitespace-only text both leave AffectedVariables with nothing
                        ' added.
                        Dim rawVar = If(rd.IsDBNull(7), "", Convert.ToString(rd.GetValue(7)))
                        If Not String.IsNullOrWhiteSpace(rawVar) Then
                            ' The column holds either a JSON string array or a plain list split on
                            ' CR, LF or commas. For example, "a, b\r\nc" gives a, b, c. Text that
                            ' starts with "[" but is not JSON is read as a plain list.
                            If rawVar.TrimStart().StartsWith("[") Then
                                Try
                                    ' Valid JSON whose elements are not strings, such as [1,2],
                                    ' makes Deserialize throw, so the fallback splits it into "[1"
                                    ' and "2]". A literal null deserializes to Nothing and adds
                                    ' nothing.
                                    Dim variables = Text.Json.JsonSerializer.Deserialize(Of List(Of String))(rawVar)
                                    If variables IsNot Nothing Then [step].AffectedVariables.AddRange(variables)
                                Catch
                                    [step].AffectedVariables.AddRange(
                                        rawVar.Split(New Char() {ChrW(13), ChrW(10), ","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(x) x.Trim()).Where(Function(x) x.Length > 0))
                                End Try
                            Else
                                ' Entries keep their order and any duplicates. Trimming removes
                                ' surrounding spaces, and entries left empty are dropped.
                                [step].AffectedVariables.AddRange(
                                    rawVar.Split(New Char() {ChrW(13), ChrW(10), ","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(x) x.Trim()).Where(Function(x) x.Length > 0))
                            End If
                        End If
                        result.Add([step])
                    End While
                End Using
            End Using
            ' These lookups run only after the step reader is disposed, because a MySQL connection
            ' allows one open reader at a time. Each step costs two extra queries.
            For Each [step] In result
                ' The query has no ORDER BY, so ids arrive in whatever order the database returns
                ' them. A step with no rows here keeps an empty AssigneeIds list.
                Using cmd = New MySqlCommand("SELECT user_id FROM workflow_step_users WHERE step_id=@step", conn, Nothing)
                    cmd.Parameters.AddWithValue("@step", [step].Id)
                    Using rd As MySqlDataReader = Await cmd.ExecuteReaderAsync()
                        While Await rd.ReadAsync()
                            [step].AssigneeIds.Add(Convert.ToInt64(rd.GetValue(0)))
                        End While
                    End Using
                End Using
                ' Team ids are loaded the same way, so a step with neither assignees nor teams
                ' ends with both lists empty.
                Using cmd = New MySqlCommand("SELECT team_id FROM workflow_step_teams WHERE step_id=@step", conn, Nothing)
                    cmd.Parameters.AddWithValue("@step", [step].Id)
                    Using rd As MySqlDataReader = Await cmd.ExecuteReaderAsync()
                        While Await rd.ReadAsync()
                            [step].TeamIds.Add(Convert.ToInt64(rd.GetValue(0)))
                        End While
                    End Using
                End Using
            Next
        End Using
        Return result
    End Function

End Class
