Imports TxnFlow.Data

' ======== 数据类 ========

Public NotInheritable Class ExtensionRequestInfo
    ''' <summary>
    ''' One row of org_extension_requests. The role and the user to notify are optional.
    ''' </summary>
    Public Property Id As Long
    Public Property OrgId As Long
    Public Property OrgName As String = ""
    Public Property RequestedBy As Long
    Public Property RequesterName As String = ""
    Public Property Days As Integer
    Public Property Reason As String = ""
    ''' <summary>
    ''' Nothing when the request names no role; the readers below set it from a NULL assign_role_id
    ''' column, and CreateExtensionRequest writes Nothing as the parameter value in that case.
    ''' </summary>
    Public Property AssignRoleId As Long?
    ''' <summary>
    ''' Empty when no role was chosen or the role row is gone, because the LEFT JOIN yields NULL and
    ''' DBNull.ToString returns "".
    ''' </summary>
    Public Property AssignRoleName As String = ""
    ''' <summary>
    ''' Same rule as AssignRoleId: Nothing when no user is to be notified, and NotifyUserName is
    ''' then empty because the LEFT JOIN yields NULL.
    ''' </summary>
    Public Property NotifyUserId As Long?
    Public Property NotifyUserName As String = ""
    ''' <summary>
    ''' Matches the status CreateExtensionRequest inserts. The readers overwrite it with the stored
    ''' status column, which GetPendingExtensionRequests and GetExtensionRequestHistory split into
    ''' 'pending' and everything else.
    ''' </summary>
    Public Property Status As String = "pending"
    Public Property CreatedAt As Date

    ''' <summary>
    ''' Formats CreatedAt to the minute with a fixed pattern and drops the seconds, so a time of
    ''' 14:05:59 shows as 14:05 after the date.
    ''' </summary>
    Public ReadOnly Property CreatedText As String
        Get
            Return CreatedAt.ToString("yyyy-MM-dd HH:mm")
        End Get
    End Property
End Class

''' <summary>
''' 超级管理员申请延长有效期
''' </summary>
Public Module ExtensionRequestRepository

#Region "请求表 org_extension_requests"

    ''' <summary>提交一条延时有效期机构申请。状态初始 pending，创建后通知相应管理员</summary>
    Public Function CreateExtensionRequest(
            orgId As Long, requestedBy As Long,
            requestedDays As Integer, reason As String,
            assignRoleId As Long?, notifyUserId As Long?) As Long

        CheckDatabase(True)

        ' Status is written as the literal 'pending' rather than as a parameter, so every new
        ' request starts pending. Within this module only ApproveExtensionRequest moves it on.
        Dim cmd As New MySqlCommand(
            "INSERT INTO org_extension_requests
             (org_id, requested_by, requested_days, reason, assign_role_id, notify_user_id, status)
             VALUES (@org, @req, @days, @reason, @roleId, @userId, 'pending')")
        AddParam(cmd, "@org", orgId)
        AddParam(cmd, "@req", requestedBy)
        AddParam(cmd, "@days", requestedDays)
        ' A Nothing reason is stored as an empty string.
        AddParam(cmd, "@reason", If(reason, ""))
        ' Passes the boxed id when a value is present and Nothing otherwise. The cast gives both
        ' branches the type Object.
        AddParam(cmd, "@roleId", If(assignRoleId, CType(Nothing, Object)))
        AddParam(cmd, "@userId", If(notifyUserId, CType(Nothing, Object)))
        SqlExecute(cmd)
        ' Read straight after the insert so the id returned belongs to the row just written.
        Return GetLastInsertId()
    End Function

    ''' <summary>获取某机构的所有申请（最新在前）</summary>
    Public Function GetExtensionRequests(orgId As Long) As List(Of ExtensionRequestInfo)
        CheckDatabase(True)
        Dim requests As New List(Of ExtensionRequestInfo)
        ' Organization and requester use inner joins, so a request missing either is dropped. Role
        ' and notify user use LEFT JOINs, so a request without them is still returned.
        Dim cmd As New MySqlCommand(
            "SELECT r.id, r.org_id, o.name, r.requested_by, u.display_name,
                    r.requested_days, r.reason,
                    r.assign_role_id, tr.name AS role_name,
                    r.notify_user_id, nu.display_name AS notify_name,
                    r.status, r.created_at
             FROM org_extension_requests r
             JOIN orgs o ON o.id = r.org_id
             JOIN users u ON u.id = r.requested_by
             LEFT JOIN team_roles tr ON tr.id = r.assign_role_id
             LEFT JOIN users nu ON nu.id = r.notify_user_id
             WHERE r.org_id = @org
             ORDER BY r.created_at DESC")
        ' Only this organization's requests are returned, of every status and newest first. An
        ' organization with none gives an empty list.
        AddParam(cmd, "@org", orgId)
        Dim result As DataTable = SqlOperate(cmd)
        For Each row As DataRow In result.Rows
            ' Columns are read by name: name is the organization and display_name the requester.
            ' The aliases role_name and notify_name keep the role name and the second users join
            ' apart from them. Nullable ids go through IsDBNull first because CLng cannot convert
            ' DBNull.
            requests.Add(New ExtensionRequestInfo With {
                .Id = CLng(row("id")),
                .OrgId = CLng(row("org_id")),
                .OrgName = row("name").ToString(),
                .RequestedBy = CLng(row("requested_by")),
                .RequesterName = row("display_name").ToString(),
                .Days = CInt(row("requested_days")),
                .Reason = row("reason").ToString(),
                .AssignRoleId = If(IsDBNull(row("assign_role_id")), CType(Nothing, Long?), CLng(row("assign_role_id"))),
                .AssignRoleName = row("role_name").ToString(),
                .NotifyUserId = If(IsDBNull(row("notify_user_id")), CType(Nothing, Long?), CLng(row("notify_user_id"))),
                .NotifyUserName = row("notify_name").ToString(),
                .Status = row("status").ToString(),
                .CreatedAt = CDate(row("created_at"))
            })
        Next
        Return requests
    End Function

    ''' <summary>
    ''' 拉取【可日常审批的所有申请】（拒绝项不返回，保证审批记录单次查看）。
    ''' 若传了 orgIds 则限定机构 ID 集合；传 Nothing 则返回全域。
    ''' </summary>
    Public Function GetPendingExtensionRequests(Optional orgIds As List(Of Long) = Nothing) As List(Of ExtensionRequestInfo)
        CheckDatabase(True)
        Dim requests As New List(Of ExtensionRequestInfo)

        ' The base query has no ORDER BY, so the optional IN filter can be appended to its WHERE
        ' clause before the sort.
        Dim sql =
            "SELECT r.id, r.org_id, o.name, r.requested_by, u.display_name,
                    r.requested_days, r.reason,
                    r.assign_role_id, tr.name AS role_name,
                    r.notify_user_id, nu.display_name AS notify_name,
                    r.status, r.created_at
             FROM org_extension_requests r
             JOIN orgs o ON o.id = r.org_id
             JOIN users u ON u.id = r.requested_by
             LEFT JOIN team_roles tr ON tr.id = r.assign_role_id
             LEFT JOIN users nu ON nu.id = r.notify_user_id
             WHERE r.status = 'pending'"

        ' An empty list names no organization, so it returns none; only Nothing is unfiltered.
        If orgIds IsNot Nothing AndAlso orgIds.Count = 0 Then Return requests
        Dim cmd As MySqlCommand
        ' After the early return above, a non-Nothing list here always holds at least one id. This
        ' branch therefore means filtered, and Else means orgIds was Nothing.
        If orgIds IsNot Nothing AndAlso orgIds.Count > 0 Then
            ' Builds one numbered placeholder per id with the index overload of Select. For ids
            ' {7, 9, 12} it yields "@oid0,@oid1,@oid2".
            Dim placeholders = String.Join(",", orgIds.Select(Function(id, idx) "@oid" & idx))
            cmd = New MySqlCommand(sql & $" AND r.org_id IN ({placeholders}) ORDER BY r.created_at DESC")
            ' Binds each placeholder to the id at the same index, so the ids reach the query as
            ' parameters rather than as text. A repeated id only repeats a value in the IN list
            ' and does not duplicate rows.
            For idx = 0 To orgIds.Count - 1
                AddParam(cmd, "@oid" & idx, orgIds(idx))
            Next
        Else
            ' orgIds was Nothing, so this returns every pending request across all organizations,
            ' newest first.
            cmd = New MySqlCommand(sql & " ORDER BY r.created_at DESC")
        End If

        Dim result As DataTable = SqlOperate(cmd)
        ' Rows map to ExtensionRequestInfo exactly as in GetExtensionRequests.
        For Each row As DataRow In result.Rows
            requests.Add(New ExtensionRequestInfo With {
                .Id = CLng(row("id")),
                .OrgId = CLng(row("org_id")),
                .OrgName = row("name").ToString(),
                .RequestedBy = CLng(row("requested_by")),
                .RequesterName = row("display_name").ToString(),
                .Days = CInt(row("requested_days")),
                .Reason = row("reason").ToString(),
                .AssignRoleId = If(IsDBNull(row("assign_role_id")), CType(Nothing, Long?), CLng(row("assign_role_id"))),
                .AssignRoleName = row("role_name").ToString(),
                .NotifyUserId = If(IsDBNull(row("notify_user_id")), CType(Nothing, Long?), CLng(row("notify_user_id"))),
                .NotifyUserName = row("notify_name").ToString(),
                .Status = row("status").ToString(),
                .CreatedAt = CDate(row("created_at"))
            })
        Next
        Return requests
    End Function

    ''' <summary>拉取【历史记录】（全域已处理记录，不含 pending）</summary>
    Public Function GetExtensionRequestHistory() As List(Of ExtensionRequestInfo)
        CheckDatabase(True)
        Dim requests As New List(Of ExtensionRequestInfo)
        ' Every status other than 'pending' counts as history, across all organizations and with
        ' no organization filter. The mapping below matches the other readers.
        Dim cmd As New MySqlCommand(
            "SELECT r.id, r.org_id, o.name, r.requested_by, u.display_name,
                    r.requested_days, r.reason,
                    r.assign_role_id, tr.name AS role_name,
                    r.notify_user_id, nu.display_name AS notify_name,
                    r.status, r.created_at
             FROM org_extension_requests r
             JOIN orgs o ON o.id = r.org_id
             JOIN users u ON u.id = r.requested_by
             LEFT JOIN team_roles tr ON tr.id = r.assign_role_id
             LEFT JOIN users nu ON nu.id = r.notify_user_id
             WHERE r.status <> 'pending'
             ORDER BY r.created_at DESC")
        Dim result As DataTable = SqlOperate(cmd)
        For Each row As DataRow In result.Rows
            requests.Add(New ExtensionRequestInfo With {
                .Id = CLng(row("id")),
                .OrgId = CLng(row("org_id")),
                .OrgName = row("name").ToString(),
                .RequestedBy = CLng(row("requested_by")),
                .RequesterName = row("display_name").ToString(),
                .Days = CInt(row("requested_days")),
                .Reason = row("reason").ToString(),
                .AssignRoleId = If(IsDBNull(row("assign_role_id")), CType(Nothing, Long?), CLng(row("assign_role_id"))),
                .AssignRoleName = row("role_name").ToString(),
                .NotifyUserId = If(IsDBNull(row("notify_user_id")), CType(Nothing, Long?), CLng(row("notify_user_id"))),
                .NotifyUserName = row("notify_name").ToString(),
                .Status = row("status").ToString(),
                .CreatedAt = CDate(row("created_at"))
            })
        Next
        Return requests
    End Function

    ''' <summary>审批通过后，更新申请记录的状态并为机构续期相应天数</summary>
    Public Sub ApproveExtensionRequest(requestId As Long, orgId As Long, requestedDays As Integer)
        ' The two updates are separate statements, run only for a pending request. orgId and
        ' requestedDays come from the caller and are not read from the request row.
        CheckDatabase(True)

        ' Counts the pending row with this id. A missing id, or one already handled, gives 0.
        Dim chkCmd As New MySqlCommand(
            "SELECT COUNT(*) FROM org_extension_requests WHERE id=@id AND status='pending'")
        AddParam(chkCmd, "@id", requestId)
        ' Stops before any update when the request is not pending, so a second approval of the
        ' same request does not extend the organization again.
        If CLng(SqlOperate(chkCmd).Rows(0).Item(0)) = 0 Then Return

        ' 更新请求状态
        Dim cmd As New MySqlCommand(
            "UPDATE org_extension_requests SET status='approved' WHERE id=@id AND status='pending'")
        AddParam(cmd, "@id", requestId)
        ' The UPDATE repeats the status condition, so the row changes only while it is still
        ' pending.
        SqlExecute(cmd)

        ' 机构续期
        cmd = New MySqlCommand(
            "UPDATE orgs SET expires_at=DATE_ADD(expires_at, INTERVAL @days DAY) WHERE id=@org")
        ' DATE_ADD counts from the stored expires_at, not from today. With 30 days, the expiry
        ' moves 30 days past its stored value even if that value has already passed. A NULL
        ' expires_at stays NULL.
        AddParam(cmd, "@days", requestedDays)
        AddParam(cmd, "@org", orgId)
        SqlExecute(cmd)

    End Sub

#End Region

End Module
