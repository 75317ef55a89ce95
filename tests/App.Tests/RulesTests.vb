''' <summary>The rules the jobs rest on.</summary>
Public Class RulesTests
    ''' <summary>
    ''' A fixed UTC instant keeps the period arithmetic independent of the machine's clock.
    ''' </summary>
    Private Shared ReadOnly Now As New DateTime(2026, 6, 1, 12, 0, 0, DateTimeKind.Utc)

    <Fact>
    Public Sub BinDue_counts_a_full_period_from_the_last_run()
        ' Value 2 with unit 1 against a run two hours back is due exactly at Now and not one
        ' second earlier. So unit 1 counts hours and the boundary itself counts as due.
        Dim s As New AppSettings With {.BinIntervalValue = 2, .BinIntervalUnit = 1, .BinLastRunUtc = Now.AddHours(-2)}
        Assert.True(s.BinDue(Now))
        Assert.False(s.BinDue(Now.AddSeconds(-1)))
        s.BinIntervalUnit = 9   ' unknown units count as days
        ' Read as days, the period is two days, which a run two hours ago has not reached.
        Assert.False(s.BinDue(Now))
    End Sub

    <Fact>
    Public Sub UpdateCheckDue_follows_the_mode()
        ' With the mode left at its default, a week-old check is due only when the second argument
        ' is True.
        Dim s As New AppSettings With {.LastUpdateCheckUtc = Now.AddDays(-7)}
        Assert.True(s.UpdateCheckDue(Now, True))
        Assert.False(s.UpdateCheckDue(Now, False))
        ' Mode 2 makes the week-old check due even without the flag, while mode 3 does not count a
        ' week as enough.
        s.UpdateCheckMode = 2
        Assert.True(s.UpdateCheckDue(Now, False))
        s.UpdateCheckMode = 3
        Assert.False(s.UpdateCheckDue(Now, False))
        ' A last check stamped in the future must count as due at once instead of waiting for the
        ' clock to catch up.
        s.LastUpdateCheckUtc = Now.AddDays(1)   ' clock went backwards
        Assert.True(s.UpdateCheckDue(Now, False))
        ' Mode 4 is never due, not even with the flag set.
        s.UpdateCheckMode = 4
        Assert.False(s.UpdateCheckDue(Now, True))
    End Sub

    <Fact>
    Public Sub ScreenOffDue_needs_the_idle_time_once_and_no_full_screen()
        ' One minute means 60000 ms of idle time: 59999 is not enough. A True third argument
        ' blocks it, the second argument 3 blocks it, and 5 and 0 both let it through.
        Dim s As New AppSettings With {.ScreenOffEnabled = True, .ScreenOffMinutes = 1}
        Assert.True(s.ScreenOffDue(60000, 5, False))
        Assert.False(s.ScreenOffDue(59999, 5, False))
        Assert.False(s.ScreenOffDue(60000, 5, True))
        Assert.False(s.ScreenOffDue(60000, 3, False))
        Assert.True(s.ScreenOffDue(60000, 0, False))
        s.ScreenOffEnabled = False
        Assert.False(s.ScreenOffDue(60000, 5, False))
    End Sub

    <Fact>
    Public Sub IniFile_keeps_what_it_saved_and_clamps_what_it_reads()
        ' A saved and reloaded set must round-trip, the timestamp included, to the exact tick.
        Dim s As New AppSettings With {.IntervalSeconds = 5, .BinIsEnabled = False, .HotkeyCombo = 3,
            .LastUpdateCheckUtc = Now, .ScreenOffMinutes = 45}
        IniFile.Save(s)
        Dim back = IniFile.Load()
        Assert.Equal({5, 3, 45}, {back.IntervalSeconds, back.HotkeyCombo, back.ScreenOffMinutes})
        Assert.False(back.BinIsEnabled)
        Assert.Equal(Now, back.LastUpdateCheckUtc)
        ' Out-of-range and malformed values must be clamped or defaulted. 5000 seconds falls to
        ' 3600, countdown 1 and screen-off 4 both rise to 3, "maybe" reads as False, an unreadable
        ' date gives Date.MinValue, and a combo of "x=1" gives 0.
        IO.File.WriteAllLines(TestApp.IniPath, {"[Settings]", "IntervalSeconds=5000", "CountdownSeconds=1",
            "ScreenOffMinutes=4", "ShowCountdown=maybe", "BinLastRunUtc=yesterday", "HotkeyCombo=x=1"})
        back = IniFile.Load()
        Assert.Equal({3600, 3, 3, 0}, {back.IntervalSeconds, back.CountdownSeconds, back.ScreenOffMinutes, back.HotkeyCombo})
        Assert.False(back.ShowCountdown)
        Assert.Equal(Date.MinValue, back.BinLastRunUtc)
    End Sub

    <Fact>
    Public Sub StripToPlainText_keeps_Windows_1252_text_tabs_and_line_breaks()
        ' The leading space is dropped, and CRLF and a lone CR both become LF. The NUL and the
        ' surrogate pair are removed, while the euro sign stays because it is in Windows-1252. The
        ' trailing line break is trimmed away.
        Assert.Equal("a" & vbTab & "b" & vbLf & "c" & vbLf & "d €", TrayApp.StripToPlainText(
            " a" & vbTab & "b" & vbCrLf & "c" & vbCr & "d" & ChrW(0) & " €" & ChrW(&HD83D) & ChrW(&HDE00) & vbCrLf))
    End Sub

    <Fact>
    Public Sub The_accent_colour_is_read_whatever_its_alpha()
        ' The stored colour's top byte is not 255. ForTheme(1) must still return its red, green
        ' and blue at full alpha, and the value is deleted afterwards so other tests see no
        ' accent.
        Using key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\DWM")
            key.SetValue("ColorizationColor", &HC40078D7, Microsoft.Win32.RegistryValueKind.DWord)
            Try
                Assert.Equal(Drawing.Color.FromArgb(255, 0, 120, 215), PopupPalette.ForTheme(1).Accent)
            Finally
                key.DeleteValue("ColorizationColor")
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub TooltipText_names_the_timers_that_are_off()
        ' Both timers off reads as paused, and clearing in progress wins over the interval. 90
        ' seconds must be written as "1 min 30 sec", with the bin timer's state appended.
        Assert.Equal("PC Sweeper [PAUSED]", TrayApp.TooltipText(New AppSettings With {.IsEnabled = False, .BinIsEnabled = False}, False))
        Assert.Equal("PC Sweeper -- clearing in progress", TrayApp.TooltipText(New AppSettings(), True))
        Assert.Equal("PC Sweeper -- checking every 1 min 30 sec; bin timer off",
                     TrayApp.TooltipText(New AppSettings With {.IntervalSeconds = 90, .BinIsEnabled = False}, False))
    End Sub

    <Fact>
    Public Sub Update_texts_name_the_build_numbered_download()
        Assert.Equal("https://pcsweeper.example/files/software/pcsweeper29.zip",
                     AppVersion.NumberedUrl("https://pcsweeper.example/files/software/pcsweeper.zip", 29))
        Assert.Equal("https://host.example/get7", AppVersion.NumberedUrl("https://host.example/get", 7))
        ' NumberedFileFound stays False here, so the text must compare build 42 with the running
        ' 41 and say the unnumbered zip will be fetched.
        Dim text = TrayApp.UpdateAvailableText(New UpdateCheckOutcome With {.ServerBuild = 42})
        Assert.Contains("Build 42; you have Build 41", text)
        Assert.Contains("(pcsweeper42.zip could not be confirmed on the server, so pcsweeper.zip will be downloaded instead.)", text)
        Assert.Equal("v.1.0 (Build 41)", AppVersion.GetVersionLabel())
    End Sub
End Class
