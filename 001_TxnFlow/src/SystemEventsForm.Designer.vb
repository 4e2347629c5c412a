Partial Class SystemEventsForm
    Inherits DpiForm

    Private _orgGrid As DataGridView
    Private _extGrid As DataGridView
    Private _status As Label
    Private _limitGrid As DataGridView

End Class
