Partial Class UserPickerForm
    Inherits DpiForm

    Private _search As TextBox
    Private _list As ListBox
    Private _errorLabel As Label
End Class
