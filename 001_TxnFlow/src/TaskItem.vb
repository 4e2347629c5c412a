' Carries one task as loaded for display and derives the text columns shown for it. The task
' includes ownership, team, org and role links, reminder and defer scheduling, and deletion
' timestamps. Several computed properties compare against DateTime.Now on every read, so their
' results change as time passes even when no field changes. IsDeferred feeds both IsOverdue and
' RemainingText, so an active defer hides the overdue state. IsReadOnlyTask combines the three
' expiry flags.
Imports System.Globalization

Public NotInheritable Class TaskItem
    Public Property Id As Long
    Public Property Title As String = ""
    Public Property Detail As String = ""
    Public Property Priority As Integer = 2
    Public Property Status As String = "todo"
    Public Property Scope As String = "personal"
    Public Property OwnerId As Long
    Public Property OwnerName As String = ""
    Public Property TeamId As Long?
    Public Property TeamName As String = ""
    Public Property OrgId As Long?
    Public Property OrgName As String = ""
    Public Property RoleId As Long?
    Public Property RoleName As String = ""
    Public Property TeamExpired As Boolean
    Public Property OwnerExpired As Boolean
    Public Property HandlerId As Long?
    Public Property HandlerName As String = ""
    Public Property LastProcessedAt As DateTime?
    Public Property DueAt As DateTime?
    Public Property RemindBeforeMinutes As Integer = 15
    Public Property RepeatRemindMinutes As Integer?
    Public Property DeferredUntil As DateTime?
    Public Property DeferReason As String = ""
    Public Property DeferredAt As DateTime?
    Public Property DeferCount As Integer
    Public Property NextRemindAt As DateTime?
    Public Property LastRemindAt As DateTime?
    Public Property CompletedAt As DateTime?
    Public ReadOnly Property CompletedText As String
        Get
            ' Unlike the neighbouring text properties, this uses the current culture and returns
            ' an empty string, not a dash, when unset.
            Return If(CompletedAt.HasValue, CompletedAt.Value.ToString("yyyy-MM-dd HH:mm"), "")
        End Get
    End Property
    Public Property CreatedAt As DateTime
    Public Property UpdatedAt As DateTime
    Public Property DeletedAt As DateTime?
    Public ReadOnly Property DeletedText As String
        Get
            Return If(DeletedAt.HasValue, DeletedAt.Value.ToString("yyyy-MM-dd HH:mm"), "—")
        End Get
    End Property
    Public ReadOnly Property PurgeRemainText As String
        Get
            If Not DeletedAt.HasValue Then Return "—"
            ' Counts down a 365-day window from deletion. CInt rounds to the nearest whole number,
            ' so 100.6 days elapsed gives 365 - 101 = 264 days. A result of zero or less shows the
            ' pending-cleanup label.
            Dim days = 365 - CInt((Date.Now - DeletedAt.Value).TotalDays)
            If days <= 0 Then Return "即将清理"
            Return $"{days} 天"
        End Get
    End Property
    Public Property OrgExpired As Boolean

    Public ReadOnly Property IsReadOnlyTask As Boolean
        Get
            ' Any single expired flag makes the whole task read-only.
            Return TeamExpired OrElse OwnerExpired OrElse OrgExpired
        End Get
    End Property

    Public ReadOnly Property StatusText As String
        Get
            Return TaskStatuses.TextOf(Status)
        End Get
    End Property

    Public ReadOnly Property ScopeText As String
        Get
            Return TaskScopes.TextOf(Scope)
        End Get
    End Property

    Public ReadOnly Property PriorityText As String
        Get
            ' Only 1 maps to high and 3 to low. Every other value, including the default 2 and
            ' out-of-range numbers, reads as medium.
            Select Case Priority
                Case 1 : Return "高"
                Case 3 : Return "低"
                Case Else : Return "中"
            End Select
        End Get
    End Property

    Public ReadOnly Property DueText As String
        Get
            Return If(DueAt.HasValue, DueAt.Value.ToString("MM-dd HH:mm", CultureInfo.InvariantCulture), "—")
        End Get
    End Property

    Public ReadOnly Property RemindText As String
        Get
            ' A done task shows no next reminder, even if NextRemindAt is still set.
            If Status = "done" Then Return "—"
            Return If(NextRemindAt.HasValue, NextRemindAt.Value.ToString("MM-dd HH:mm", CultureInfo.InvariantCulture), "—")
        End Get
    End Property

    Public ReadOnly Property UpdatedText As String
        Get
            Return UpdatedAt.ToString("MM-dd HH:mm", CultureInfo.InvariantCulture)
        End Get
    End Property

    Public ReadOnly Property LastProcessedText As String
        Get
            Return If(LastProcessedAt.HasValue, LastProcessedAt.Value.ToString("MM-dd HH:mm", CultureInfo.InvariantCulture), "—")
        End Get
    End Property

    Public ReadOnly Property HandlerDisplay As String
        Get
            ' Falls back from the handler name to the owner name, then to a dash.
            If Not String.IsNullOrWhiteSpace(HandlerName) Then Return HandlerName
            If Not String.IsNullOrWhiteSpace(OwnerName) Then Return OwnerName
            Return "—"
        End Get
    End Property

    Public ReadOnly Property RemindBeforeText As String
        Get
            Return FormatMinutes(RemindBeforeMinutes)
        End Get
    End Property

    ''' <summary>
    ''' Splits a minute count into days, hours and minutes and leaves out zero parts. For example,
    ''' 1505 gives 1505 \ 1440 = 1 day, 65 \ 60 = 1 hour and 1505 Mod 60 = 5 minutes. Zero or
    ''' negative input returns the at-due label.
    ''' </summary>
    Public Shared Function FormatMinutes(totalMinutes As Integer) As String
        If totalMinutes <= 0 Then Return "到期时"
        Dim days = totalMinutes \ (24 * 60)
        Dim hours = (totalMinutes Mod (24 * 60)) \ 60
        Dim minutes = totalMinutes Mod 60
        Dim parts As New List(Of String)
        If days > 0 Then parts.Add($"{days} 天")
        If hours > 0 Then parts.Add($"{hours} 小时")
        If minutes > 0 Then parts.Add($"{minutes} 分")
        If parts.Count = 0 Then Return "到期时"
        Return String.Join(" ", parts)
    End Function

    Public ReadOnly Property IsDeferred As Boolean
        Get
            ' Counts as deferred only while DeferredUntil is still in the future and the task is
            ' not done. Once that time passes, the task silently stops counting as deferred.
            Return Status <> "done" AndAlso DeferredUntil.HasValue AndAlso DeferredUntil.Value > DateTime.Now
        End Get
    End Property

    Public ReadOnly Property DeferredText As String
        Get
            ' Shows the stored defer time even after it has lapsed, formatted with the current
            ' culture.
            Return If(DeferredUntil.HasValue, $"延后至 {DeferredUntil.Value:MM-dd HH:mm}", "—")
        End Get
    End Property

    Public ReadOnly Property IsOverdue As Boolean
        Get
            ' A task past its due date is not reported overdue while an active defer covers it.
            Return Status <> "done" AndAlso Not IsDeferred AndAlso DueAt.HasValue AndAlso DueAt.Value < DateTime.Now
        End Get
    End Property

    Public ReadOnly Property RemainingText As String
        Get
            ' The order matters: done first, then active defer, no due date, overdue, and finally
            ' time remaining.
            If Status = "done" Then Return "已完成"
            If IsDeferred Then Return DeferredText
            If Not DueAt.HasValue Then Return "无截止"
            Dim diff = DueAt.Value - DateTime.Now
            If diff.TotalMinutes < 0 Then
                Dim overdue = diff.Negate()
                ' Reports the largest whole unit: 26.5 hours late gives 1 day, and 90 minutes
                ' gives 1 hour. Math.Max makes being late by less than a minute still show as 1
                ' minute.
                If overdue.TotalDays >= 1 Then Return $"逾期 {CInt(Math.Floor(overdue.TotalDays))} 天"
                If overdue.TotalHours >= 1 Then Return $"逾期 {CInt(Math.Floor(overdue.TotalHours))} 小时"
                Return $"逾期 {Math.Max(1, CInt(Math.Floor(overdue.TotalMinutes)))} 分钟"
            End If
            ' Remaining time is floored to the largest whole unit, so 47 hours gives 1 day. Less
            ' than one minute left falls through to the imminent label.
            If diff.TotalDays >= 1 Then Return $"剩 {CInt(Math.Floor(diff.TotalDays))} 天"
            If diff.TotalHours >= 1 Then Return $"剩 {CInt(Math.Floor(diff.TotalHours))} 小时"
            If diff.TotalMinutes >= 1 Then Return $"剩 {Math.Max(1, CInt(Math.Floor(diff.TotalMinutes)))} 分钟"
            Return "即将到期"
        End Get
    End Property
End Class
