''' <summary>用户信息。</summary>
Public NotInheritable Class UserInfo
    Public Property Id As Long
    Public Property Username As String = ""
    Public Property DisplayName As String = ""
    Public Property CreatedBy As Long?
    Public Property TeamNames As String = ""      ' 从用户所属团队聚合
    Public Property IsAdmin As Boolean                  ' 是否为管理员
    Public Property IsSuperAdmin As Boolean
    Public Property AdminExpiresAt As Date?             ' NULL=永久/未设置；仅 IsAdmin=True 时有意义
    Public Property OrgCreateQuota As Integer

    Public Property IsSelfRegistered As Boolean
    Public Property IsTeamOnly As Boolean
    Public Property IsOrgManaged As Boolean       ' 由机构管理员创建
    Public Property HomeOrgId As Long?            ' 所属机构 ID（Nothing = 系统用户）
    Public Property IsSystemOrgMember As Boolean
    Public Property MaxTeams As Integer = 3        ' 最多可创建团队数
    Public Property IsSystem As Boolean
    Public Property TeamCount As Integer                ' 所属团队数量
    Public Property UserCount As Integer                ' 创建的用户数量
    Public Property IsActive As Boolean = True          ' 启停状态
    Public Property RepeatRemindMinutes As Integer = 10         ' 未完成进行时，重复提醒的间隔（分钟）
    Public Property SnoozeMinutes As Integer = 10         ' 主动暂停的时间（分钟）
    Public Property CheckIntervalSeconds As Integer = 30  ' 每隔多少秒检查一次
    Public Property LastLoginAt As Date?
    Public Property CreatedAt As Date

    ''' <summary>超级管理员 / 管理员 / 成员</summary>
    Public ReadOnly Property RoleText As String
        Get
            ' The super-admin flag is checked first, so a user with both flags shows as 超级管理员.
            Return If(IsSuperAdmin, "超级管理员", If(IsAdmin, "管理员", "成员"))
        End Get
    End Property

    ''' <summary>当前管理员有效期是否已到（SuperAdmin 永不过期）</summary>
    Public ReadOnly Property IsExpired As Boolean
        Get
            ' Only a non-super admin with a set expiry can expire. Members, super admins and
            ' admins with no expiry always report False.
            If IsSuperAdmin OrElse Not IsAdmin OrElse Not AdminExpiresAt.HasValue Then Return False

            ' The boundary instant counts as expired. An expiry stored as midnight makes this True
            ' from 00:00:00 of that day, compared against local Date.Now.
            Return AdminExpiresAt.Value <= Date.Now
        End Get
    End Property

    ''' <summary>非管理员 = —，超级管理员或未设置 = 永久，否则为到期时间（过期时附注）</summary>
    Public ReadOnly Property ExpiryText As String
        Get
            If Not IsAdmin Then Return "—"
            If IsSuperAdmin Then Return "永久"
            If Not AdminExpiresAt.HasValue Then Return "永久"
            ' Uses the same rule as IsExpired, so the 已过期 suffix appears once the expiry time has
            ' been reached.
            Return AdminExpiresAt.Value.ToString("yyyy-MM-dd HH:mm") &
                    If(IsExpired, "（已过期）", "")
        End Get
    End Property

    ''' <summary>启用 = '启用'，停用 = '停用'。</summary>
    Public ReadOnly Property ActiveText As String
        Get
            Return If(IsActive, "启用", "停用")
        End Get
    End Property

    Public ReadOnly Property TeamText As String
        Get
            ' A value that is only spaces is treated as having no teams and shows "—".
            Return If(Not String.IsNullOrWhiteSpace(TeamNames), TeamNames, "—")
        End Get
    End Property

    Public ReadOnly Property LastLoginText As String
        Get
            ' The invariant culture keeps ":" as the time separator whatever the current culture
            ' is.
            Return If(LastLoginAt.HasValue, LastLoginAt.Value.ToString("MM-dd HH:mm", System.Globalization.CultureInfo.InvariantCulture), "—")
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' Full-width parentheses wrap the login name. DisplayName "Ops" with Username "ops01"
        ' gives "Ops（ops01）".
        Return $"{DisplayName}（{Username}）"
    End Function

End Class
