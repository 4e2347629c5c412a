''' <summary>
''' Carries the signed-in user's identity, memberships, admin flags and reminder settings, and
''' derives display text and an admin-expiry check from them. The derived properties are recomputed
''' on every read from the current Teams list and admin fields, so they always reflect later changes
''' to those properties.
''' </summary>
Public NotInheritable Class UserSession
    Public Property UserId As Long
    Public Property Username As String = ""
    Public Property DisplayName As String = ""
    Public Property Teams As New List(Of TeamInfo)
    Public Property Organizations As New List(Of OrganizationInfo)
    Public Property Roles As New List(Of OrgRoleInfo)

    Public Property IsAdmin As Boolean
    Public Property IsSuperAdmin As Boolean
    Public Property AdminExpiresAt As DateTime?

    Public Property OrgCreateQuota As Integer
    Public Property IsSelfRegistered As Boolean
    Public Property IsTeamOnly As Boolean
    Public Property IsOrgManaged As Boolean
    Public Property HomeOrgId As Long?
    Public Property IsSystemOrgMember As Boolean
    Public Property IsReadOnly As Boolean
    Public Property ReadOnlyReason As String = ""

    ' 提醒设置
    Public Property RepeatRemindMinutes As Integer = 10
    Public Property SnoozeMinutes As Integer = 10
    Public Property CheckIntervalSeconds As Integer = 30

    Public ReadOnly Property IsAdminExpired As Boolean
        Get
            ' Super admins never expire, and an admin with no expiry date never expires; expiry
            ' counts from the exact moment, compared against local time.
            Return (Not IsSuperAdmin AndAlso IsAdmin AndAlso AdminExpiresAt.HasValue AndAlso AdminExpiresAt.Value <= Date.Now)
        End Get
    End Property

    ''' <summary>全部所属团队 ID 集合</summary>
    Public ReadOnly Property TeamIds As HashSet(Of Long)
        Get
            ' A new set is built on each read, so adding to it changes nothing, and duplicate team
            ' IDs collapse to one.
            Return New HashSet(Of Long)(Teams.Select(Function(t) t.Id))
        End Get
    End Property

    Public ReadOnly Property TeamDisplay As String
        Get
            If Teams Is Nothing OrElse Teams.Count = 0 Then Return "个人用户"
            Dim teamNames = Teams.Select(Function(t) t.Name).ToArray
            If teamNames.Length <= 3 Then Return String.Join("、", teamNames)
            ' With five teams A to E this yields "A、B、C 等5个团队"; three or fewer are all listed.
            Return String.Join("、", teamNames.Take(3)) & " 等" & teamNames.Length & "个团队"
        End Get
    End Property

    Public ReadOnly Property Caption As String
        Get
            ' For user Li in teams A and B this gives "Li（A、B）".
            Return $"{DisplayName}（{TeamDisplay}）"
        End Get
    End Property
End Class
