Partial Class TaskEditForm
    Inherits DpiForm

    Private _titleBox As TextBox
    Private _detailBox As TextBox
    Private _priorityCombo As ComboBox
    Private _scopeCombo As ComboBox
    Private _statusLabel As Label
    Private _workflowButton As Button
    Private _dueCheck As CheckBox
    Private _dueDate As DateTimePicker
    Private _dueTime As DateTimePicker
    Private _days As NumericUpDown
    Private _hours As NumericUpDown
    Private _minutes As NumericUpDown
    Private _repeat As NumericUpDown
    Private _totalLabel As Label
    Private _errorLabel As Label
End Class
