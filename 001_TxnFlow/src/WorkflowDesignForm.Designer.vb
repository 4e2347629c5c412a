Partial Public Class WorkflowDesignForm

    Private _nameBox As TextBox
    Private _teamCombo As ComboBox
    Private _stepList As ListBox
    Private _columnsBox As TextBox
    Private _templateLabel As Label
    Private _errorLabel As Label

End Class
