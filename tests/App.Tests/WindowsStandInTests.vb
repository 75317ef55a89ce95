''' <summary>The jobs that run through the stand-in for Windows: the Recycle Bin, hotkeys, screen.</summary>
Public Class WindowsStandInTests
    Inherits BalloonTest

    <Fact>
    Public Sub EmptyRecycleBinNow_empties_the_trash_then_says_it_is_empty()
        ' A unique data folder; with XDG_DATA_HOME pointing at it, the trash is read from its
        ' Trash subfolder.
        Dim data = IO.Path.Combine(IO.Path.GetTempPath(), "pcs-data-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(IO.Path.Combine(data, "Trash", "files", "folder"))
        IO.Directory.CreateDirectory(IO.Path.Combine(data, "Trash", "info"))
        ' Two top-level entries sit under files, a.txt and folder, which is why the count below is
        ' 2 even though folder holds b.txt.
        IO.File.WriteAllText(IO.Path.Combine(data, "Trash", "files", "a.txt"), "12345")
        IO.File.WriteAllText(IO.Path.Combine(data, "Trash", "files", "folder", "b.txt"), "1")
        IO.File.WriteAllText(IO.Path.Combine(data, "Trash", "info", "a.txt.trashinfo"), "[Trash Info]")
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", data)
        ' Turning off confirmation keeps a dialog from blocking RequestEmptyBin.
        Dim app = StartApp("BinConfirmBeforeEmpty=False")
        Try
            Assert.Equal(2L, RecycleBin.ItemCount())
            Invoke(app, "RequestEmptyBin", False)
            Assert.True(PumpUntil(Function() Said.Count = 1, 5000))
            ' The time is written with one decimal digit, and the separator may be a point or a
            ' comma depending on the culture.
            Assert.Matches("^Recycle Bin emptied in \d+[.,]\d seconds\.$", Said(0))
            Assert.Empty(IO.Directory.GetFileSystemEntries(IO.Path.Combine(data, "Trash", "files")))
            Assert.Empty(IO.Directory.GetFileSystemEntries(IO.Path.Combine(data, "Trash", "info")))
            ' A second request on the emptied trash must say it is already empty. EmptyBin then
            ' returns False and sets LastWasAlreadyEmpty.
            Invoke(app, "RequestEmptyBin", False)
            Assert.Equal("The Recycle Bin is already empty.", Said.Last())
            Assert.False(RecycleBin.EmptyBin(IntPtr.Zero))
            Assert.True(RecycleBin.LastWasAlreadyEmpty)
        Finally
            Environment.SetEnvironmentVariable("XDG_DATA_HOME", Nothing)
            StopApp(app)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the recorded balloons and puts text with an arrow on the clipboard, so a fired hotkey
    ''' always has something to convert. It sends the keys and returns False if no conversion
    ''' balloon comes within two seconds.
    ''' </summary>
    Private Function PressStrips(keys As String) As Boolean
        Said.Clear()
        Clipboard.SetDataObject("tab" & ChrW(&H2192), True)
        Process.Start("xdotool", "key " & keys).WaitForExit()
        Return PumpUntil(Function() Said.Contains("Clipboard converted to plain text."), 2000)
    End Function

    <Fact>
    Public Sub The_plain_text_hotkey_follows_the_settings()
        Dim app = StartApp()
        Try
            ' ctrl+alt+c works at the start. After ApplySettings with combo 1, only ctrl+shift+c
            ' does, and the toggle then turns the hotkey off entirely.
            Assert.True(PressStrips("ctrl+alt+c"))
            Invoke(app, "ApplySettings", New AppSettings With {.ShowSplashOnStartup = False, .HotkeyCombo = 1})
            Assert.False(PressStrips("ctrl+alt+c"))
            Assert.True(PressStrips("ctrl+shift+c"))
            Invoke(app, "OnToggleHotkey", Nothing, EventArgs.Empty)
            Assert.False(PressStrips("ctrl+shift+c"))
        Finally
            StopApp(app)
        End Try
    End Sub

    <Fact>
    Public Sub Screen_off_locks_first_and_reads_the_idle_time()
        Dim app = StartApp("ScreenOffLock=True")
        Dim done As New List(Of String)()
        Try
            ' Lock is called before the hook is set, so this call is not recorded in done.
            Assert.True(ScreenPower.Lock())
            ScreenPower.ActionHook = AddressOf done.Add
            ' "lock" must be recorded before ScreenOff returns, while "off" follows later and is
            ' awaited for up to three seconds.
            Invoke(app, "ScreenOff", 0)
            Assert.Equal({"lock"}, done)
            Assert.True(PumpUntil(Function() done.Count = 2, 3000))
            Assert.Equal("off", done(1))
            ' A pointer move gives fresh input, so the idle time must fall within two seconds. A
            ' second poll 300 ms later with no input must return the same tick.
            Process.Start("xdotool", "mousemove 10 10").WaitForExit()
            Dim last = ScreenPower.LastInputTick()
            Assert.NotEqual(0UI, last)
            Assert.InRange(ScreenPower.IdleMilliseconds(last), 0L, 2000L)
            Threading.Thread.Sleep(300)
            Assert.Equal(last, ScreenPower.LastInputTick())   ' the same input, polled again
            ' 5 is one of the values ScreenOffDue accepted in RulesTests.
            Assert.Equal(5, ScreenPower.NotificationState())
        Finally
            ScreenPower.ActionHook = Nothing
            StopApp(app)
        End Try
    End Sub
End Class
