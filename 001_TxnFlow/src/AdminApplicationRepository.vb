' Keeps the requests ordinary users file to become administrators in admin_applications, joined to
' users for names, and moves each one from pending to approved or rejected. CreateAdminApplication
' adds a pending row, but only when the user has no pending row already. Approve and Reject act
' only on a row that is still pending. Approval also sets the user's admin flag and an expiry 30
' days ahead. The two list functions split rows by status, pending for the review queue and
' everything else for history, both newest first, and map each row into AdminApplicationInfo.
Imports TxnFlow.Data

Public NotInheritable Class AdminApplicationInfo
    Public Property Id As Long
    Public Property UserId As Long                  ' 申请者
    Public Property Username As String = ""         ' JOIN users
    Public Property DisplayName As String = ""      ' JOIN users
    Public Property Reason As String = ""           ' 申请理由
    Public Property Status As String = "pending"    ' pending / approved / rejected
    Public Property CreatedAt As Date

    Public ReadOnly Property CreatedText As String
        Get
            ' Shown to the minute with seconds dropped, so 14:05:59 appears as 14:05.
            Return CreatedAt.ToString("yyyy-MM-dd HH:mm")
        End Get
    End Property
End Class

''' <summary>普通用户申请成为管理员</summary>
Public Module AdminApplicationRepository

#Region "管理员申请表 admin_applications"

    ''' <summary>普通用户提交一条管理员申请。检查是否已在待处理队列中。</summary>
    Public Function CreateAdminApplication(userId As Long, ByVal reason As String) As Long

        CheckDatabase(True)

        ' 检查是否已在待处理队列中
        Dim chkCmd As New MySqlCommand(
            "SELECT COUNT(*) FROM admin_applications WHERE user_id=@uid AND status='pending'")
        AddParam(chkCmd, "@uid", userId)
        Dim existing As DataTable = SqlOperate(chkCmd)
        ' The row-count guard keeps an empty result from throwing. COUNT(*) normally returns one
        ' row, so a count of 1 or more means a pending request already exists, and the call throws
        ' before any insert.
        If existing.Rows.Count > 0 AndAlso CLng(existing.Rows(0).Item(0)) > 0 Then
            Throw New InvalidOperationException("您已有待审批的管理员申请，请等待处理结果。")
        End If

        Dim cmd As New MySqlCommand(
            "INSERT INTO admin_applications (user_id, reason, status) VALUES (@uid, @reason, 'pending')")
        AddParam(cmd, "@uid", userId)
        ' A Nothing reason is stored as an empty string, so Reason reads back as "" rather than
        ' failing on NULL.
        AddParam(cmd, "@reason", If(reason, ""))
        SqlExecute(cmd)
        ' The caller gets the id of the application just inserted, as read by GetLastInsertId
        ' straight after the insert.
        Return GetLastInsertId()
    End Function

    ''' <summary>超级管理员获取待审批列表（不返回已拒绝项）。</summary>
    Public Function GetPendingAdminApplications() As List(Of AdminApplicationInfo)
        CheckDatabase(True)
        Dim list As New List(Of AdminApplicationInfo)
        Dim cmd As New MySqlCommand(
            "SELECT A.id, A.user_id, U.username, U.display_name, A.reason, A.status, A.created_at
             FROM admin_applications A
             JOIN users U ON U.id = A.user_id
             WHERE A.status = 'pending'
             ORDER BY A.created_at DESC")
        ' Approved and rejected rows are both left out. Because of the inner join, an application
        ' whose user row no longer exists is not listed.
        Dim result As DataTable = SqlOperate(cmd)
        For Each row As DataRow In result.Rows
            list.Add(New AdminApplicationInfo With {
                .Id = CLng(row("id")),
                .UserId = CLng(row("user_id")),
                .Username = row("username").ToString(),
                .DisplayName = row("display_name").ToString(),
                .Reason = row("reason").ToString(),
                .Status = row("status").ToString(),
                .CreatedAt = CDate(row("created_at"))
            })
        Next
        Return list
    End Function

    ''' <summary>超级管理员获取审批历史列表。</summary>
    Public Function GetAdminApplicationHistory() As List(Of AdminApplicationInfo)
        CheckDatabase(True)
        Dim list As New List(Of AdminApplicationInfo)
        Dim cmd As New MySqlCommand(
            "SELECT A.id, A.user_id, U.username, U.display_name, A.reason, A.status, A.created_at
             FROM admin_applications A
             JOIN users U ON U.id = A.user_id
             WHERE A.status <> 'pending'
             ORDER BY A.created_at DESC")
        ' `<> 'pending'` covers both approved and rejected rows. The same inner join drops
        ' applications whose user row is missing.
        Dim result As DataTable = SqlOperate(cmd)
        For Each row As DataRow In result.Rows
            list.Add(New AdminApplicationInfo With {
                .Id = CLng(row("id")),
                .UserId = CLng(row("user_id")),
                .Username = row("username").ToString(),
                .DisplayName = row("display_name").ToString(),
                .Reason = row("reason").ToString(),
                .Status = row("status").ToString(),
                .CreatedAt = CDate(row("created_at"))
            })
        Next
        Return list
    End Function

    ''' <summary>审批通过时，将用户设为管理员</summary>
    Public Sub ApproveAdminApplication(appId As Long)

        CheckDatabase(True)

        ' Only a pending application is approved; approving it again changes nothing.
        Dim chkCmd As New MySqlCommand(
            "SELECT COUNT(*) FROM admin_applications WHERE id=@id AND status='pending'")
        AddParam(chkCmd, "@id", appId)
        ' An unknown id or an already rejected application also returns here with no error, so the
        ' users table is left as it was.
        If CLng(SqlOperate(chkCmd).Rows(0).Item(0)) = 0 Then Return

        ' 将申请改为已通过
        Dim cmd As New MySqlCommand(
            "UPDATE admin_applications SET status='approved' WHERE id=@id")
        AddParam(cmd, "@id", appId)
        ' Status and user rights are changed by two separate statements. The second one finds the
        ' user through this application row rather than from a value passed in.
        SqlExecute(cmd)
        ' 将用户升为管理员， AdminExpiresAt 默认为30天后
        cmd = New MySqlCommand(
            "UPDATE users SET is_admin=1, admin_expires_at=DATE_ADD(CURDATE(), INTERVAL 30 DAY) " &
            " WHERE id=(SELECT user_id FROM admin_applications WHERE id=@id)")
        AddParam(cmd, "@id", appId)
        SqlExecute(cmd)
    End Sub

    ''' <summary>审批拒绝，只改状态</summary>
    Public Sub RejectAdminApplication(appId As Long)

        CheckDatabase(True)

        Dim cmd As New MySqlCommand(
            "UPDATE admin_applications SET status='rejected' WHERE id=@id AND status='pending'")
        AddParam(cmd, "@id", appId)
        SqlExecute(cmd)
    End Sub

#End Region

End Module
