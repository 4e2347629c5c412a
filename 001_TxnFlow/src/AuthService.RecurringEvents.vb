Option Strict On
Imports TxnFlow.Data


Partial Public NotInheritable Class AuthService


    ''' <summary>
    ''' Deletes an event.
    ''' </summary>
    ''' <remarks>
    ''' Used when the user deletes one of their events.
    ''' </remarks>
    Public Async Function DeleteRecurringEventAsync(userId As Long, id As Long) As Task
        Using db = Await OpenAsync()
            ' Filtering by user_id too means another user's id deletes nothing, and zero matched
            ' rows raise no error.
            Using cmd As New MySqlCommand("DELETE FROM recurring_events WHERE id=@id AND user_id=@user", db)
                cmd.Parameters.AddWithValue("@id", id)
                cmd.Parameters.AddWithValue("@user", userId)
                Await cmd.ExecuteNonQueryAsync()
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Returns the events that are due and need a notice.
    ''' </summary>
    Public Async Function GetDueRecurringEventsAsync(userId As Long) As Task(Of List(Of RecurringEventInfo))
        Dim events = Await ListRecurringEventsAsync(userId)
        ' Inactive events and those without a next date are never due; NextAt is compared with the
        ' local clock, inclusive.
        Return events.Where(Function(x) x.IsActive AndAlso x.NextAt.HasValue AndAlso x.NextAt.Value <= DateTime.Now).ToList()
    End Function

    ''' <summary>
    ''' Marks an event as notified and moves on its next date.
    ''' </summary>
    Public Async Function MarkRecurringNotifiedAsync(ev As RecurringEventInfo) As Task
        ' The next date is reckoned from the current time, not from the old NextAt.
        Dim nextDate As DateTime = ComputeNextRecurring(ev, DateTime.Now)
        Using db = Await OpenAsync()
            Using cmd As New MySqlCommand("UPDATE recurring_events SET last_notified_at=NOW(), next_at=@next WHERE id=@id", db)
                cmd.Parameters.AddWithValue("@next", nextDate)
                cmd.Parameters.AddWithValue("@id", ev.Id)
                Await cmd.ExecuteNonQueryAsync()
            End Using
        End Using
    End Function
End Class
