''' <summary>
''' A hidden native window that receives global hotkey messages and a named exit-request message,
''' and dispatches each to one of the four callbacks passed in. The handle is created in the
''' constructor, so messages can arrive right away. The exit message id comes from
''' RegisterWindowMessage, which returns the same id for the same name in every process. A stored 0
''' means registration failed.
''' </summary>
Friend Class HotkeyMessageWindow
    Inherits NativeWindow
    Private Const WM_HOTKEY As Integer = &H312
    Private _stripCallback As Action
    Private _binCallback As Action
    Private _screenCallback As Action
    Private _exitCallback As Action
    Private ReadOnly _exitMsg As Integer = 0    ' registered WM_APP message (0 = unavailable)

    Public Sub New(stripCallback As Action, binCallback As Action,
        screenCallback As Action, exitCallback As Action)
        _stripCallback = stripCallback
        _binCallback = binCallback
        _screenCallback = screenCallback
        _exitCallback = exitCallback
        Try
            _exitMsg = CInt(HotkeyManager.RegisterWindowMessage(HotkeyManager.ExitRequestName))
        Catch
            _exitMsg = 0
        End Try
        ' Mono's X11 driver needs a caption, even for a window that is never shown.
        Dim cp As New CreateParams() With {.Caption = ""}
        CreateHandle(cp)
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' Without the non-zero check, a failed registration would let WM_NULL, whose value is 0,
        ' trigger the exit callback.
        If _exitMsg <> 0 AndAlso m.Msg = _exitMsg Then
            _exitCallback()
            Return
        End If
        If m.Msg = WM_HOTKEY Then
            ' Ids other than PC Sweeper's three fall through to default processing.
            Select Case m.WParam.ToInt32()
                Case HotkeyManager.HOTKEY_ID_STRIP
                    _stripCallback()
                    Return
                Case HotkeyManager.HOTKEY_ID_BIN
                    _binCallback()
                    Return
                Case HotkeyManager.HOTKEY_ID_SCREEN
                    _screenCallback()
                    Return
            End Select
        End If
        MyBase.WndProc(m)
    End Sub
End Class
