' Plain data holders for teams, organizations, operation log entries, organization roles,
' recurring events, organization events and join requests. Each class pairs settable fields with
' read-only properties that work out status flags and display text again on every read. Expiry
' checks compare against the current local clock, so the same object can change status as time
' passes. Nullable fields mark an absent value, such as no expiry, not deleted or no team scope,
' and the text properties turn those into placeholders like a dash or the permanent label.
Option Strict On
Option Explicit On

Public NotInheritable Class TeamInfo
    Public Property Id As Long
    Public Property Name As String = ""
    Public Property CreatedBy As Long
    Public Property MemberCount As Integer
    Public Property CreatedAt As Date
    Public Property CreatorExpiresAt As Date?
    Public Property OrgExpiresAt As Date?
    ''' <summary>
    ''' A settable flag kept apart from IsOrgExpired, which is worked out from OrgExpiresAt rather
    ''' than stored.
    ''' </summary>
    Public Property IsExpired As Boolean
    Public ReadOnly Property IsOrgExpired As Boolean
        Get
            ' Uses <= so the exact expiry instant already counts as expired; when there is no
            ' expiry date the result is False.
            Return Me.OrgExpiresAt.HasValue AndAlso Me.OrgExpiresAt.Value <= Date.Now
        End Get
    End Property

    Public Property OrgId As Long?
    Public Property OrgName As String = ""
    Public Property DeletedAt As Date?
    Public Property FunctionType As String = ""
    Public ReadOnly Property IsDeleted As Boolean
        Get
            ' A team counts as deleted as soon as any deletion time is set; the time's value is
            ' not checked against now.
            Return Me.DeletedAt.HasValue
        End Get
    End Property

    Public ReadOnly Property IsFunctional As Boolean
        Get
            ' A whitespace-only FunctionType counts as not functional, so StatusText-style callers
            ' see an ordinary team.
            Return Not String.IsNullOrWhiteSpace(Me.FunctionType)
        End Get
    End Property

    ''' <summary>
    ''' Maps known function type codes to labels; an unknown but non-blank code gets the generic
    ''' functional-team label, and a blank one gives an empty string.
    ''' </summary>
    Public ReadOnly Property FunctionText As String
        Get
            If Me.FunctionType = "extension" Then Return "延期团队"

            Select Case Me.FunctionType
                Case "extension" : Return "组织延期"
                Case "approval" : Return "创建组织审批"
                Case "team_limit" : Return "团队数量管理"
                Case "account" : Return "账号管理"
                Case "org_lifecycle" : Return "组织删除恢复"
                Case "org_create" : Return "组织创建"
                Case Else : Return If(Me.IsFunctional, "功能团队", "")
            End Select
        End Get
    End Property

    Public ReadOnly Property StatusText As String
        Get
            Return If(Me.IsDeleted, "已删除", "正常")
        End Get
    End Property

    Public ReadOnly Property DisplayText As String
        Get
            Return $"{Me.Name}（{Me.MemberCount} 人）"
        End Get
    End Property

    Public ReadOnly Property CreatedText As String
        Get
            ' Date.MinValue, the default for an unset Date, is shown as a dash instead of year
            ' 0001.
            Return If(Me.CreatedAt = Date.MinValue, "—", Me.CreatedAt.ToString("yyyy-MM-dd HH:mm"))
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return Me.Name
    End Function
End Class

Public NotInheritable Class OrganizationInfo
    Public Property Id As Long
    Public Property Name As String = ""
    Public Property AdminUserId As Long
    Public Property AdminName As String = ""
    Public Property CreatedBy As Long
    Public Property CreatedAt As Date
    Public Property ExpiresAt As Date?
    Public Property DeletedAt As Date?
    ''' <summary>
    ''' Defaults to 3 for a new object; a value of 0 or less means unlimited (see TeamLimit).
    ''' </summary>
    Public Property MaxTeams As Integer = 3
    Public Property IsSystem As Boolean
    Public Property TeamCount As Integer

    ''' <summary>The team limit; Nothing when there is none (max_teams of 0 or less).</summary>
    Public ReadOnly Property TeamLimit As Integer?
        Get
            ' The CType is needed because If(cond, Integer, Nothing) would infer Integer and turn
            ' Nothing into 0; for example MaxTeams 0 gives Nothing, MaxTeams 5 gives 5.
            Return If(Me.MaxTeams > 0, Me.MaxTeams, CType(Nothing, Integer?))
        End Get
    End Property
    Public ReadOnly Property IsDeleted As Boolean
        Get
            Return Me.DeletedAt.HasValue
        End Get
    End Property

    Public ReadOnly Property IsExpired As Boolean
        Get
            Return Me.ExpiresAt.HasValue AndAlso Me.ExpiresAt.Value <= Date.Now
        End Get
    End Property

    Public ReadOnly Property ExpiryText As String
        Get
            ' No expiry date means the organization never expires, so the permanent label is shown
            ' and IsExpired stays False.
            If Not Me.ExpiresAt.HasValue Then Return "永久"
            Return Me.ExpiresAt.Value.ToString("yyyy-MM-dd HH:mm") & If(Me.IsExpired, "（已过期）", "")
        End Get
    End Property

    Public ReadOnly Property StatusText As String
        Get
            ' Deletion is checked first, so an organization that is both deleted and past its
            ' expiry shows the deleted label.
            If Me.IsDeleted Then Return "已解散"
            If Me.IsExpired Then Return "已过期"
            Return "正常"
        End Get
    End Property

    Public ReadOnly Property CreatedText As String
        Get
            Return Me.CreatedAt.ToString("yyyy-MM-dd HH:mm")
        End Get
    End Property
End Class

''' <summary>
''' One audit entry whose optional organization, team and role ids decide its TargetType; the name
''' fields hold text for display.
''' </summary>
Public NotInheritable Class OperationLogInfo
    Public Property Id As Long
    Public Property OrgId As Long?

    Public Property OrgName As String = ""
    Public Property TeamId As Long?

    Public Property TeamName As String = ""
    Public Property RoleId As Long?

    Public Property RoleName As String = ""
    Public Property UserName As String = ""
    Public Property Action As String = ""
    Public Property Note As String = ""
    Public Property CreatedAt As Date

    ''' <summary>What the entry is about: "team" when it names a team, else "organization" when it names one, else "system".</summary>
    Public ReadOnly Property TargetType As String
        Get
            If Me.TeamId.HasValue Then Return "team"
            If Me.OrgId.HasValue Then Return "organization"
            Return "system"
        End Get
    End Property

    Public ReadOnly Property CreatedText As String
        Get
            ' Includes seconds, unlike the minute-level timestamps of the other classes, so
            ' entries written close together can still be ordered by eye.
            Return Me.CreatedAt.ToString("yyyy-MM-dd HH:mm:ss")
        End Get
    End Property
End Class

Public NotInheritable Class OrgRoleInfo
    Public Property Id As Long
    Public Property OrgId As Long
    Public Property Name As String = ""
    Public Property MemberCount As Integer
    Public ReadOnly Property DisplayText As String
        Get
            Return $"{Me.Name}（{Me.MemberCount} 人）"
        End Get
    End Property
End Class

Public NotInheritable Class RecurringEventInfo
    Public Property Id As Long
    Public Property UserId As Long
    Public Property Title As String = ""
    Public Property Content As String = ""
    Public Property Frequency As String = "daily"

    ''' <summary>
    ''' New events default to 09:00 when no time is given.
    ''' </summary>
    Public Property TimeOfDay As TimeSpan = New TimeSpan(9, 0, 0)

    Public Property Weekday As Integer?
    Public Property DayOfMonth As Integer?
    Public Property MonthOfYear As Integer?

    Public Property NextAt As Date?
    Public Property IsActive As Boolean = True

    Public Property CreatedAt As Date

    Public ReadOnly Property FrequencyText As String
        Get
            Select Case Me.Frequency
                Case "daily" : Return "每天"
                Case "weekly" : Return "每星期"
                Case "monthly" : Return "每月"
                Case "yearly" : Return "每年"
                ' An unrecognised frequency code is shown as it stands instead of being hidden.
                Case Else : Return Me.Frequency
            End Select
        End Get
    End Property

    Public ReadOnly Property ScheduleText As String
        Get
            ' Shows only frequency and hour:minute, zero-padded; a TimeOfDay of 9:05:30 gives "…
            ' 09:05", dropping the seconds and ignoring the weekday, day and month fields.
            Return $"{Me.FrequencyText} {Me.TimeOfDay.Hours:00}:{Me.TimeOfDay.Minutes:00}"

        End Get
    End Property

    Public ReadOnly Property NextText As String
        Get
            ' Nothing means no next run is scheduled, shown as a dash.
            Return If(Me.NextAt Is Nothing, "—", Me.NextAt.Value.ToString("yyyy-MM-dd HH:mm"))
        End Get
    End Property
End Class

Public NotInheritable Class OrgEventInfo
    Public Property Id As Long
    Public Property OrgId As Long
    Public Property OrgName As String = ""
    Public Property TeamId As Long?

    Public Property TeamName As String = ""
    Public Property RoleId As Long?

    Public Property RoleName As String = ""
    Public Property EventType As String = ""
    Public Property Title As String = ""
    Public Property Content As String = ""
    Public Property Status As String = ""
    Public Property CreatedAt As Date
    Public ReadOnly Property ScopeText As String
        Get
            ' Scope depends only on TeamId; RoleId does not affect it, so a role-only event still
            ' counts as organization-wide.
            Return If(Me.TeamId Is Nothing, "组织事件", "团队事件")
        End Get
    End Property

    Public ReadOnly Property CreatedText As String
        Get
            Return Me.CreatedAt.ToString("yyyy-MM-dd HH:mm")
        End Get
    End Property
End Class

Public NotInheritable Class OrgJoinRequestInfo
    Public Property Id As Long
    Public Property OrgId As Long
    Public Property OrgName As String = ""
    Public Property UserId As Long
    Public Property UserName As String = ""
    Public Property Reason As String = ""
    ''' <summary>
    ''' New requests start as "pending" until the status is changed elsewhere.
    ''' </summary>
    Public Property Status As String = "pending"
    Public Property CreatedAt As Date
    Public ReadOnly Property CreatedText As String
        Get
            Return Me.CreatedAt.ToString("yyyy-MM-dd HH:mm")
        End Get
    End Property
End Class
