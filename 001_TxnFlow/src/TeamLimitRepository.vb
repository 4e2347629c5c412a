' Records organizations' requests to raise their maximum number of teams in
' org_team_limit_requests and serves them to reviewers. CreateTeamLimitRequest inserts a pending
' row. GetTeamLimitRequests lists one organization's rows of every status, and
' GetPendingTeamLimitRequests returns the pending queue, optionally narrowed to a set of
' organizations. GetLimitRequestHistory returns every non-pending row. Each list joins orgs and
' users to carry the organization name and the requester's display name, newest first.
' SetTeamLimitRequestStatus closes a request only while it is still pending, and nothing in this
' module changes an organization's actual limit.
Imports TxnFlow.Data

' ======== 数据类 ========

Public NotInheritable Class TeamLimitRequestInfo
    Public Property Id As Long
    Public Property OrgId As Long
    Public Property OrgName As String = ""
    Public Property RequestedBy As Long
    Public Property RequesterName As String = ""
    Public Property RequestedMax As Integer
    Public Property Reason As String = ""
    Public Property Status As String = "pending"
    Public Property CreatedAt As Date

    Public ReadOnly Property CreatedText As String
        Get
            ' Minute precision with no seconds, the same display rule as for admin applications.
            Return CreatedAt.ToString("yyyy-MM-dd HH:mm")
        End Get
    End Property
End Class

''' <summary>组织最多团队数 额外申请</summary>
Public Module TeamLimitRepository

#Region "请求表 org_team_limit_requests"

    ''' <summary>提交一条额外团队配额申请。状态初始 pending。</summary>
    Public Function CreateTeamLimitRequest(
            orgId As Long, requestedBy As Long,
            requestedMax As Integer, reason As String) As Long

        CheckDatabase(True)

        ' No duplicate check runs before this insert, unlike admin applications. Each call adds a
        ' new pending row, and requestedMax is stored exactly as given.
        Dim cmd As New MySqlCommand(
            "INSERT INTO org_team_limit_requests
                (org_id, requested_by, requested_max, reason, status)
             VALUES
                (@org, @req, @max, @reason, 'pending')")
        AddParam(cmd, "@org", orgId)
        AddParam(cmd, "@req", requestedBy)
        AddParam(cmd, "@max", requestedMax)
        ' A Nothing reason becomes an empty string, so reading rows back never meets NULL here.
        AddParam(cmd, "@reason", If(reason, ""))
        SqlExecute(cmd)
        Return GetLastInsertId()
    End Function

    ''' <summary>获取某机构的所有申请（最新在前）</summary>
    Public Function GetTeamLimitRequests(orgId As Long) As List(Of TeamLimitRequestInfo)
        CheckDatabase(True)
        Dim requests As New List(Of TeamLimitRequestInfo)
        ' Returns rows of every status for the one organization. Because of the inner joins, a
        ' request whose organization or requester row is missing is silently omitted.
        Dim cmd As New MySqlCommand(
            "SELECT r.id, r.org_id, o.name, r.requested_by, u.display_name,
                    r.requested_max, r.reason, r.status, r.created_at
             FROM org_team_limit_requests r
             JOIN orgs o ON o.id = r.org_id
             JOIN users u ON u.id = r.requested_by
             WHERE r.org_id = @org
             ORDER BY r.created_at DESC")
        AddParam(cmd, "@org", orgId)
        Dim result As DataTable = SqlOperate(cmd)
        For Each row As DataRow In result.Rows
            ' CLng, CInt and CDate throw on DBNull, so a NULL in id, org_id, requested_by,
            ' requested_max or created_at aborts the whole read.
            requests.Add(New TeamLimitRequestInfo With {
                .Id = CLng(row("id")),
                .OrgId = CLng(row("org_id")),
                .OrgName = row("name").ToString(),
                .RequestedBy = CLng(row("requested_by")),
                .RequesterName = row("display_name").ToString(),
                .RequestedMax = CInt(row("requested_max")),
                .Reason = row("reason").ToString(),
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
    Public Function GetPendingTeamLimitRequests(Optional orgIds As List(Of Long) = Nothing) As List(Of TeamLimitRequestInfo)
        CheckDatabase(True)
        Dim requests As New List(Of TeamLimitRequestInfo)

        Dim sql =
            "SELECT r.id, r.org_id, o.name, r.requested_by, u.display_name,
                    r.requested_max, r.reason, r.status, r.created_at
             FROM org_team_limit_requests r
             JOIN orgs o ON o.id = r.org_id
             JOIN users u ON u.id = r.requested_by
             WHERE r.status = 'pending'"

        ' An empty list names no organization, so it returns none; only Nothing is unfiltered.
        If orgIds IsNot Nothing AndAlso orgIds.Count = 0 Then Return requests
        Dim cmd As MySqlCommand
        If orgIds IsNot Nothing AndAlso orgIds.Count > 0 Then
            ' Each organization id gets its own named parameter instead of being pasted into the
            ' SQL. For orgIds {7, 9}, the placeholders are "@oid0,@oid1" and the filter becomes
            ' `AND r.org_id IN (@oid0,@oid1)`.
            Dim placeholders = String.Join(",", orgIds.Select(Function(id, idx) "@oid" & idx))
            ' The base SQL ends with the pending condition, so both branches can append their own
            ' tail. ORDER BY has to come after the IN clause.
            cmd = New MySqlCommand(sql & $" AND r.org_id IN ({placeholders}) ORDER BY r.created_at DESC")
            ' Parameters are bound in the same index order that built the placeholders. A repeated
            ' id just appears twice in the IN list and changes nothing.
            For idx = 0 To orgIds.Count - 1
                AddParam(cmd, "@oid" & idx, orgIds(idx))
            Next
        Else
            ' Only reached when orgIds is Nothing. This branch returns the pending requests of
            ' every organization.
            cmd = New MySqlCommand(sql & " ORDER BY r.created_at DESC")
        End If

        Dim result As DataTable = SqlOperate(cmd)
        For Each row As DataRow In result.Rows
            requests.Add(New TeamLimitRequestInfo With {
                .Id = CLng(row("id")),
                .OrgId = CLng(row("org_id")),
                .OrgName = row("name").ToString(),
                .RequestedBy = CLng(row("requested_by")),
                .RequesterName = row("display_name").ToString(),
                .RequestedMax = CInt(row("requested_max")),
                .Reason = row("reason").ToString(),
                .Status = row("status").ToString(),
                .CreatedAt = CDate(row("created_at"))
            })
        Next
        Return requests
    End Function

    ''' <summary>拉取【平台管理员历史记录】（所有已处理记录，不含 pending）</summary>
    Public Function GetLimitRequestHistory() As List(Of TeamLimitRequestInfo)
        CheckDatabase(True)
        Dim requests As New List(Of TeamLimitRequestInfo)
        ' No organization filter is applied. Any status other than pending appears here, including
        ' whatever string SetTeamLimitRequestStatus stored.
        Dim cmd As New MySqlCommand(
            "SELECT r.id, r.org_id, o.name, r.requested_by, u.display_name,
                    r.requested_max, r.reason, r.status, r.created_at
             FROM org_team_limit_requests r
             JOIN orgs o ON o.id = r.org_id
             JOIN users u ON u.id = r.requested_by
             WHERE r.status <> 'pending'
             ORDER BY r.created_at DESC")
        Dim result As DataTable = SqlOperate(cmd)
        For Each row As DataRow In result.Rows
            requests.Add(New TeamLimitRequestInfo With {
                .Id = CLng(row("id")),
                .OrgId = CLng(row("org_id")),
                .OrgName = row("name").ToString(),
                .RequestedBy = CLng(row("requested_by")),
                .RequesterName = row("display_name").ToString(),
                .RequestedMax = CInt(row("requested_max")),
                .Reason = row("reason").ToString(),
                .Status = row("status").ToString(),
                .CreatedAt = CDate(row("created_at"))
            })
        Next
        Return requests
    End Function

    ''' <summary>审批某条申请的状态（pending → approved/rejected）</summary>
    Public Sub SetTeamLimitRequestStatus(requestId As Long, status As String)
        CheckDatabase(True)

        Dim cmd As New MySqlCommand(
            "UPDATE org_team_limit_requests SET status=@st WHERE id=@id AND status='pending'")
        AddParam(cmd, "@st", status)
        AddParam(cmd, "@id", requestId)
        SqlExecute(cmd)
    End Sub

#End Region

End Module
