' Reads team membership requests from team_requests. This single table holds both users asking to
' join and admins inviting users, told apart by direction. Every live read goes through
' ReadRequests, which appends a WHERE fragment to the shared RequestSelect text, binds its one @id
' value and maps the rows into TeamRequestInfo. The public readers pick the fragment: one team's
' requests, or the pending or handled requests of the teams a given admin created. Of the obsolete
' members, the readers forward to these methods using the admin id held in CheckAuth, and the two
' writers have empty bodies, so calling them changes nothing.
Imports TxnFlow.Data

' ======== TeamRequestInfo 数据类 ========

Public NotInheritable Class TeamRequestInfo
    Public Property Id As Long
    Public Property TeamId As Long
    Public Property TeamName As String = ""
    Public Property UserId As Long                ' 请求者（user）= 被邀请者（admin_invite）
    Public Property UserName As String = ""
    Public Property Direction As String = ""      ' user_request|admin_invite
    Public Property Status As String = "pending"
    Public Property CreatedAt As Date
    Public Property Note As String = ""

    Public ReadOnly Property DirectionText As String
        Get
            ' Any direction other than "admin_invite", including an empty one, is labelled as a
            ' user request.
            Return If(Direction = "admin_invite", "管理员邀请", "用户申请")
        End Get
    End Property

    Public ReadOnly Property StatusText As String
        Get
            Select Case Status
                Case "approved" : Return "已同意"
                Case "rejected" : Return "已拒绝"
                Case "cancelled" : Return "已取消"
                ' "pending", an empty status or any unrecognised value all display as 待处理.
                Case Else : Return "待处理"
            End Select
        End Get
    End Property

    Public ReadOnly Property CreatedText As String
        Get
            ' Month and day only, with no year, so requests from different years can show the same
            ' text.
            Return CreatedAt.ToString("MM-dd HH:mm")
        End Get
    End Property
End Class

''' <summary>团队申请表（user ↔ admin 双向共用一张表，以 direction 区分方向）。</summary>
Public Module TeamRequestRepository

#Region "旧版兼容方法"

    ''' <summary>旧版——已弃用，请通过 AuthService.RequestJoinTeamAsync 申请。</summary>
    <Obsolete("Use AuthService.RequestJoinTeamAsync")>
    Public Sub CreateTeamRequest(teamId As Long, userId As Long)
    End Sub

    ''' <summary>旧版接口 — 转发到 GetMemberRequestsForTeam。</summary>
    <Obsolete("Use GetMemberRequestsForTeam")>
    Public Function GetTeamRequests(teamId As Long) As List(Of TeamRequestInfo)
        ' Forwards to the team reader and returns rows of every status, not just pending ones.
        Return GetMemberRequestsForTeam(teamId)
    End Function

    ''' <summary>旧版新方法——已弃用，改用 GetAdminVisiblePendingMemberRequests。</summary>
    <Obsolete("Use GetAdminVisiblePendingMemberRequests")>
    Public Function GetPendingTeamRequests(Optional orgId As Long? = Nothing) As List(Of TeamRequestInfo)
        ' The result depends on CheckAuth.AdminID having been set before the call. The list holds
        ' only teams created by that administrator.
        Return GetAdminVisiblePendingMemberRequests(CheckAuth.AdminID)
    End Function

    ''' <summary>旧版新方法——已弃用，改用 GetAdminVisibleMemberRequestHistory。</summary>
    <Obsolete("Use GetAdminVisibleMemberRequestHistory")>
    Public Function GetTeamRequestHistory() As List(Of TeamRequestInfo)
        Return GetAdminVisibleMemberRequestHistory(CheckAuth.AdminID)
    End Function

    ''' <summary>旧版——已弃用，请通过 AuthService.ApproveJoinRequestAsync / RejectJoinRequestAsync 审批。</summary>
    <Obsolete("Use AuthService.ApproveJoinRequestAsync / RejectJoinRequestAsync")>
    Public Sub SetTeamRequestStatus(requestId As Long, status As String)
    End Sub

#End Region

    ''' <summary>
    ''' The text deliberately ends in "WHERE ", so every caller must supply a condition.
    ''' ReadRequests reads columns back by the aliases team_name and user_name.
    ''' </summary>
    Private Const RequestSelect As String =
        "SELECT r.id, r.team_id, t.name AS team_name, r.user_id, u.display_name AS user_name, r.direction, r.status, r.created_at, r.note " &
        "FROM team_requests r INNER JOIN teams t ON t.id = r.team_id INNER JOIN users u ON u.id = r.user_id WHERE "

    ''' <summary>Every request of one team, newest first.</summary>
    Public Function GetMemberRequestsForTeam(teamId As Long) As List(Of TeamRequestInfo)
        Return ReadRequests("r.team_id = @id", teamId)
    End Function

    ''' <summary>Pending requests for the teams this admin created.</summary>
    Public Function GetAdminVisiblePendingMemberRequests(adminId As Long) As List(Of TeamRequestInfo)
        ' Visibility follows teams.created_by, not membership. An admin sees a request only when
        ' its team's created_by equals adminId.
        Return ReadRequests("r.status = 'pending' AND t.created_by = @id", adminId)
    End Function

    ''' <summary>Handled requests for the teams this admin created.</summary>
    Public Function GetAdminVisibleMemberRequestHistory(adminId As Long) As List(Of TeamRequestInfo)
        ' Anything not pending counts as handled: approved, rejected, cancelled or any other
        ' stored value.
        Return ReadRequests("r.status <> 'pending' AND t.created_by = @id", adminId)
    End Function

    Private Function ReadRequests(whereSql As String, id As Long) As List(Of TeamRequestInfo)
        CheckDatabase(True)
        ' When two requests share a created_at value, the higher id comes first, so the order is
        ' the same on every read.
        Dim cmd As New MySqlCommand(RequestSelect & whereSql & " ORDER BY r.created_at DESC, r.id DESC")
        ' Only @id is bound, so every fragment must refer to its value by that name. The fragment
        ' is joined into the SQL as text, which is why the method is private and fed only fixed
        ' strings.
        AddParam(cmd, "@id", id)
        Dim list As New List(Of TeamRequestInfo)
        For Each row As DataRow In SqlOperate(cmd).Rows
            list.Add(New TeamRequestInfo With {
                .Id = CLng(row("id")),
                .TeamId = CLng(row("team_id")),
                .TeamName = row("team_name").ToString(),
                .UserId = CLng(row("user_id")),
                .UserName = row("user_name").ToString(),
                .Direction = row("direction").ToString(),
                .Status = row("status").ToString(),
                .CreatedAt = CDate(row("created_at")),
                .Note = row("note").ToString()
            })
        Next
        Return list
    End Function

End Module

''' <summary>The administrator the legacy request lists are read for; the start sets it at login.</summary>
Public Module CheckAuth
    ''' <summary>
    ''' A module-level value, so one AdminID is shared by every caller in the process until it is
    ''' set again.
    ''' </summary>
    Public Property AdminID As Long
End Module
