' Handles the email side of account access and writes organisation audit rows. The three public
' Send methods first normalise the address by trimming and lowercasing it. Registration only
' checks the address, while the username and reset flows first confirm that an active account uses
' it. All three then hand delivery to WebSocketRpc. WriteOrgLogAsync runs on a connection the
' caller already opened.
Option Strict On
Option Explicit On

Imports System.Security.Cryptography
Imports System.Text.Json
Imports TxnFlow.Data

Partial Public NotInheritable Class AuthService

    Private Async Function WriteOrgLogAsync(conn As MySqlConnection, orgId As Long?, teamId As Long?, userId As Long, action As String, note As String,
                                            Optional roleId As Long? = Nothing) As Task
        ' When only a team is given, the organisation is looked up from that team's row; if the
        ' team is missing or its org_id is NULL, the organisation stays empty.
        Dim resolvedOrgId = orgId
        If Not resolvedOrgId.HasValue AndAlso teamId.HasValue Then
            Using getOrg As New MySqlCommand("SELECT org_id FROM teams WHERE id = @team", conn)
                getOrg.Parameters.AddWithValue("@team", teamId.Value)
                Dim orgRaw = Await getOrg.ExecuteScalarAsync()
                If orgRaw IsNot Nothing AndAlso orgRaw IsNot DBNull.Value Then
                    resolvedOrgId = Convert.ToInt64(orgRaw)
                End If
            End Using
        End If

        Using logCmd As New MySqlCommand("INSERT INTO org_team_logs (org_id, team_id, role_id, user_id, action, note) VALUES (@org, @team, @role, @user, @action, @note)", conn)
            ' Absent ids are sent as DBNull so the columns get SQL NULL instead of failing to
            ' convert.
            logCmd.Parameters.AddWithValue("@org", If(resolvedOrgId.HasValue, CType(resolvedOrgId.Value, Object), DBNull.Value))
            logCmd.Parameters.AddWithValue("@team", If(teamId.HasValue, CType(teamId.Value, Object), DBNull.Value))
            logCmd.Parameters.AddWithValue("@role", If(roleId.HasValue, CType(roleId.Value, Object), DBNull.Value))
            logCmd.Parameters.AddWithValue("@user", userId)
            logCmd.Parameters.AddWithValue("@action", action)
            logCmd.Parameters.AddWithValue("@note", note)
            Await logCmd.ExecuteNonQueryAsync()
        End Using
    End Function

    Public Async Function SendRegistrationCodeAsync(email As String) As Task
        email = If(email, "").Trim().ToLowerInvariant()
        If Not email.EndsWith("@qq.com", StringComparison.OrdinalIgnoreCase) Then
            Throw New AuthException("请填写 QQ 邮箱（@qq.com）。")
        End If
        Await WebSocketRpc.Instance.SendEmailCodeAsync(email)
    End Function

    Public Async Function SendUsernameReminderAsync(email As String) As Task
        email = If(email, "").Trim().ToLowerInvariant()
        Using conn = Await OpenAsync()
            Using cmd As New MySqlCommand("SELECT username FROM users WHERE email = @email AND is_active = 1", conn)
                cmd.Parameters.AddWithValue("@email", email)
                Dim username As String
                ' TryCast returns Nothing both when no row matches and when the username is NULL,
                ' so both cases raise the same error.
                username = TryCast(Await cmd.ExecuteScalarAsync(), String)
                If String.IsNullOrWhiteSpace(username) Then Throw New AuthException("该邮箱未绑定账号。")
                Await WebSocketRpc.Instance.SendUsernameEmailAsync(email, username)
            End Using
        End Using
    End Function

    Public Async Function SendPasswordResetCodeAsync(email As String) As Task
        email = If(email, "").Trim().ToLowerInvariant()
        Using conn = Await OpenAsync()
            Using cmd As New MySqlCommand("SELECT COUNT(*) FROM users WHERE email = @email AND is_active = 1", conn)
                cmd.Parameters.AddWithValue("@email", email)
                ' Only active accounts count, and the connection closes before the code is sent.
                Dim count = Convert.ToInt32(Await cmd.ExecuteScalarAsync())
                If count = 0 Then Throw New AuthException("该邮箱未绑定账号。")
            End Using
        End Using
        Await WebSocketRpc.Instance.SendEmailCodeAsync(email)
    End Function

End Class
