Partial Class ReminderForm
    Private _list As ListView
    Private _countLabel As Label
End Class
