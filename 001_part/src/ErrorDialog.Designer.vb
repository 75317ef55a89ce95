Partial Class ErrorDialog
    Inherits Form

    Private _btnCopy As Button
End Class
