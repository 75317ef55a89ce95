''' <summary>The start: PC Sweeper lives in the tray until Exit ends its message loop.</summary>
Module Program
    <STAThread>
    Sub Main()
        Application.EnableVisualStyles()
        Application.Run(New TrayApp())
    End Sub
End Module
