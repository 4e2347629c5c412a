' Transfers an organization's creator role to another user, and signs a user in with a username
' plus an access token. Both methods open their own connection through OpenAsync and pass it to
' shared helpers such as EnsureOrgMemberAsync, WriteOrgLogAsync and GetUserInfoAsync. The transfer
' checks the caller's session, the organization and the target user before any write, then adds
' membership, updates the creator and writes a log entry. Token login matches a SHA-256 hash of
' the token, records its use and builds a session only for an active user.
Imports System.Security.Cryptography
Imports System.Text
Imports TxnFlow.Data

Partial Public NotInheritable Class AuthService

    Public Async Function TransferOrganizationCreatorAsync(callerUserId As Long, orgId As Long, newCreatorUserId As Long) As Task
        Dim session = Await GetSessionAsync(callerUserId)
        ' A missing session is treated the same as a read-only one, so either stops the transfer
        ' before the database is opened.
        If session Is Nothing OrElse session.IsReadOnly Then Throw New AuthException("当前账号为只读状态。")
        Using conn = Await OpenAsync()
            Dim isSystem As Boolean
            Dim createdBy As Long
            Using checkCmd As New MySqlCommand("SELECT is_system, created_by FROM organizations WHERE id = @id AND deleted_at IS NULL", conn, Nothing)
                checkCmd.Parameters.AddWithValue("@id", orgId)
                Using reader = Await checkCmd.ExecuteReaderAsync()
                    If Not Await reader.ReadAsync() Then Throw New AuthException("组织不存在或已解散。")
                    ' Only a stored 1 counts as a system organization; any other value leaves it
                    ' transferable.
                    isSystem = Convert.ToInt32(reader.GetValue(0)) = 1
                    createdBy = Convert.ToInt64(reader.GetValue(1))
                End Using
            End Using
            If isSystem Then Throw New AuthException("系统管理组织不能移交创建者。")
            ' Super admins may transfer any non-system organization; everyone else must be its
            ' current creator.
            If Not session.IsSuperAdmin AndAlso createdBy <> callerUserId Then Throw New AuthException("只有组织创建者可以移交创建者。")
            ' Naming the current creator is rejected rather than treated as a no-op.
            If newCreatorUserId = createdBy Then Throw New AuthException("该用户已经是组织创建者。")
            Using userCmd As New MySqlCommand("SELECT is_active, is_super_admin, is_org_managed FROM users WHERE id = @id", conn, Nothing)
                userCmd.Parameters.AddWithValue("@id", newCreatorUserId)
                Using reader = Await userCmd.ExecuteReaderAsync()
                    If Not Await reader.ReadAsync() Then Throw New AuthException("账号不存在。")
                    If Convert.ToInt32(reader.GetValue(0)) <> 1 Then Throw New AuthException("该账号已停用。")
                    ' A missing row, an inactive account or an org-managed account each stops the
                    ' transfer before any write.
                    If Convert.ToInt32(reader.GetValue(2)) = 1 Then Throw New AuthException("组织内用户不能接收创建者移交。")
                End Using
            End Using
            ' Membership is ensured before the creator column changes, so the new creator is a
            ' member of the organization they then own.
            Await EnsureOrgMemberAsync(conn, orgId, newCreatorUserId, callerUserId, "接收组织创建者时自动加入组织")
            Using cmd As New MySqlCommand("UPDATE organizations SET created_by = @creator WHERE id = @id", conn, Nothing)
                cmd.Parameters.AddWithValue("@creator", newCreatorUserId)
                cmd.Parameters.AddWithValue("@id", orgId)
                Await cmd.ExecuteNonQueryAsync()
            End Using
            Await WriteOrgLogAsync(conn, orgId, Nothing, callerUserId, "org_creator_transfer", "移交组织创建者", Nothing)
        End Using
    End Function
    
    Public Async Function LoginWithTokenAsync(username As String, token As String) As Task(Of UserSession)
        If String.IsNullOrWhiteSpace(username) OrElse String.IsNullOrWhiteSpace(token) Then
            Return Nothing
        End If

        ' The token is hashed as SHA-256 over its UTF-8 bytes and written as 64 lowercase hex
        ' characters; BitConverter's dashes are removed, so "AB-CD" becomes "abcd".
        Dim tokenHash = BitConverter.ToString(SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(token))).Replace("-", "").ToLowerInvariant()
        Using conn = Await OpenAsync()
            Dim userId As Long
            ' A NULL expires_at means no expiry, and the username must belong to the token's
            ' owner, so a valid token sent with another username returns Nothing.
            Using cmd As New MySqlCommand("SELECT u.id FROM auth_tokens t JOIN users u ON u.id = t.user_id WHERE t.token_hash = @hash AND (t.expires_at IS NULL OR t.expires_at > NOW()) AND u.is_active = 1 AND u.username = @username", conn, Nothing)
                cmd.Parameters.AddWithValue("@hash", tokenHash)
                cmd.Parameters.AddWithValue("@username", username)
                Dim value = Await cmd.ExecuteScalarAsync()
                If value Is Nothing OrElse value Is DBNull.Value Then Return Nothing
                userId = Convert.ToInt64(value)
            End Using

            Using cmd As New MySqlCommand("UPDATE auth_tokens SET last_used_at = NOW() WHERE token_hash = @hash", conn, Nothing)
                cmd.Parameters.AddWithValue("@hash", tokenHash)
                Await cmd.ExecuteNonQueryAsync()
            End Using

            Dim user = Await GetUserInfoAsync(conn, userId)
            ' Activity is checked again on the loaded user record, so a user deactivated after the
            ' token query gets Nothing instead of a session.
            If user Is Nothing OrElse Not user.IsActive Then Return Nothing
            Await TouchLoginAsync(userId)
            Return Await BuildSessionAsync(user)
        End Using
    End Function
    
End Class
