''' <summary>
''' Holds task counts per state and joins the pending, in-progress, deferred and overdue counts into
''' one line; Done is never shown.
''' </summary>
Public NotInheritable Class TaskSummary
    Public Property Todo As Integer
    Public Property Doing As Integer
    Public Property Done As Integer
    Public Property Overdue As Integer
    Public Property Deferred As Integer

    Public ReadOnly Property DisplayText As String
        Get
            Return $"待处理 {Todo} · 进行中 {Doing} · 延后 {Deferred} · 逾期 {Overdue}"
        End Get
    End Property
End Class
