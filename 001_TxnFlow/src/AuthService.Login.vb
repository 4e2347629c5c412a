' Reads organization data from MySQL and signs users in. The two organization queries share one
' column layout and map each row into OrganizationInfo the same way, with live organizations
' sorted ahead of deleted ones. LoginAsync checks its input, loads the user, checks that the
' account is active and verifies the password. It records the login and builds the session only
' after every check has passed.
Imports System.Security.Cryptography
Imports TxnFlow.Data
Partial Public NotInheritable Class AuthService
    ''' <summary>
    ''' Returns every organization where the user is the admin, the creator or listed in org_admins.
    ''' EXISTS yields at most one row per organization. When nothing matches, the result is an empty
    ''' list rather than Nothing.
    ''' </summary>
    Public Async Function ListMyOrganizationsAsync(userId As Long) As Task(Of List(Of OrganizationInfo))
        Dim list As New List(Of OrganizationInfo)
        Using conn = Await OpenAsync()
        Using cmd As New MySqlCommand(
            "SELECT o.id, o.name, o.admin_user_id, u.display_name AS admin_name, " &
            "o.created_by, o.created_at, o.expires_at, o.max_teams, o.deleted_at, " &
            "(SELECT COUNT(*) FROM teams t WHERE t.org_id = o.id AND t.deleted_at IS NULL) AS team_count, o.is_system " &
            "FROM organizations o JOIN users u ON u.id = o.admin_user_id " &
            "WHERE o.admin_user_id = @user OR o.created_by = @user OR EXISTS (SELECT 1 FROM org_admins a WHERE a.org_id = o.id AND a.user_id = @user) " &
            "ORDER BY o.deleted_at IS NOT NULL, o.name", conn, Nothing)
            ' The single @user parameter serves all three conditions of the WHERE clause.
            cmd.Parameters.AddWithValue("@user", userId)
            Using rd = Await cmd.ExecuteReaderAsync()
                While Await rd.ReadAsync()
                    Dim org As New OrganizationInfo With {
                        .Id = Convert.ToInt64(rd.GetValue(0)), .Name = Convert.ToString(rd.GetValue(1)),
                        .AdminUserId = Convert.ToInt64(rd.GetValue(2)), .AdminName = Convert.ToString(rd.GetValue(3)),
                        .CreatedBy = Convert.ToInt64(rd.GetValue(4)), .CreatedAt = Convert.ToDateTime(rd.GetValue(5))}
                    ' Only expires_at and deleted_at are read through IsDBNull, and a NULL in
                    ' either becomes Nothing.
                    org.ExpiresAt = If(rd.IsDBNull(6), CType(Nothing, DateTime?), Convert.ToDateTime(rd.GetValue(6)))
                    org.MaxTeams = Convert.ToInt32(rd.GetValue(7))
                    org.DeletedAt = If(rd.IsDBNull(8), CType(Nothing, DateTime?), Convert.ToDateTime(rd.GetValue(8)))
                    org.TeamCount = Convert.ToInt32(rd.GetValue(9))
                    ' is_system is looked up by column name, not by position. A stored 1 gives
                    ' True and any other value gives False.
                    org.IsSystem = Convert.ToInt32(rd.GetValue(rd.GetOrdinal("is_system"))) = 1
                    list.Add(org)
                End While
            End Using
        End Using
        End Using
        Return list
    End Function

    Public Async Function LoginAsync(username As String, password As String) As Task(Of UserSession)
        ' A null username becomes empty and is trimmed, so an all-space name is rejected. The
        ' password is not trimmed.
        username = If(username, "").Trim()
        If username.Length = 0 Then
            Throw New AuthException("请输入用户名。")
        End If
        If String.IsNullOrEmpty(password) Then
            Throw New AuthException("请输入密码。")
        End If
        Dim rec As UserRecord = Await FindUserAsync(username)
        If rec Is Nothing Then
            ' An unknown user gets the same message as a wrong password.
            Throw New AuthException("用户名或密码不正确。")
        End If
        ' The account is checked for being active before the password is verified. A deactivated
        ' account therefore gets this message even when the password is wrong.
        If Not rec.Info.IsActive Then
            Throw New AuthException("该账号已被停用，请联系管理员。")
        End If
        If Not PasswordHasher.Verify(password, rec.PasswordHash) Then
            Throw New AuthException("用户名或密码不正确。")
        End If
        ' The login is recorded only after all the checks above have succeeded.
        Await TouchLoginAsync(rec.Info.Id)
        Return Await BuildSessionAsync(rec.Info)
    End Function

    ''' <summary>按管理员账号查自己的组织（每个管理员同一时间只有一个组织）。</summary>
    Public Async Function GetMyOrganizationAsync(adminUserId As Long) As Task(Of OrganizationInfo)
        ' The admin check runs before any connection is opened.
        Await EnsureAdminAsync(adminUserId)
        Using conn = Await OpenAsync()
        ' Deleted organizations are not filtered out, but a live one comes first; callers can tell
        ' them apart by DeletedAt.
        Using cmd As New MySqlCommand(
            "SELECT o.id, o.name, o.admin_user_id, u.display_name AS admin_name, " &
            "o.created_by, o.created_at, o.expires_at, o.max_teams, o.deleted_at, " &
            "(SELECT COUNT(*) FROM teams t WHERE t.org_id = o.id AND t.deleted_at IS NULL) AS team_count, o.is_system " &
            "FROM organizations o JOIN users u ON u.id = o.admin_user_id " &
            "WHERE o.admin_user_id = @admin ORDER BY o.deleted_at IS NOT NULL, o.id DESC", conn, Nothing)
            cmd.Parameters.AddWithValue("@admin", adminUserId)
            Using rd = Await cmd.ExecuteReaderAsync()
                ' Only the first row is used. For example, with deleted org 7 and live orgs 3 and
                ' 5, the result is 5, because live rows come first and then the highest id wins.
                If Await rd.ReadAsync() Then
                    Dim org As New OrganizationInfo With {
                        .Id = Convert.ToInt64(rd.GetValue(0)), .Name = Convert.ToString(rd.GetValue(1)),
                        .AdminUserId = Convert.ToInt64(rd.GetValue(2)), .AdminName = Convert.ToString(rd.GetValue(3)),
                        .CreatedBy = Convert.ToInt64(rd.GetValue(4)), .CreatedAt = Convert.ToDateTime(rd.GetValue(5))}
                    org.ExpiresAt = If(rd.IsDBNull(6), CType(Nothing, DateTime?), Convert.ToDateTime(rd.GetValue(6)))
                    org.MaxTeams = Convert.ToInt32(rd.GetValue(7))
                    org.DeletedAt = If(rd.IsDBNull(8), CType(Nothing, DateTime?), Convert.ToDateTime(rd.GetValue(8)))
                    org.TeamCount = Convert.ToInt32(rd.GetValue(9))
                    org.IsSystem = Convert.ToInt32(rd.GetValue(rd.GetOrdinal("is_system"))) = 1
                    Return org
                End If
            End Using
        End Using
        End Using
        ' Reached only when the admin has no organization row at all.
        Return Nothing
    End Function
End Class
