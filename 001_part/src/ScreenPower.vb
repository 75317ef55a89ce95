Option Strict On
Option Explicit On
Option Infer Off
Imports System.Runtime.InteropServices

''' <summary>
''' The operating system's input and power controls the program uses: the time of the
''' last input, the notification state, locking the workstation and switching the
''' display off with a monitor power message.
''' </summary>
Module ScreenPower

    ''' <summary>
    ''' The field order and 32-bit widths must match the native structure the call fills in.
    ''' </summary>
    Private Structure LASTINPUTINFO
        Public cbSize As UInt32
        Public dwTime As UInt32
    End Structure

    <DllImport("user32.dll")>
    Private Function GetLastInputInfo(ByRef info As LASTINPUTINFO) As Boolean
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Private Function LockWorkStation() As Boolean
    End Function

    <DllImport("shell32.dll")>
    Private Function SHQueryUserNotificationState(ByRef state As Integer) As Integer
    End Function

    <DllImport("user32.dll")>
    Private Function PostMessage(ByVal hWnd As IntPtr, ByVal msg As UInt32, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Boolean
    End Function

    Private Const WM_SYSCOMMAND As UInt32 = &H112
    Private Const SC_MONITORPOWER As Integer = &HF170
    Private Const MONITOR_OFF As Integer = 2

    ''' <summary>Replaces the shell and the operating system during tests; Nothing in the program.</summary>
    Friend ActionHook As Action(Of String)

    ''' <summary>The tick count at which the last key or mouse input reached the operating system, or 0 when it cannot be read.</summary>
    Public Function LastInputTick() As UInt32
        Try
            Dim info As New LASTINPUTINFO()
            ' The call needs cbSize set to the structure's size (8 bytes here) before it is made.
            info.cbSize = CType(Marshal.SizeOf(GetType(LASTINPUTINFO)), UInt32)
            If GetLastInputInfo(info) Then Return info.dwTime
        Catch
        End Try
        Return 0UI
    End Function

    ''' <summary>
    ''' Time since that moment, on the same 32-bit count Environment.TickCount uses - which
    ''' wraps every forty-nine days.
    ''' </summary>
    Public Function IdleMilliseconds(ByVal lastInput As UInt32) As Long
        ' Masking turns the signed tick count into its unsigned value. Adding 2^32 before Mod
        ' keeps the difference correct across a wrap. For example, with the tick at 100 and
        ' lastInput at 4294967196: 100 - 4294967196 + 4294967296 = 200 ms.
        Return ((Environment.TickCount And &HFFFFFFFFL) - lastInput + &H100000000L) Mod &H100000000L
    End Function

    ''' <summary>
    ''' The notification state reported by the operating system (a
    ''' QUERY_USER_NOTIFICATION_STATE value). When it cannot be read, 5 (accepting
    ''' notifications) is returned.
    ''' </summary>
    Public Function NotificationState() As Integer
        Try
            Dim state As Integer = 0
            ' A successful call that leaves the state at 0 is treated as unreadable.
            If SHQueryUserNotificationState(state) = 0 AndAlso state > 0 Then Return state
        Catch
        End Try
        Return 5
    End Function

    ''' <summary>Locks the screen, as the Windows+L keys do. Returns whether it did.</summary>
    Public Function [Lock]() As Boolean
        ' The hook is checked first, so tests never lock the real workstation.
        If ActionHook IsNot Nothing Then
            ActionHook("lock")
            Return True
        End If
        Try
            Return LockWorkStation()
        Catch
            Return False
        End Try
    End Function

    ''' <summary>Asks a window on the screen to switch the display off, as it is when left idle.</summary>
    Public Sub DisplayOff(ByVal window As IntPtr)
        If ActionHook IsNot Nothing Then
            ActionHook("off")
        Else
            Try
                ' Posting returns without waiting for the window, and the result is not checked.
                PostMessage(window, WM_SYSCOMMAND, New IntPtr(SC_MONITORPOWER), New IntPtr(MONITOR_OFF))
            Catch
            End Try
        End If
    End Sub

End Module
