' Data access for workflows and table templates, scoped to the signed-in user's session. The
' constructor configures WebSocketRpc, builds the connection string and captures the session and
' user id that the later checks read. Each public method opens its own connection through
' OpenAsync and disposes it with Using. Workflow and team queries keep only rows whose org_id
' belongs to an organization of one of the session's teams. The Ensure guards throw
' InvalidOperationException before any database work.
Imports TxnFlow.Data

Partial Public NotInheritable Class WorkflowRepository
    Private ReadOnly _connectionString As String
    Private ReadOnly _session As UserSession
    ''' <summary>
    ''' Cached session user id, used in the permission checks and stored as created_by.
    ''' </summary>
    Private ReadOnly _me As Long

    Public Sub New(config As AppConfig, session As UserSession)
        ' Runs on every construction, passing the server URL, token and heartbeat interval to
        ' WebSocketRpc before the other fields are set.
        WebSocketRpc.Configure(config.Server.WebSocketUrl, config.Server.Token, config.Server.HeartbeatSeconds)
        _connectionString = config.BuildConnectionString()
        _session = session
        _me = session.UserId
    End Sub

    ''' <summary>
    ''' Builds the literal list for an SQL IN clause: teams {3, 7} give "3,7", and an empty team set
    ''' gives "0" so that "IN ()" is never produced.
    ''' </summary>
    Private Function TeamIdsSql() As String
        If _session.TeamIds.Count = 0 Then Return "0"
        Return String.Join(",", _session.TeamIds)
    End Function

    ''' <summary>
    ''' Super admins skip the check. Other users need orgId among their session organizations and
    ''' must be that organization's admin or creator.
    ''' </summary>
    Private Sub EnsureOrgAdmin(orgId As Long)
        If Not _session.IsSuperAdmin Then
            Dim org = _session.Organizations.FirstOrDefault(Function(p) p.Id = orgId)
            If org Is Nothing Then Throw New InvalidOperationException("请选择当前账号所属的组织。")
            If org.AdminUserId <> _me AndAlso org.CreatedBy <> _me Then
                Throw New InvalidOperationException("只有组织管理员或组织创建者可以新建流程。")
            End If
        End If
    End Sub

    Private Sub EnsureAdmin()
        ' Passes when the session has either the admin flag or the super admin flag.
        If Not _session.IsAdmin AndAlso Not _session.IsSuperAdmin Then
            Throw New InvalidOperationException("只有管理员可以管理流程。")
        End If
    End Sub

    Private Sub EnsureCanOperate(currentStep As WorkflowStepInfo)
        ' A step id of 0 is treated as no current step. Otherwise the user passes as super admin,
        ' as a listed assignee, or by sharing at least one team with the step.
        If currentStep.Id = 0 Then Throw New InvalidOperationException("当前步骤不存在。")
        If _session.IsSuperAdmin OrElse currentStep.AssigneeIds.Contains(_me) OrElse currentStep.TeamIds.Any(Function(t) _session.TeamIds.Contains(t)) Then Return
        Throw New InvalidOperationException("当前账号不是该步骤指定的操作人。")
    End Sub

    Public Async Function GetWorkflowColumnsAsync(workflowId As Long) As Task(Of String)
        Using conn = Await OpenAsync()
            Using cmd As New MySqlCommand("SELECT table_columns FROM workflows WHERE id=@id AND org_id IN (SELECT org_id FROM teams WHERE id IN (" & TeamIdsSql() & "))", conn, Nothing)
                cmd.Parameters.AddWithValue("@id", workflowId)
                Dim v = Await cmd.ExecuteScalarAsync()
                ' Returns "" both when no row is in scope and when the column is NULL, so callers
                ' cannot tell these cases apart.
                Return If(v Is Nothing OrElse v Is DBNull.Value, "", Convert.ToString(v))
            End Using
        End Using
    End Function

    Public Async Function RenameWorkflowAsync(workflowId As Long, name As String, tableColumns As String) As Task
        ' The role check runs before name validation, so a non-admin gets the permission error
        ' even with a blank name.
        EnsureAdmin()
        If String.IsNullOrWhiteSpace(name) Then Throw New InvalidOperationException("请填写流程名称。")
        Using conn = Await OpenAsync()
            Using cmd As New MySqlCommand("UPDATE workflows SET name=@name,table_columns=@cols WHERE id=@id AND org_id IN (SELECT org_id FROM teams WHERE id IN (" & TeamIdsSql() & "))", conn, Nothing)
                cmd.Parameters.AddWithValue("@name", name.Trim())
                cmd.Parameters.AddWithValue("@cols", If(tableColumns, "").Trim())
                cmd.Parameters.AddWithValue("@id", workflowId)
                ' Zero affected rows covers both a missing workflow and one outside the user's
                ' organizations. A null tableColumns is saved as "".
                If Await cmd.ExecuteNonQueryAsync() = 0 Then Throw New InvalidOperationException("流程不存在或无权修改。")
            End Using
        End Using
    End Function

    Public Async Function ListTableTemplatesAsync(orgId As Long) As Task(Of List(Of TableTemplateRecord))
        Dim list As New List(Of TableTemplateRecord)()
        Using conn = Await OpenAsync()
            ' Filters by org id only, with no session scope check, and lists the newest first by
            ' descending id.
            Using cmd As New MySqlCommand("SELECT id,org_id,name,definition FROM table_templates WHERE org_id=@org ORDER BY id DESC", conn, Nothing)
                cmd.Parameters.AddWithValue("@org", orgId)
                Using reader = Await cmd.ExecuteReaderAsync()
                    Do While Await reader.ReadAsync()
                        list.Add(New TableTemplateRecord() With {
                            .Id = Convert.ToInt64(reader.GetValue(0)),
                            .OrgId = Convert.ToInt64(reader.GetValue(1)),
                            .Name = Convert.ToString(reader.GetValue(2)),
                            .Definition = Convert.ToString(reader.GetValue(3))
                        })
                    Loop
                End Using
            End Using
        End Using
        Return list
    End Function

    Public Async Function SaveTableTemplateAsync(orgId As Long, name As String, definition As String) As Task(Of Long)
        EnsureOrgAdmin(orgId)
        If String.IsNullOrWhiteSpace(name) Then Throw New InvalidOperationException("请填写模板名称。")
        Using conn = Await OpenAsync()
            ' The INSERT and the SELECT run as one command, and ExecuteScalar returns the new id
            ' from the trailing SELECT. The name is trimmed, while the definition is stored as
            ' given.
            Using cmd As New MySqlCommand("INSERT INTO table_templates (org_id,name,definition,created_by) VALUES (@org,@name,@def,@user); SELECT LAST_INSERT_ID();", conn, Nothing)
                cmd.Parameters.AddWithValue("@org", orgId)
                cmd.Parameters.AddWithValue("@name", name.Trim())
                cmd.Parameters.AddWithValue("@def", definition)
                cmd.Parameters.AddWithValue("@user", _me)
                Return Convert.ToInt64(Await cmd.ExecuteScalarAsync())
            End Using
        End Using
    End Function

    Public Async Function GetDefaultTeamIdAsync() As Task(Of Long)
        Using conn = Await OpenAsync()
            ' Picks the lowest-id team that is not deleted, across every organization the user's
            ' teams belong to. The result is 0 when no such team exists.
            Using cmd As New MySqlCommand("SELECT t.id FROM teams t WHERE t.deleted_at IS NULL AND t.org_id IN (SELECT org_id FROM teams WHERE id IN (" & TeamIdsSql() & ")) ORDER BY t.id LIMIT 1", conn, Nothing)
                Dim v = Await cmd.ExecuteScalarAsync()
                Return If(v Is Nothing OrElse v Is DBNull.Value, 0L, Convert.ToInt64(v))
            End Using
        End Using
    End Function

End Class
