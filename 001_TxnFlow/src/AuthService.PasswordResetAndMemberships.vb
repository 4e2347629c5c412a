' Handles an administrator resetting another user's password, and lists the organizations and
' teams a given user can see. ResetPasswordAsync first calls EnsureAdminWritableAsync and checks
' the password length. It then reads the target's is_self_registered flag, which adds a
' super-admin check. After that it updates the hash and deletes the user's auth_tokens rows, all
' on one connection. The two list methods each run a single query bound to @user and return rows
' ordered by name.
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports TxnFlow.Data

Partial Public NotInheritable Class AuthService

    ''' <summary>管理员重置用户密码；自助注册账号仅超级管理员可重置，重置后清除该用户的登录令牌。</summary>
    Public Async Function ResetPasswordAsync(adminUserId As Long, targetUserId As Long, newPassword As String) As Task
        Await EnsureAdminWritableAsync(adminUserId)
        ' Nothing or "" fails, and so does a five-character password such as "abc12", before any
        ' database call is made.
        If String.IsNullOrEmpty(newPassword) OrElse newPassword.Length < 6 Then
            Throw New AuthException("密码至少 6 位。")
        End If
        Using conn = Await OpenAsync()
            Using chk As New MySqlCommand("SELECT is_self_registered FROM users WHERE id = @id", conn)
                chk.Parameters.AddWithValue("@id", targetUserId)
                Dim selfRegObj = Await chk.ExecuteScalarAsync()
                ' A missing user row gives Nothing, and a NULL flag gives DBNull, so neither needs
                ' super-admin rights. For a missing row, the update and delete that follow match
                ' zero rows and raise no error.
                If selfRegObj IsNot Nothing AndAlso selfRegObj IsNot DBNull.Value AndAlso Convert.ToInt32(selfRegObj) = 1 Then
                    If Not Await IsSuperAdminAsync(adminUserId) Then
                        Throw New AuthException("不能重置自助注册账号的密码。")
                    End If
                End If
            End Using
            Using cmd As New MySqlCommand("UPDATE users SET password_hash = @hash WHERE id = @id", conn)
                cmd.Parameters.AddWithValue("@hash", PasswordHasher.Hash(newPassword))
                cmd.Parameters.AddWithValue("@id", targetUserId)
                Await cmd.ExecuteNonQueryAsync()
            End Using
            ' Removing the stored tokens means any login made with the old password must start
            ' again.
            Using cmd As New MySqlCommand("DELETE FROM auth_tokens WHERE user_id = @id", conn)
                cmd.Parameters.AddWithValue("@id", targetUserId)
                Await cmd.ExecuteNonQueryAsync()
            End Using
        End Using
    End Function

    ''' <summary>普通用户能看到的机构列表:自己是管理员、本人归属该机构、或自己所在团队挂靠在其下。</summary>
    Public Async Function GetUserOrganizationsAsync(userId As Long) As Task(Of List(Of OrganizationInfo))
        ' An organization counts as visible when any of the four OR branches holds: it names the
        ' user as admin, lists the user in org_admins, is the user's home_org_id, or holds a team
        ' the user belongs to. Rows with deleted_at set are left out.
        Dim sql = "SELECT DISTINCT o.id,o.name,o.admin_user_id,o.created_by FROM organizations o WHERE o.deleted_at IS NULL AND " &
                  "(o.admin_user_id=@user OR EXISTS (SELECT 1 FROM org_admins a WHERE a.org_id=o.id AND a.user_id=@user) " &
                  "OR EXISTS (SELECT 1 FROM users u WHERE u.id=@user AND u.home_org_id=o.id) " &
                  "OR EXISTS (SELECT 1 FROM team_members m JOIN teams t ON t.id=m.team_id WHERE m.user_id=@user AND t.org_id=o.id)) " &
                  "ORDER BY o.name"
        Dim list As New List(Of OrganizationInfo)
        Using conn = Await OpenAsync()
            Using cmd As New MySqlCommand(sql, conn)
                cmd.Parameters.AddWithValue("@user", userId)
                Using reader = Await cmd.ExecuteReaderAsync()
                    While Await reader.ReadAsync()
                        ' Columns are read by position 0–3, so the SELECT list must keep the order
                        ' id, name, admin_user_id, created_by.
                        list.Add(New OrganizationInfo With {.Id = Convert.ToInt64(reader.GetValue(0)), .Name = Convert.ToString(reader.GetValue(1)), .AdminUserId = Convert.ToInt64(reader.GetValue(2)), .CreatedBy = Convert.ToInt64(reader.GetValue(3))})
                    End While
                End Using
            End Using
        End Using
        Return list
    End Function

    ''' <summary>普通用户能看到的团队列表:自己加入、创建或管理的团队，以及自己管理的机构下的团队。</summary>
    Public Async Function GetUserTeamsAsync(userId As Long) As Task(Of List(Of TeamInfo))
        Dim list As New List(Of TeamInfo)
        ' The team_members join is limited to @user, so m.user_id is non-null only when the user
        ' is a member. The INNER JOIN on users drops any team whose creator row is missing.
        Const sql As String =
            "SELECT t.id, t.name, t.created_by, t.created_at, t.function_type, t.org_id, og.name AS org_name, " &
            "(SELECT COUNT(*) FROM team_members x WHERE x.team_id = t.id) AS member_count, " &
            "tc.admin_expires_at AS creator_expires_at, tc.is_super_admin AS creator_is_super, " &
            "og.expires_at AS org_expires_at " &
            "FROM teams t LEFT JOIN team_members m ON m.team_id = t.id AND m.user_id = @user " &
            "INNER JOIN users tc ON tc.id = t.created_by " &
            "LEFT JOIN organizations og ON og.id = t.org_id " &
            "WHERE t.deleted_at IS NULL " &
            "AND (m.user_id = @user " &
            "OR t.created_by = @user " &
            "OR EXISTS (SELECT 1 FROM team_managers tm WHERE tm.team_id = t.id AND tm.user_id = @user) " &
            "OR EXISTS (SELECT 1 FROM organizations o WHERE o.id = t.org_id " &
            "AND (o.admin_user_id = @user " &
            "OR EXISTS (SELECT 1 FROM org_admins oa WHERE oa.org_id = o.id AND oa.user_id = @user)))) " &
            "ORDER BY t.name"
        Using conn = Await OpenAsync()
            Using cmd As New MySqlCommand(sql, conn)
                cmd.Parameters.AddWithValue("@user", userId)
                Using reader = Await cmd.ExecuteReaderAsync()
                    While Await reader.ReadAsync()
                        ' MapTeam receives each row exactly as selected here. A renamed or
                        ' reordered column must be changed there too.
                        list.Add(MapTeam(reader))
                    End While
                End Using
            End Using
        End Using
        Return list
    End Function
End Class
