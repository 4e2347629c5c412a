Partial Public Class LogsForm
    Inherits DpiForm

    Private _orgCombo As ComboBox
    Private _teamCombo As ComboBox
    Private _roleCombo As ComboBox
    Private _fromPicker As DateTimePicker
    Private _toPicker As DateTimePicker
    Private _tabs As TabControl
    Private _eventGrid As DataGridView
    Private _orgGrid As DataGridView
    Private _roleGrid As DataGridView
    Private _taskGrid As DataGridView
    Private _statusLabel As Label

End Class
