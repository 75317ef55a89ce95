Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Starts PC Sweeper's TrayApp as Program does, on a PCSweeper.ini written for the test.</summary>
Module TestApp
    Public ReadOnly IniPath As String = IO.Path.Combine(AppContext.BaseDirectory, "PCSweeper.ini")

    Public Function StartApp(ParamArray iniLines As String()) As TrayApp
        IO.File.WriteAllLines(IniPath, {"[Settings]", "ShowSplashOnStartup=False"}.Concat(iniLines))
        Return New TrayApp()
    End Function

    Public Sub StopApp(app As TrayApp)
        Invoke(app, "Shutdown")
    End Sub

    ''' <summary>Calls one of the object's private members, as the menu or a timer does.</summary>
    Public Function Invoke(target As Object, name As String, ParamArray args As Object()) As Object
        Dim m = target.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
        Return m.Invoke(target, args)
    End Function

    ''' <summary>A private field; a WithEvents field is a property of the same name.</summary>
    Public Function Field(target As Object, name As String) As Object
        Dim flags = BindingFlags.Instance Or BindingFlags.NonPublic
        Dim f = target.GetType().GetField(name, flags)
        Return If(f IsNot Nothing, f.GetValue(target), target.GetType().GetProperty(name, flags).GetValue(target))
    End Function

    Public Function MenuTexts(app As TrayApp) As List(Of String)
        Dim icon = CType(Field(app, "_trayIcon"), NotifyIcon)
        Return icon.ContextMenuStrip.Items.Cast(Of ToolStripItem).Select(Function(i) i.Text).ToList()
    End Function

    ''' <summary>Runs the message loop until the condition holds or the time is up.</summary>
    Public Function PumpUntil(condition As Func(Of Boolean), timeoutMs As Integer) As Boolean
        Dim sw = Diagnostics.Stopwatch.StartNew()
        Do
            Application.DoEvents()
            If condition() Then Return True
            Threading.Thread.Sleep(20)
        Loop While sw.ElapsedMilliseconds < timeoutMs
        Return condition()
    End Function
End Module

''' <summary>A test class whose tray balloons are recorded in Said instead of shown.</summary>
Public MustInherit Class BalloonTest
    Implements IDisposable

    Protected ReadOnly Said As New List(Of String)()

    Protected Sub New()
        TrayApp.BalloonHook = AddressOf Said.Add
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        TrayApp.BalloonHook = Nothing
    End Sub
End Class
