' Reads workflow data from MySQL: the table columns of an instance's current step, an instance's
' log history, and the list of active workflows. Each public method opens its own connection
' through OpenAsync and disposes it with Using, so no connection is shared between calls. Rows are
' mapped into WorkflowLogInfo and WorkflowInfo objects, with database nulls becoming empty strings
' or zero.
Imports TxnFlow.Data

Partial Public NotInheritable Class WorkflowRepository

    Public Async Function GetTableColumnsAsync(instanceId As Long) As Task(Of String)
        Using conn = Await OpenAsync()
            ' The step lookup reuses this open connection, and the result is taken from whatever
            ' step GetCurrentStepAsync returns.
            Dim currentStep = Await GetCurrentStepAsync(conn, instanceId)
            Return currentStep.TableColumns
        End Using
    End Function

    Public Async Function ListLogsAsync(instanceId As Long) As Task(Of List(Of WorkflowLogInfo))
        Dim list As New List(Of WorkflowLogInfo)
        Using conn = Await OpenAsync()
            ' Inner joins drop any log whose step or user row is missing. The nested IN filter
            ' keeps only instances whose organization owns a team listed by TeamIdsSql, so any
            ' other instance yields an empty list rather than an error. Rows are ordered by
            ' ascending log id.
            Using cmd As New MySqlCommand("SELECT s.name,u.display_name,l.action,l.note,l.created_at FROM workflow_logs l INNER JOIN workflow_steps s ON s.id=l.step_id INNER JOIN users u ON u.id=l.user_id WHERE l.instance_id=@id AND l.instance_id IN (SELECT id FROM workflow_instances WHERE org_id IN (SELECT org_id FROM teams WHERE id IN (" & TeamIdsSql() & "))) ORDER BY l.id", conn, Nothing)
                cmd.Parameters.AddWithValue("@id", instanceId)
                Using rdr = Await cmd.ExecuteReaderAsync()
                    Do While Await rdr.ReadAsync()
                        ' Only a NULL note is guarded and becomes an empty string; the other
                        ' columns are converted directly.
                        list.Add(New WorkflowLogInfo With {
                        .StepName = Convert.ToString(rdr.GetValue(0)),
                        .UserName = Convert.ToString(rdr.GetValue(1)),
                        .Action = Convert.ToString(rdr.GetValue(2)),
                        .Note = If(rdr.IsDBNull(3), "", Convert.ToString(rdr.GetValue(3))),
                        .CreatedAt = Convert.ToDateTime(rdr.GetValue(4))
                    })
                    Loop
                End Using
            End Using
        End Using
        Return list
    End Function

#Region " -- Private: connection & helpers -- "

    ''' <summary>
    ''' Returns an already opened connection that the caller owns and must dispose.
    ''' </summary>
    Private Async Function OpenAsync() As Task(Of MySqlConnection)
        Dim conn As New MySqlConnection(_connectionString)
        Await conn.OpenAsync()
        Return conn
    End Function

#End Region

#Region " -- Workflow queries -- "

    Public Async Function ListWorkflowsAsync(orgId As Long) As Task(Of List(Of WorkflowInfo))
        Dim list As New List(Of WorkflowInfo)
        ' LEFT JOINs with IFNULL keep workflows whose team or organization row is missing, giving
        ' empty names, and step_count is counted per workflow by the subquery.
        Dim sql = "SELECT w.id,w.name,w.team_id,IFNULL(t.name,'') AS team_name,w.org_id,IFNULL(o.name,'') AS org_name,w.created_at,cu.display_name AS creator_name,w.table_columns,(SELECT COUNT(*) FROM workflow_steps s WHERE s.workflow_id=w.id) AS step_count FROM workflows w LEFT JOIN teams t ON t.id=w.team_id LEFT JOIN organizations o ON o.id=w.org_id LEFT JOIN users cu ON cu.id=w.created_by WHERE w.is_active=1"
        ' An orgId of zero or less skips this filter, so active workflows of every organization
        ' are listed.
        If orgId > 0 Then sql &= " AND w.org_id=@org"
        sql &= " ORDER BY w.id DESC"
        Using conn = Await OpenAsync()
            Using cmd As New MySqlCommand(sql, conn, Nothing)
                If orgId > 0 Then cmd.Parameters.AddWithValue("@org", orgId)
                Using rdr = Await cmd.ExecuteReaderAsync()
                    Do While Await rdr.ReadAsync()
                        ' A NULL team_id maps to 0, and a missing creator or table_columns maps to
                        ' an empty string.
                        list.Add(New WorkflowInfo With {
                        .Id = Convert.ToInt64(rdr.GetValue(0)),
                        .Name = Convert.ToString(rdr.GetValue(1)),
                        .TeamId = If(rdr.IsDBNull(2), 0L, Convert.ToInt64(rdr.GetValue(2))),
                        .TeamName = Convert.ToString(rdr.GetValue(3)),
                        .OrgId = Convert.ToInt64(rdr.GetValue(4)),
                        .OrgName = Convert.ToString(rdr.GetValue(5)),
                        .CreatedAt = Convert.ToDateTime(rdr.GetValue(6)),
                        .CreatedByName = If(rdr.IsDBNull(7), "", Convert.ToString(rdr.GetValue(7))),
                        .TableColumns = If(rdr.IsDBNull(8), "", Convert.ToString(rdr.GetValue(8))),
                        .StepCount = Convert.ToInt32(rdr.GetValue(9))
                    })
                    Loop
                End Using
            End Using
        End Using
        Return list
    End Function

#End Region

End Class
