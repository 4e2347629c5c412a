Partial Public Class SelfAccountForm

    Private _nameBox As TextBox
    Private _currentBox As TextBox
    Private _newBox As TextBox
    Private _confirmBox As TextBox

End Class
