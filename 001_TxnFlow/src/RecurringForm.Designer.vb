Partial Class RecurringForm

    Private _grid As DataGridView
    Private _status As Label

End Class
