' Handles pending organization extension requests by listing them and approving or rejecting one.
' Both public entry points first pass a processor check, which admits super admins or members of a
' non-deleted team whose function type is 'extension', and throws AuthException otherwise. A
' review reads the pending row's organization and day count, then marks the row reviewed. On
' approval it pushes the organization's expiry forward, and it logs the outcome either way on the
' same connection.
Imports TxnFlow.Data

Partial Public NotInheritable Class AuthService

#Region "延期组织申请"

    Public Async Function ListExtensionRequestsAsync(userId As Long) As Task(Of List(Of ExtensionRequestInfo))
        ' 只有延期处理权限的用户（处理器成员或超管）能查看，否则抛出异常。
        Await EnsureExtensionProcessorAsync(userId)
        Dim list As New List(Of ExtensionRequestInfo)()
        Using conn = Await OpenAsync()
            ' Inner joins to organizations and users drop any request whose organization or
            ' requester row is missing. Role and notify user are left joins, so those columns may
            ' be null. Rows come back oldest first.
            Using cmd As New MySqlCommand("SELECT r.id, r.org_id, o.name, r.requested_by, u.display_name, r.days, r.reason, r.status, r.created_at, r.assign_role_id, ro.name AS role_name, r.notify_user_id, nu.display_name AS notify_name FROM org_extension_requests r JOIN organizations o ON o.id = r.org_id JOIN users u ON u.id = r.requested_by LEFT JOIN org_roles ro ON ro.id = r.assign_role_id LEFT JOIN users nu ON nu.id = r.notify_user_id WHERE r.status = 'pending' ORDER BY r.created_at", conn)
                Using rd = Await cmd.ExecuteReaderAsync()
                    Do While Await rd.ReadAsync()
                        ' Nullable text columns become an empty string and nullable ids become
                        ' Nothing, so callers never see DBNull.
                        list.Add(New ExtensionRequestInfo With {
                            .Id = Convert.ToInt64(rd.GetValue(0)),
                            .OrgId = Convert.ToInt64(rd.GetValue(1)),
                            .OrgName = Convert.ToString(rd.GetValue(2)),
                            .RequestedBy = Convert.ToInt64(rd.GetValue(3)),
                            .RequesterName = Convert.ToString(rd.GetValue(4)),
                            .Days = Convert.ToInt32(rd.GetValue(5)),
                            .Reason = If(rd.IsDBNull(6), "", Convert.ToString(rd.GetValue(6))),
                            .Status = Convert.ToString(rd.GetValue(7)),
                            .CreatedAt = Convert.ToDateTime(rd.GetValue(8)),
                            .AssignRoleId = If(Not rd.IsDBNull(9), CType(Convert.ToInt64(rd.GetValue(9)), Long?), Nothing),
                            .AssignRoleName = If(rd.IsDBNull(10), "", Convert.ToString(rd.GetValue(10))),
                            .NotifyUserId = If(Not rd.IsDBNull(11), CType(Convert.ToInt64(rd.GetValue(11)), Long?), Nothing),
                            .NotifyUserName = If(rd.IsDBNull(12), "", Convert.ToString(rd.GetValue(12)))
                        })
                    Loop
                End Using
            End Using
        End Using
        Return list
    End Function

    ' ReviewExtensionRequestAsync 处理器批准或拒绝一条延期申请。
    ' 批准时顺延组织到期时间；无论批准还是拒绝，都会记录到组织日志。
    Public Async Function ReviewExtensionRequestAsync(userId As Long, requestId As Long, approve As Boolean) As Task
        Await EnsureExtensionProcessorAsync(userId)
        Using conn = Await OpenAsync()
            ' 读出延期天数和受影响的组织，批准时需要这两个值。
            Dim orgId As Long
            Dim days As Integer
            ' The status filter makes an unknown id and an already reviewed request fail the same
            ' way, with the exception on the next read.
            Using cmd As New MySqlCommand("SELECT org_id, days FROM org_extension_requests WHERE id = @id AND status = 'pending'", conn)
                cmd.Parameters.AddWithValue("@id", requestId)
                Using rd = Await cmd.ExecuteReaderAsync()
                    If Not Await rd.ReadAsync() Then Throw New AuthException("延期申请不存在或已处理。")
                    orgId = Convert.ToInt64(rd.GetValue(0))
                    days = Convert.ToInt32(rd.GetValue(1))
                End Using
            End Using
            ' Approval stores "completed" and rejection stores "rejected". The caller's id is
            ' recorded as reviewer.
            Using cmd As New MySqlCommand("UPDATE org_extension_requests SET status = @status, reviewed_by = @super, reviewed_at = NOW() WHERE id = @id", conn)
                cmd.Parameters.AddWithValue("@status", If(approve, "completed", "rejected"))
                cmd.Parameters.AddWithValue("@super", userId)
                cmd.Parameters.AddWithValue("@id", requestId)
                Await cmd.ExecuteNonQueryAsync()
            End Using
            If approve Then
                ' 顺延：未过期的从原到期时间往后推；已过期的从现在起算。
                Using cmd As New MySqlCommand("UPDATE organizations SET expires_at = DATE_ADD(GREATEST(COALESCE(expires_at, NOW()), NOW()), INTERVAL @days DAY) WHERE id = @id", conn)
                    ' Example: an expiry 10 days ahead with days = 30 moves to old expiry + 30
                    ' days. A null expiry, or one that passed 5 days ago, becomes NOW() + 30 days,
                    ' so elapsed time is never counted.
                    cmd.Parameters.AddWithValue("@days", days)
                    cmd.Parameters.AddWithValue("@id", orgId)
                    Await cmd.ExecuteNonQueryAsync()
                End Using
            End If
            ' Only the approval message includes the day count. The log is written whether or not
            ' the expiry changed.
            Await WriteOrgLogAsync(conn, orgId, Nothing, userId, "system_event", If(approve, $"组织延期申请审批：批准 {days} 天", "组织延期申请审批：拒绝"), Nothing)
        End Using
    End Function

    ''' <summary>
    ''' Super admins return before any query runs. Everyone else needs at least one membership in a
    ''' live extension team. A missing session throws before either check.
    ''' </summary>
    Private Async Function EnsureExtensionProcessorAsync(userId As Long) As Task
        Dim session = Await GetSessionAsync(userId)
        If session Is Nothing Then Throw New AuthException("账号不存在。")
        If session.IsSuperAdmin Then Return
        Using conn = Await OpenAsync()
            Using cmd As New MySqlCommand("SELECT COUNT(*) FROM team_members m JOIN teams t ON t.id = m.team_id WHERE m.user_id = @user AND t.function_type = 'extension' AND t.deleted_at IS NULL", conn)
                cmd.Parameters.AddWithValue("@user", userId)
                ' COUNT(*) always returns one row, so the scalar is a number and zero means no
                ' qualifying membership.
                Dim count = Convert.ToInt32(Await cmd.ExecuteScalarAsync())
                If count = 0 Then Throw New AuthException("只有延期团队或超级管理员可以处理延期。")
            End Using
        End Using
    End Function

#End Region

End Class
