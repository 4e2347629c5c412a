' Holds one row of a task's activity history and turns its raw fields into display text. The
' action code becomes a Chinese label. The status pair becomes a single label or an arrow, using
' TaskStatuses.TextOf. The timestamp gets a fixed format, and a blank user name becomes a system
' label.
Imports System.Globalization

Public NotInheritable Class ProgressEntry
    Public Property Id As Long
    Public Property TaskId As Long
    Public Property UserId As Long?
    Public Property UserName As String = ""
    Public Property Action As String = ""
    Public Property FromStatus As String
    Public Property ToStatus As String
    Public Property Note As String = ""
    Public Property CreatedAt As DateTime

    Public ReadOnly Property ActionText As String
        Get
            ' An action code not listed here falls through Case Else and is shown as the raw code,
            ' so a new action appears verbatim until a case is added.
            Select Case Action
                Case "create" : Return "新建"
                Case "update" : Return "编辑"
                Case "status" : Return "状态变更"
                Case "workflow" : Return "流程"
                Case "complete" : Return "完成"
                Case "reopen" : Return "重新打开"
                Case "delete" : Return "删除"
                Case "remind" : Return "自动提醒"
                Case "snooze" : Return "稍后提醒"
                Case "step" : Return "处理"
                Case "defer" : Return "延后"
                Case "defer_cancel" : Return "取消延后"
                Case "restore" : Return "恢复"
                Case Else : Return Action
            End Select
        End Get
    End Property

    Public ReadOnly Property StatusChangeText As String
        Get
            If String.IsNullOrEmpty(FromStatus) AndAlso String.IsNullOrEmpty(ToStatus) Then Return "—"
            If FromStatus = ToStatus Then Return TaskStatuses.TextOf(ToStatus)
            Return $"{TaskStatuses.TextOf(FromStatus)} → {TaskStatuses.TextOf(ToStatus)}"
        End Get
    End Property

    Public ReadOnly Property CreatedText As String
        Get
            ' Invariant culture keeps the separators fixed whatever the user's locale.
            Return CreatedAt.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        End Get
    End Property

    Public ReadOnly Property UserDisplay As String
        Get
            Return If(String.IsNullOrWhiteSpace(UserName), "系统", UserName)
        End Get
    End Property
End Class
