''' <summary>
''' "Run at Windows startup": a "PC Sweeper.lnk" shortcut to the running PCSweeper.exe in the
''' Startup folder, the same shortcut that Setup makes.
''' </summary>
Friend Module StartupHelper
    Private Function ShortcutPath() As String
        Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Startup), "PC Sweeper.lnk")
    End Function

    Public Function IsInStartup() As Boolean
        Return IO.File.Exists(ShortcutPath())
    End Function

    ''' <summary>Makes the shortcut through WScript.Shell; a failure is reported, not thrown.</summary>
    Public Sub Enable()
        Try
            Dim exe As String = Application.ExecutablePath
            Dim shortcut As Object = CreateObject("WScript.Shell").CreateShortcut(ShortcutPath())
            shortcut.TargetPath = exe
            shortcut.WorkingDirectory = IO.Path.GetDirectoryName(exe)
            shortcut.Description = "PC Sweeper v.1.0"
            shortcut.Save()
        Catch ex As Exception
            ErrorDialog.Display("PC Sweeper", "Could not add PC Sweeper to the Startup folder.", ex.ToString(), True)
        End Try
    End Sub

    Public Sub Disable()
        If IsInStartup() Then IO.File.Delete(ShortcutPath())
    End Sub
End Module
