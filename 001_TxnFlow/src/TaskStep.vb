' Records one processing step on a task: who made it, its content, and the status before and
' after. It formats the timestamp with invariant culture and renders the status transition for
' display.
Imports System.Globalization

Public NotInheritable Class TaskStep
    Public Property Id As Long
    Public Property TaskId As Long
    Public Property UserId As Long
    Public Property UserName As String = ""
    Public Property Content As String = ""
    Public Property StatusBefore As String
    Public Property StatusAfter As String
    Public Property CreatedAt As DateTime

    Public ReadOnly Property CreatedText As String
        Get
            Return CreatedAt.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        End Get
    End Property

    Public ReadOnly Property StatusChangeText As String
        Get
            ' Both empty gives a dash, and equal statuses give one label. Otherwise the result is
            ' "before → after", using TaskStatuses.TextOf for each side.
            If String.IsNullOrEmpty(StatusBefore) AndAlso String.IsNullOrEmpty(StatusAfter) Then Return "—"
            If StatusBefore = StatusAfter Then Return TaskStatuses.TextOf(StatusAfter)
            Return $"{TaskStatuses.TextOf(StatusBefore)} → {TaskStatuses.TextOf(StatusAfter)}"
        End Get
    End Property
End Class
