' Reads, adds and reviews the data-table rows attached to a workflow instance, and reports whether
' the current step allows printing. Each row stores its fields as a JSON object of string pairs.
' The add, review and print methods share one sequence: load the instance's current step, load its
' assignees, run EnsureCanOperate, then check the step's own permission flag. Writes record _me as
' the creator or reviewer.
Imports TxnFlow.Data

Partial Public NotInheritable Class WorkflowRepository

#Region " GetTableRowsAsync "

    ''' <summary>
    ''' Returns the instance's rows in id order. If the instance does not belong to an org of the
    ''' current user's teams, the result is an empty list rather than an exception.
    ''' </summary>
    Public Async Function GetTableRowsAsync(instanceId As Long) As Task(Of List(Of WorkflowTableRowInfo))
        Dim rows As New List(Of WorkflowTableRowInfo)
        Using conn = Await OpenAsync()
            ' The instance id is passed as a parameter, while the team-id list from TeamIdsSql is
            ' concatenated into the SQL text. The nested subqueries limit results to instances
            ' whose org matches one of those teams.
            Using cmd As New MySqlCommand(
                "SELECT r.id,r.data_json,r.status,r.created_at," &
                "cu.display_name,rv.display_name " &
                "FROM workflow_table_rows r " &
                "LEFT JOIN users cu ON cu.id=r.created_by " &
                "LEFT JOIN users rv ON rv.id=r.reviewed_by " &
                "WHERE r.instance_id=@id " &
                "AND r.instance_id IN (SELECT id FROM workflow_instances " &
                "WHERE org_id IN (SELECT org_id FROM teams WHERE id IN (" & TeamIdsSql() & "))) " &
                "ORDER BY r.id", conn, Nothing)
                cmd.Parameters.AddWithValue("@id", instanceId)
                Using reader = Await cmd.ExecuteReaderAsync()
                    Do While Await reader.ReadAsync()
                        ' Both user joins are LEFT JOINs, so a row with no reviewer yet, or with
                        ' no matching user, yields NULL; those names become "".
                        Dim row As New WorkflowTableRowInfo With {
                            .Id = Convert.ToInt64(reader.GetValue(0)),
                            .Status = Convert.ToString(reader.GetValue(2)),
                            .CreatedAt = Convert.ToDateTime(reader.GetValue(3)),
                            .CreatedByName = If(reader.IsDBNull(4), "", Convert.ToString(reader.GetValue(4))),
                            .ReviewedByName = If(reader.IsDBNull(5), "", Convert.ToString(reader.GetValue(5)))
                        }
                        ' Invalid JSON is swallowed, so the row is still returned with its Data
                        ' left unset. A JSON literal null deserializes to Nothing and also leaves
                        ' Data unset.
                        Try
                            Dim parsed = System.Text.Json.JsonSerializer.Deserialize(Of Dictionary(Of String, String))(Convert.ToString(reader.GetValue(1)))
                            If parsed IsNot Nothing Then row.Data = parsed
                        Catch
                        End Try
                        rows.Add(row)
                    Loop
                End Using
            End Using
        End Using
        Return rows
    End Function

#End Region

#Region " AddTableRowAsync "

    Public Async Function AddTableRowAsync(instanceId As Long,
                                      data As Dictionary(Of String, String)) As Task
        Using conn = Await OpenAsync()
            ' LoadAssigneesAsync returns the step that the later checks use, so it must run before
            ' EnsureCanOperate and the CanCreateTable test.
            Dim [step] = Await GetCurrentStepAsync(conn, instanceId)
            [step] = Await LoadAssigneesAsync(conn, [step])
            EnsureCanOperate([step])
            If Not [step].CanCreateTable Then
                Throw New InvalidOperationException("当前步骤没有新建表格权限。")
            End If
            Dim json = System.Text.Json.JsonSerializer.Serialize(data)
            Using cmd As New MySqlCommand(
                "INSERT INTO workflow_table_rows (instance_id,step_id,data_json,created_by)" &
                " VALUES (@inst,@step,@data,@user)", conn, Nothing)
                cmd.Parameters.AddWithValue("@inst", instanceId)
                ' The row is stamped with the step that is current at insert time.
                cmd.Parameters.AddWithValue("@step", [step].Id)
                cmd.Parameters.AddWithValue("@data", json)
                cmd.Parameters.AddWithValue("@user", _me)
                Await cmd.ExecuteNonQueryAsync()
            End Using
        End Using
    End Function

#End Region

#Region " ReviewTableRowAsync "

    Public Async Function ReviewTableRowAsync(instanceId As Long,
                                         rowId As Long,
                                         approve As Boolean) As Task
        Using conn = Await OpenAsync()
            Dim [step] = Await GetCurrentStepAsync(conn, instanceId)
            [step] = Await LoadAssigneesAsync(conn, [step])
            EnsureCanOperate([step])
            If Not [step].CanReviewTable Then
                Throw New InvalidOperationException("当前步骤没有审核表格权限。")
            End If
            ' The status='pending' condition allows each row to be reviewed only once. A repeat
            ' review, or a row id from another instance, updates zero rows.
            Using cmd As New MySqlCommand(
                "UPDATE workflow_table_rows" &
                " SET status=@status,reviewed_by=@user,reviewed_at=NOW()" &
                " WHERE id=@row AND instance_id=@inst AND status='pending'", conn, Nothing)
                ' When approve is True the status becomes "approved"; when it is False the status
                ' becomes "rejected".
                cmd.Parameters.AddWithValue("@status", If(approve, "approved", "rejected"))
                cmd.Parameters.AddWithValue("@user", _me)
                cmd.Parameters.AddWithValue("@row", rowId)
                cmd.Parameters.AddWithValue("@inst", instanceId)
                If Await cmd.ExecuteNonQueryAsync() = 0 Then
                    Throw New InvalidOperationException("该行不存在或已审核。")
                End If
            End Using
        End Using
    End Function

#End Region

#Region " Print "

    ''' <summary>检查当前用户是否有打印权限（基于当前步骤的 can_print）。</summary>
    Public Async Function GetPrintPermissionAsync(instanceId As Long) As Task(Of Boolean)
        Using conn = Await OpenAsync()
            Dim [step] = Await GetCurrentStepAsync(conn, instanceId)
            [step] = Await LoadAssigneesAsync(conn, [step])
            ' EnsureCanOperate runs before the super-admin check, so it can still throw for a
            ' super admin. Once it passes, a super admin gets True even when CanPrint is False.
            EnsureCanOperate([step])
            Return [step].CanPrint OrElse _session.IsSuperAdmin
        End Using
    End Function

#End Region

End Class
