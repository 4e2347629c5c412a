Partial Class NewUserForm
    Inherits DpiForm

    Private _usernameBox As TextBox
    Private _displayBox As TextBox
    Private _passwordBox As TextBox
    Private _adminCheck As CheckBox
    Private _errorLabel As Label
    Private _createButton As Button
End Class
