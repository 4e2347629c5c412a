Partial Class TeamAdminForm
    Inherits DpiForm

    Private _grid As DataGridView
    Private _statusLabel As Label

End Class
