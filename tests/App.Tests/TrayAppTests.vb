''' <summary>The tray menu's jobs, run through TrayApp as Program starts it.</summary>
Public Class TrayAppTests
    Inherits BalloonTest

    <Fact>
    Public Sub ClearClipboardNow_empties_the_clipboard()
        Dim app = StartApp()
        Try
            ' Passing True keeps the data on the clipboard after the process exits, as a real copy
            ' from another program would.
            Clipboard.SetDataObject("secret", True)
            ' The handler is called with the sender and EventArgs a menu click passes. The
            ' clipboard must be empty straight after it returns, without pumping messages.
            Invoke(app, "OnClearNow", Nothing, EventArgs.Empty)
            Assert.False(Clipboard.ContainsText())
        Finally
            StopApp(app)
        End Try
    End Sub

    <Fact>
    Public Sub The_timer_clears_the_clipboard_after_the_delay()
        ' With both the interval and the delay at one second, six seconds of pumping leaves room
        ' for the timer to fire and wait out its delay.
        Dim app = StartApp("IntervalSeconds=1", "ClearDelaySeconds=1")
        Try
            Clipboard.SetDataObject("copied", True)
            Assert.True(PumpUntil(Function() Not Clipboard.ContainsText(), 6000))
        Finally
            StopApp(app)
        End Try
    End Sub

    <Fact>
    Public Sub StripToPlainText_converts_then_says_plain_then_empty()
        Dim app = StartApp()
        Try
            ' The arrow is outside Windows-1252 and character 7 is a control code, so both go. The
            ' two trailing spaces are trimmed, which gives "Hello world é".
            Clipboard.SetDataObject("Hello " & ChrW(&H2192) & "world" & ChrW(7) & " é  ", True)
            Invoke(app, "StripClipboardToPlainText")
            Assert.Equal("Hello world é", Clipboard.GetText())
            ' The second call meets text that is already plain, the third an empty clipboard, and
            ' the fourth RTF alongside Unicode text, whose RTF format must be gone afterwards.
            Invoke(app, "StripClipboardToPlainText")
            Clipboard.Clear()
            Invoke(app, "StripClipboardToPlainText")
            Dim formatted As New DataObject(DataFormats.Rtf, "{\rtf1 \b Hello\b0}")
            formatted.SetData(DataFormats.UnicodeText, "Hello")
            Clipboard.SetDataObject(formatted, True)
            Invoke(app, "StripClipboardToPlainText")
            Assert.False(Clipboard.GetDataObject().GetDataPresent(DataFormats.Rtf))
            ' The balloons must come in call order, one for each of the four conversions.
            Assert.Equal({"Clipboard converted to plain text.", "Clipboard text is already plain text.",
                          "Clipboard is empty — nothing to convert.", "Clipboard converted to plain text."}, Said)
        Finally
            StopApp(app)
        End Try
    End Sub

    <Fact>
    Public Sub Pause_and_the_hotkey_toggle_change_menu_tooltip_and_ini()
        Dim app = StartApp()
        Try
            ' Both toggles start from the defaults. Afterwards the menu must offer the opposite
            ' actions, the tooltip must report the clipboard timer off, and both choices must
            ' already be saved to the ini.
            Invoke(app, "OnTogglePause", Nothing, EventArgs.Empty)
            Invoke(app, "OnToggleHotkey", Nothing, EventArgs.Empty)
            Assert.Contains("Resume Cleaning", MenuTexts(app))
            Assert.Contains("Enable Plain Text Hotkey", MenuTexts(app))
            Assert.StartsWith("PC Sweeper -- clipboard timer off", CType(Field(app, "_trayIcon"), NotifyIcon).Text)
            Dim saved = IniFile.Load()
            Assert.False(saved.IsEnabled)
            Assert.False(saved.HotkeyEnabled)
        Finally
            StopApp(app)
        End Try
    End Sub

    <Fact>
    Public Sub Donate_hands_the_address_to_the_browser()
        Dim log = IO.Path.GetTempFileName()
        ' The log path is where the browser command is expected to write the address it receives.
        Environment.SetEnvironmentVariable("PCSWEEPER_BROWSER_LOG", log)
        ' Five levels up from the test output folder is where the stubs folder with the browser
        ' script sits.
        Environment.SetEnvironmentVariable("BROWSER",
            IO.Path.GetFullPath(IO.Path.Combine(AppContext.BaseDirectory, "../../../../../stubs/browser")))
        Dim app = StartApp()
        Try
            Invoke(app, "OnDonate", Nothing, EventArgs.Empty)
            ' The address may arrive only after the handler returns, so the log is polled until it
            ' has text.
            Assert.True(PumpUntil(Function() IO.File.ReadAllText(log) <> "", 5000))
            Assert.Equal("https://www.paypal.com/ncp/payment/YOUR_PAYMENT_ID", IO.File.ReadAllText(log).Trim())
        Finally
            StopApp(app)
        End Try
    End Sub

    <Fact>
    Public Sub Options_applies_the_settings_it_was_opened_with()
        ' Every value differs from the defaults, so OnApply raising SettingsChanged with the same
        ' numbers shows the form copied each one through its controls.
        Dim s As New AppSettings With {.IntervalSeconds = 120, .ClearDelaySeconds = 45, .ShowCountdown = True,
            .BinIntervalValue = 3, .BinIntervalUnit = 1, .ScreenOffMinutes = 90, .UpdateCheckMode = 2, .ThemeMode = 3}
        Dim applied As AppSettings = Nothing
        Using f As New OptionsForm(s)
            AddHandler f.SettingsChanged, Sub(x) applied = x
            Invoke(f, "OnApply", Nothing, EventArgs.Empty)
        End Using
        Assert.Equal({120, 45, 3, 1, 90, 2, 3}, {applied.IntervalSeconds, applied.ClearDelaySeconds, applied.BinIntervalValue,
                     applied.BinIntervalUnit, applied.ScreenOffMinutes, applied.UpdateCheckMode, applied.ThemeMode})
        Assert.True(applied.ShowCountdown)
    End Sub

    <Fact>
    Public Sub Help_opens_at_the_OPTIONS_section()
        ' The help text is normalised to LF so the heading and its dashed underline can be matched
        ' whatever the platform's line ending.
        Dim at = HelpForm.SectionStart(HelpContent.Text.Replace(Environment.NewLine, vbLf), "OPTIONS")
        Assert.StartsWith("OPTIONS" & vbLf & "-------", HelpContent.Text.Replace(Environment.NewLine, vbLf).Substring(at))
        ' The help's title line is not counted as a section heading, so looking it up gives -1.
        Assert.Equal(-1, HelpForm.SectionStart(HelpContent.Text, "DANA MARSH'S PC SWEEPER -- HELP"))
    End Sub
End Class
