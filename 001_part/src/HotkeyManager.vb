Imports System.Runtime.InteropServices

''' <summary>
''' Win32 P/Invoke declarations shared by all PCSweeper instances.
''' </summary>
Friend Module HotkeyManager

    ' Modifier flags for RegisterHotKey
    Public Const MOD_ALT As UInteger = &H1UI
    Public Const MOD_CONTROL As UInteger = &H2UI
    Public Const MOD_SHIFT As UInteger = &H4UI
    Public Const MOD_WIN As UInteger = &H8UI

    ' Virtual key codes (ASCII)
    Public Const VK_C As UInteger = &H43UI
    Public Const VK_P As UInteger = &H50UI
    Public Const VK_R As UInteger = &H52UI
    Public Const VK_E As UInteger = &H45UI
    Public Const VK_L As UInteger = &H4CUI
    Public Const VK_O As UInteger = &H4FUI

    ' Hotkey IDs passed to RegisterHotKey / WM_HOTKEY  (must be un-colliding).
    Public Const HOTKEY_ID_STRIP As Integer = 9001
    Public Const HOTKEY_ID_BIN As Integer = 9002
    Public Const HOTKEY_ID_SCREEN As Integer = 9003

    ' Name used for cross-instance "Exit all instances" signaling.
    Public Const ExitRequestName As String = "PCSweeper_BraviFen_2026_ExitRequest"

    ''' <summary>
    ''' SetLastError lets a failed registration be inspected with Marshal.GetLastWin32Error, for
    ''' example when another program already owns the combination.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)>
    Public Function RegisterHotKey(hWnd As IntPtr, id As Integer,
                                   fsModifiers As UInteger, vk As UInteger) As Boolean
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Public Function UnregisterHotKey(hWnd As IntPtr, id As Integer) As Boolean
    End Function

    ' Registers a system-wide window message ID that is shared between
    ' every running instance.
    <DllImport("user32.dll", CharSet:=CharSet.Unicode)>
    Public Function RegisterWindowMessage(lpString As String) As UInteger
    End Function


    ' Predefined hotkey sets shown in the Settings selectors.
    Public ReadOnly HotkeyOptions As (Label As String, Mods As UInteger, VK As UInteger)() = {
        ("Ctrl+Alt+C", MOD_CONTROL Or MOD_ALT, VK_C),
        ("Ctrl+Shift+C", MOD_CONTROL Or MOD_SHIFT, VK_C),
        ("Win+Alt+C", MOD_WIN Or MOD_ALT, VK_C),
        ("Win+Shift+C", MOD_WIN Or MOD_SHIFT, VK_C),
        ("Ctrl+Alt+P", MOD_CONTROL Or MOD_ALT, VK_P)
    }

    Public ReadOnly BinHotkeyOptions As (Label As String, Mods As UInteger, VK As UInteger)() = {
        ("Ctrl+Alt+R", MOD_CONTROL Or MOD_ALT, VK_R),
        ("Ctrl+Shift+R", MOD_CONTROL Or MOD_SHIFT, VK_R),
        ("Win+Alt+R", MOD_WIN Or MOD_ALT, VK_R),
        ("Win+Shift+R", MOD_WIN Or MOD_SHIFT, VK_R),
        ("Ctrl+Alt+E", MOD_CONTROL Or MOD_ALT, VK_E)
    }

    Public ReadOnly ScreenHotkeyOptions As (Label As String, Mods As UInteger, VK As UInteger)() = {
        ("Ctrl+Alt+L", MOD_CONTROL Or MOD_ALT, VK_L),
        ("Ctrl+Shift+L", MOD_CONTROL Or MOD_SHIFT, VK_L),
        ("Win+Alt+L", MOD_WIN Or MOD_ALT, VK_L),
        ("Win+Shift+L", MOD_WIN Or MOD_SHIFT, VK_L),
        ("Ctrl+Alt+O", MOD_CONTROL Or MOD_ALT, VK_O)
    }

End Module
