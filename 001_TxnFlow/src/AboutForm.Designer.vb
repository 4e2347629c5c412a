Partial Class AboutForm
    Inherits DpiForm

End Class
