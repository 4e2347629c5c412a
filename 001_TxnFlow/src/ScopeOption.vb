''' <summary>
''' Holds a kind (default "personal"), numeric id and label; ToString returns just the label.
''' </summary>
Public Class ScopeOption
    Public Property Kind As String = "personal"
    Public Property Id As Long
    Public Property Label As String = ""

    Public Overrides Function ToString() As String
        Return Label
    End Function
End Class
