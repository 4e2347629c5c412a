Partial Class PromptForm
    Inherits DpiForm

    Private _valueBox As TextBox
    Private _confirmBox As TextBox
    Private _errorLabel As Label
End Class
