Partial Friend Class CountdownForm
    Inherits Form

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            Me._timer?.Stop()
            Me._timer?.Dispose()
            StopSound()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private _timer As Timer
    Private _lblMessage As Label
    Private _lblCount As Label
    Private _btnCancel As Button

End Class
