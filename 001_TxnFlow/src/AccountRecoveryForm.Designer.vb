Partial Class AccountRecoveryForm
    Inherits DpiForm

    Private _emailBox As TextBox
    Private _codeBox As TextBox
    Private _passwordBox As TextBox
    Private _confirmBox As TextBox
    Private _errorLabel As Label
    Private _sendButton As Button
    Private _submitButton As Button
End Class
