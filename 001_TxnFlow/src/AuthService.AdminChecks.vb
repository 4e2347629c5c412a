' Permission guards for admin operations in AuthService, each opening its own connection through
' OpenAsync and running one parameterized query. The two Ensure methods throw AuthException on
' failure, while IsAssignableUserAsync returns a Boolean and throws nothing of its own.
Option Strict On
Option Explicit On

Imports TxnFlow.Data

Partial Public NotInheritable Class AuthService

    Private Async Function EnsureAdminAsync(userId As Long) As Task
        Using conn = Await OpenAsync()
            Using cmd As New MySqlCommand("SELECT is_admin, is_active FROM users WHERE id = @id", conn)
                cmd.Parameters.AddWithValue("@id", userId)
                Using r = Await cmd.ExecuteReaderAsync()
                    ' A missing user row fails here, before either flag is read.
                    If Not Await r.ReadAsync() Then Throw New AuthException("账号不存在。")
                    ' The admin flag is checked before the active flag, so an inactive non-admin
                    ' gets the admin message rather than the deactivated one.
                    If Convert.ToInt32(r.GetValue(0)) <> 1 Then Throw New AuthException("只有管理员可以执行该操作。")
                    If Convert.ToInt32(r.GetValue(1)) <> 1 Then Throw New AuthException("账号已停用。")
                End Using
            End Using
        End Using
    End Function

    Private Async Function EnsureTeamOwnerAsync(adminUserId As Long, teamId As Long) As Task
        Using conn = Await OpenAsync()
            Using cmd As New MySqlCommand("SELECT created_by FROM teams WHERE id = @id", conn)
                cmd.Parameters.AddWithValue("@id", teamId)
                Dim creatorObj = Await cmd.ExecuteScalarAsync()
                ' A missing team gives Nothing, and a NULL created_by gives DBNull; both are
                ' reported as a missing team.
                If creatorObj Is Nothing OrElse creatorObj Is DBNull.Value Then Throw New AuthException("团队不存在。")
                If Convert.ToInt64(creatorObj) <> adminUserId Then Throw New AuthException("只能管理自己创建的团队。")
            End Using
        End Using
    End Function

    Private Async Function IsAssignableUserAsync(adminUserId As Long, targetUserId As Long) As Task(Of Boolean)
        Using conn = Await OpenAsync()
            ' Matches a target created by this admin or the admin themselves, so a result of 0
            ' means not assignable.
            Using cmd As New MySqlCommand("SELECT COUNT(*) FROM users WHERE id = @id AND (created_by = @admin OR id = @admin)", conn)
                cmd.Parameters.AddWithValue("@id", targetUserId)
                cmd.Parameters.AddWithValue("@admin", adminUserId)
                Return Convert.ToInt32(Await cmd.ExecuteScalarAsync()) > 0
            End Using
        End Using
    End Function

End Class
