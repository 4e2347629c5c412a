' Lets a user spend one unit of their organization-creation quota to create an organization they
' administer, and lets an organization's creator or admins ask to raise its team limit. Both
' methods first check the cached session and reject missing or read-only users. They then open a
' connection with OpenAsync and dispose it in a Finally. Creation begins a transaction, locks the
' user's quota row, decrements the quota, inserts the organization, logs it, adds the creator as a
' member and sets their admin flag before committing. The team-limit request runs several COUNT
' checks, then inserts a pending request and a log entry.
Imports TxnFlow.Data

Partial Public NotInheritable Class AuthService

    ''' <summary>
    ''' Returns the new organization id from LastInsertedId once the commit succeeds; every rejected
    ''' case throws AuthException instead of returning.
    ''' </summary>
    Public Async Function CreateMyOrganizationAsync(adminUserId As Long, name As String) As Task(Of Long)
        Dim user = Await GetSessionAsync(adminUserId)
        If user Is Nothing OrElse user.IsReadOnly Then Throw New AuthException("当前账号不能创建组织。")
        ' This early rejection uses the session copy and avoids opening a connection; the quota is
        ' checked again under a row lock below.
        If user.OrgCreateQuota <= 0 Then Throw New AuthException("没有可创建组织数量，请先申请。")
        ' A Nothing name becomes empty and surrounding spaces are dropped, so "  Acme " is stored
        ' as "Acme" and "   " is rejected.
        name = (If(name, "")).Trim()
        If name.Length = 0 Then Throw New AuthException("组织名称不能为空。")
        Dim cn = Await OpenAsync()
        Dim tx As MySqlTransaction = Nothing
        Try
            tx = cn.BeginTransaction()
            Dim quotaCmd As New MySqlCommand("SELECT org_create_quota FROM users WHERE id = @id FOR UPDATE", cn, tx)
            Try
                quotaCmd.Parameters.AddWithValue("@id", adminUserId)
                ' The quota is read again from the database because the session value checked
                ' above may be stale, and the row stays locked until the transaction ends. A
                ' missing user row yields Nothing, which converts to 0 and is rejected.
                Dim quota = Convert.ToInt32(Await quotaCmd.ExecuteScalarAsync())
                If quota <= 0 Then Throw New AuthException("没有可创建组织数量，请先申请。")
            Finally
                If quotaCmd IsNot Nothing Then quotaCmd.Dispose()
            End Try
            ' Each creation takes one unit, so a quota of 2 allows two organizations before the
            ' locked check rejects a third.
            Dim consumeCmd As New MySqlCommand("UPDATE users SET org_create_quota = org_create_quota - 1 WHERE id = @id", cn)
            Try
                consumeCmd.Parameters.AddWithValue("@id", adminUserId)
                Await consumeCmd.ExecuteNonQueryAsync()
            Finally
                If consumeCmd IsNot Nothing Then consumeCmd.Dispose()
            End Try
            Try
                ' The new organization starts with max_teams 0 and no expiry, and the same user id
                ' fills both admin_user_id and created_by.
                Dim cmd As New MySqlCommand("INSERT INTO organizations (name, admin_user_id, created_by, max_teams, expires_at) VALUES (@name, @admin, @admin, 0, NULL)", cn)
                Try
                    cmd.Parameters.AddWithValue("@name", name)
                    cmd.Parameters.AddWithValue("@admin", adminUserId)
                    Await cmd.ExecuteNonQueryAsync()
                    Dim orgId = cmd.LastInsertedId
                    Await WriteOrgLogAsync(cn, orgId, Nothing, adminUserId, "org_create", $"创建组织：{name}", Nothing)
                    Await EnsureOrgMemberAsync(cn, orgId, adminUserId, adminUserId, "创建组织时自动加入")
                    Dim setAdmin As New MySqlCommand("UPDATE users SET is_admin = 1 WHERE id = @id", cn)
                    Try
                        setAdmin.Parameters.AddWithValue("@id", adminUserId)
                        Await setAdmin.ExecuteNonQueryAsync()
                    Finally
                        If setAdmin IsNot Nothing Then setAdmin.Dispose()
                    End Try
                    ' The commit comes only after logging, membership and the admin flag have
                    ' succeeded; if an exception occurs first, the transaction is disposed without
                    ' being committed.
                    tx.Commit()
                    Return orgId
                Finally
                    If cmd IsNot Nothing Then cmd.Dispose()
                End Try
            Catch ex As MySqlException When ex.Number = 1062
                Throw New AuthException("组织名称已存在，或你已经是组织管理员。")
            End Try
        Finally
            ' The transaction is disposed before the connection it was begun on.
            If tx IsNot Nothing Then tx.Dispose()
            If cn IsNot Nothing Then cn.Dispose()
        End Try
    End Function

    Public Async Function ApplyTeamLimitRequestAsync(userId As Long, orgId As Long, requestedMax As Integer, reason As String) As Task
        Dim user = Await GetSessionAsync(userId)
        If user Is Nothing OrElse user.IsReadOnly Then Throw New AuthException("当前账号为只读状态。")
        ' Only the four fixed tiers are accepted; for example, 15 or 0 is rejected before any
        ' database work.
        If requestedMax <> 5 AndAlso requestedMax <> 10 AndAlso requestedMax <> 20 AndAlso requestedMax <> 100 Then
            Throw New AuthException("团队数量只能选择 5、10、20、100。")
        End If
        Dim cn = Await OpenAsync()
        Try
            ' System organizations are refused outright; this check ignores deleted_at, which the
            ' permission check below does look at.
            Dim sysCmd As New MySqlCommand("SELECT COUNT(*) FROM organizations WHERE id = @org AND is_system = 1", cn)
            Try
                sysCmd.Parameters.AddWithValue("@org", orgId)
                Dim isSystem = Convert.ToInt32(Await sysCmd.ExecuteScalarAsync()) > 0
                If isSystem Then Throw New AuthException("系统管理组织不能申请团队数量。")
            Finally
                If sysCmd IsNot Nothing Then sysCmd.Dispose()
            End Try
            ' Counts 1 only for a non-deleted organization whose primary admin is the user or
            ' whose org_admins lists the user; an unknown org id counts 0 and gets the same
            ' rejection.
            Dim cmd As New MySqlCommand("SELECT COUNT(*) FROM organizations o WHERE o.id = @org AND o.deleted_at IS NULL AND (o.admin_user_id = @user OR EXISTS (SELECT 1 FROM org_admins a WHERE a.org_id = o.id AND a.user_id = @user))", cn)
            Try
                cmd.Parameters.AddWithValue("@org", orgId)
                cmd.Parameters.AddWithValue("@user", userId)
                Dim ok = Convert.ToInt32(Await cmd.ExecuteScalarAsync()) <> 0
                If Not ok Then Throw New AuthException("只有组织创建者或管理员可以申请。")
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
            End Try
            ' A new request is refused while any request for the organization is still pending;
            ' requests with other statuses are not counted.
            Dim pendingCmd As New MySqlCommand("SELECT COUNT(*) FROM org_team_limit_requests WHERE org_id = @org AND status = 'pending'", cn)
            Try
                pendingCmd.Parameters.AddWithValue("@org", orgId)
                Dim pending = Convert.ToInt32(Await pendingCmd.ExecuteScalarAsync()) > 0
                If pending Then Throw New AuthException("已有待审批的团队数量申请。")
            Finally
                If pendingCmd IsNot Nothing Then pendingCmd.Dispose()
            End Try
            Dim insertCmd As New MySqlCommand("INSERT INTO org_team_limit_requests (org_id, requested_by, requested_max, reason) VALUES (@org, @user, @max, @reason)", cn)
            Try
                insertCmd.Parameters.AddWithValue("@org", orgId)
                insertCmd.Parameters.AddWithValue("@user", userId)
                insertCmd.Parameters.AddWithValue("@max", requestedMax)
                ' The reason is optional: Nothing or whitespace is stored as an empty string.
                insertCmd.Parameters.AddWithValue("@reason", (If(reason, "")).Trim())
                Await insertCmd.ExecuteNonQueryAsync()
            Finally
                If insertCmd IsNot Nothing Then insertCmd.Dispose()
            End Try
            ' The entry is logged as a generic system_event, with the requested tier in the
            ' message text.
            Await WriteOrgLogAsync(cn, orgId, Nothing, userId, "system_event", $"申请团队数量：{requestedMax}", Nothing)
        Finally
            If cn IsNot Nothing Then cn.Dispose()
        End Try
    End Function

End Class
