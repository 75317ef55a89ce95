Imports Microsoft.Win32

''' <summary>
'''   The running application. Owns the tray icon, the context menu, the clipboard-clearing
'''   timer and the inactivity-countdown logic.
'''
'''   Threading note: everything in this class runs on the WinForms UI thread -- the
'''   timer ticks, the menu handlers and the countdown form (which runs via
'''   ShowDialog()) all marshal back to the same UI thread. So the fields below need
'''   NO locking. Clipboard reads/writes must be done from that UI thread only, which
'''   they will be as long as we never call Clipboard.* from elsewhere.
''' </summary>
Friend Class TrayApp
    Inherits ApplicationContext

    Private WithEvents _trayIcon As NotifyIcon
    Private WithEvents _timer As Timer           ' polls the clipboard
    Private WithEvents _clearTimer As Timer      ' fires when the "wait before clearing"
                                                 ' delay elapses
    Private WithEvents _binTimer As Timer        ' polls for scheduled Recycle Bin empties
    Private _screenTimer As Timer               ' polls for the screen-off-after-idle condition
    Private _settings As AppSettings
    Private _optionsForm As OptionsForm
    Private Const SCREEN_POLL_MS As Integer = 5000
    Private _screenDoneForInput As UInteger = 0          ' last-input tick already acted on (0 = none)
    Private _screenDone As Boolean = False               ' screen already turned off for that input

    '  Shared by the lock -> display-off delay and the tray item / hotkey, so the
    '  sequencing is identical everywhere. Locking (when wanted) happens first; the
    '  screen-off then waits about a second so the Win+L animation can finish.
    Private _screenStepTimer As Timer           ' pending delayed screen-off step
    ' The first tick of the update timer comes 20 s after startup; at that tick the
    ' normal hourly interval is switched on.
    Private Const UPDATE_FIRST_TICK_MS As Integer = 20000
    Private Const UPDATE_POLL_MS As Integer = 3600000
    Private WithEvents _updateTimer As Timer        ' polls for the automatic update check
    Private _startupCheckPending As Boolean = True  ' first poll of a run counts as the
    ' one guaranteed shot of the "StartOnly" mode, even though it comes 20 s in
    Private _updateCheckRunning As Boolean = False  ' a check is mid-flight; don't stack another
    Private _hotkeyWindowHandle As IntPtr = IntPtr.Zero
    Private _msgWindow As HotkeyMessageWindow = Nothing
    Private Const BIN_POLL_MS As Integer = 15000
    Private _clipboardWasPopulated As Boolean = False
    ' True while the confirmation dialog is open for an automatic clear, so the
    ' clipboard poller doesn't stack a second prompt on top of an unanswered one.
    Private _confirmPending As Boolean = False
    ' Hash of clipboard content the user asked us to keep -- either just copied via
    ' one of our error/update dialogs' Copy button, or just stripped to plain text
    ' via the Strip hotkey. The clipboard poller leaves the clipboard alone while
    ' its content still hashes to this; cleared the moment the user puts anything
    ' else on the clipboard.
    Private _protectedHash As String = ""
    Private _binConfirmPending As Boolean = False
    ' True while the clipboard history is being cleared in the background, so a
    ' second clear isn't started on top of it.
    Private _historyBusy As Boolean = False
    ' The history-clearing error notice is shown at most once per run.
    Private _historyErrorShown As Boolean = False
    Private _binDeferTimer As Timer
    Private Const AlreadyEmptyText As String = "The Recycle Bin is already empty."
    Private _helpOpen As Boolean = False
    Private _binErrorShowing As Boolean = False

    '  Hooks used by the self-test harness: set an Action(Of String) to have the
    '  next balloon or Bin error recorded instead of shown.
    Friend Shared BalloonHook As Action(Of String)
    Friend Shared BinErrorHook As Action(Of String)

    Public Sub New()
        _settings = IniFile.Load()

        ' Build the tray UI
        BuildTrayIcon()
        BuildTimer()
        BuildBinTimer()
        UpdateTooltip()

        RegisterForNotifications()

        ' An install without the ini file simply gets a PCSweeper.ini of its own on
        ' first run.
        If Not IO.File.Exists(IO.Path.Combine(AppContext.BaseDirectory, "PCSweeper.ini")) Then
            IniFile.Save(_settings)
        End If

        ' Splash screen at startup
        If _settings.ShowSplashOnStartup Then
            ShowSplash()
        End If

        ' The hidden window that receives the hotkey messages -- created here, on
        ' the UI thread.
        EnsureMessageWindow()
        ErrorDialog.AfterCopy = AddressOf ProtectCopiedText

        ' Register the global hotkey if enabled
        If _settings.HotkeyEnabled Then
            RegisterStripHotkey()
        End If

        ' Register the bin hotkey if enabled
        If _settings.BinHotkeyEnabled Then
            RegisterBinHotkey()
        End If

        ' Register the screen-off hotkey if enabled
        If _settings.ScreenHotkeyEnabled Then
            RegisterScreenHotkey()
        End If

        ' Quietly look for newer builds of PC Sweeper on the server (see UpdateCheck).
        BuildUpdateTimer()

        '  Turn off the screen after a period of idleness -- checked at the
        '  screen-off poll interval.
        BuildScreenTimer()
    End Sub

    '  The screen-off-after-idle poll (built above, like the other timers). Once
    '  the screen has been turned off for a given input tick, it isn't turned off
    '  again until new input arrives.
    Private Sub BuildScreenTimer()
        _screenTimer = New Timer() With {
            .Interval = SCREEN_POLL_MS
        }
        AddHandler _screenTimer.Tick, AddressOf OnScreenTick
        If _settings.ScreenOffEnabled Then
            _screenTimer.Start()
        End If
    End Sub

    ' UI THREAD.
    Private Sub OnScreenTick(sender As Object, e As EventArgs)
        Dim lastInput As UInteger = ScreenPower.LastInputTick()
        ' A tick of 0 is treated as "unavailable", and nothing is acted on for that poll.
        If lastInput = 0UI Then Exit Sub                  ' counter unavailable
        ' Each distinct input is a chance to act -- once we've acted on a given
        ' input, stop re-asking on its behalf; only a NEWER input re-opens the door.
        Dim alreadyDoneForThisInput As Boolean =
                _screenDone AndAlso lastInput = _screenDoneForInput
        ' Once acting, the input tick is recorded so later polls with the same tick pass
        ' alreadyDoneForThisInput = True. For example, acting on tick 1000 means polls still
        ' seeing 1000 are told it's done; a newer input at tick 2000 re-opens it.
        If _settings.ScreenOffDue(ScreenPower.IdleMilliseconds(lastInput),
                ScreenPower.NotificationState(), alreadyDoneForThisInput) Then
            _screenDone = True
            _screenDoneForInput = lastInput
            ScreenOff(0)
        End If
    End Sub

    ' UI thread. Kick off the screen-off steps -- immediately, or after `delayMs`
    ' so the menu can close first.
    Private Sub ScreenOff(delayMs As Integer)
        ' withLock is read when the request is made. A settings change during the delay doesn't
        ' alter a sequence already under way.
        Dim withLock As Boolean = _settings.ScreenOffLock
        RunScreenStep(delayMs, Sub()
                                   If withLock Then
                                       ScreenPower.Lock()
                                       ' ~1 s later (enough for the Win+L
                                       ' transition to clear), turn the screen off.
                                       RunScreenStep(1000, Sub() ScreenPower.DisplayOff(_hotkeyWindowHandle))
                                   Else
                                       ScreenPower.DisplayOff(_hotkeyWindowHandle)
                                   End If
                               End Sub)
    End Sub

    ' UI thread. Run `stepAction` now, or after `delayMs`.
    Private Sub RunScreenStep(delayMs As Integer, stepAction As Action)
        ' A delay of 0 or less runs the step synchronously on the caller's thread; the idle poll
        ' uses 0.
        If delayMs <= 0 Then
            stepAction.Invoke()
            Return
        End If
        ' Only one delayed step can be pending. A new request stops and disposes the previous
        ' timer, so that earlier step never runs. The nested call from the lock step replaces the
        ' timer that is currently firing, which has already been stopped.
        If _screenStepTimer IsNot Nothing Then
            _screenStepTimer.Stop()
            _screenStepTimer.Dispose()
        End If
        _screenStepTimer = New Timer() With {
            .Interval = delayMs
        }
        AddHandler _screenStepTimer.Tick,
                   Sub(s2, e2)
                       ' Stopped first so each step runs once; Windows Forms timers otherwise
                       ' repeat.
                       _screenStepTimer.Stop()
                       stepAction.Invoke()
                   End Sub
        _screenStepTimer.Start()
    End Sub

    Private Sub OnScreenOffNow(sender As Object, e As EventArgs)
        ' The 500 ms delay lets the context menu close before the lock or the screen-off.
        ScreenOff(500)
    End Sub

    ' The tray item's label for the screen-off action:
    Friend Shared Function ScreenMenuText(lockToo As Boolean) As String
        Return If(lockToo, "Lock PC and Turn Off Screen",
            "Turn Off Screen Now")
    End Function

    ' The update poll. The first tick comes 20 s after startup; the normal 1-hour
    ' cadence is started at that tick.
    Private Sub BuildUpdateTimer()
        _updateTimer = New Timer() With {
            .Interval = UPDATE_FIRST_TICK_MS
        }
        _updateTimer.Start()
    End Sub

    ' UI thread.
    Private Sub OnUpdateTimerTick(sender As Object, e As EventArgs) Handles _updateTimer.Tick
        ' The first tick is recognised by the interval not yet being the hourly one. Switching it
        ' here makes every later tick hourly.
        If _updateTimer.Interval <> UPDATE_POLL_MS Then
            _updateTimer.Interval = UPDATE_POLL_MS
            ' Only StartOnly mode keeps _startupCheckPending set past the first tick. In every
            ' other mode the startup shot is dropped and UpdateCheckDue is asked without it. A
            ' failed check leaves the flag as it was, because only ShowUpdateResult's success path
            ' clears it.
            If _settings.UpdateCheckMode <> UpdateCheckMode.StartOnly Then
                _startupCheckPending = False
            End If
        End If
        If _settings.UpdateCheckDue(DateTime.UtcNow, _startupCheckPending) Then
            StartUpdateCheck(False)
        End If
    End Sub

    ' Run the check off the UI thread in the background; bring the outcome back to
    ' the UI thread here to act on it. Only one check is ever in flight at a time.
    ' `fromMenu` is True for a manual Check for Updates click (which _does_ give
    ' feedback when nothing's new, and reports a failure) and False for the
    ' automatic, quiet checks -- which only ever speak up to offer an update that's
    ' actually available.
    Private Sub StartUpdateCheck(fromMenu As Boolean)
        ' This guard and its reset both run on the UI thread, because the continuation is
        ' scheduled on the UI thread's context, captured here when the check starts.
        If _updateCheckRunning Then Exit Sub
        _updateCheckRunning = True
        Task.Run(Function() UpdateCheck.Run("https://pcsweeper.example/files/software/pcsweeper.zip")).ContinueWith(
            Sub(t)
                _updateCheckRunning = False
                Dim outcome As UpdateCheckOutcome
                ' A faulted or cancelled task is turned into a failed outcome, so ShowUpdateResult
                ' always gets one. Reading t.Result on a faulted task would throw instead.
                If t.IsFaulted OrElse t.IsCanceled Then
                    outcome = New UpdateCheckOutcome With {
                        .ErrorCode = "UPD-EX-TaskFailed",
                        .ErrorText = "The update check stopped unexpectedly.",
                        .Detail = If(t.Exception IsNot Nothing, t.Exception.ToString(), "")
                    }
                Else
                    outcome = t.Result
                End If
                ShowUpdateResult(outcome, fromMenu)
            End Sub,
            TaskScheduler.FromCurrentSynchronizationContext())
    End Sub

    Private Sub RegisterStripHotkey()
        Try
            Dim combo = HotkeyManager.HotkeyOptions(_settings.HotkeyCombo)
            EnsureMessageWindow()
            ' Each hotkey uses its own id on the shared message window; the matching Unregister
            ' must use the same id. A failed registration is swallowed, and the hotkey simply
            ' doesn't respond.
            HotkeyManager.RegisterHotKey(_hotkeyWindowHandle, HotkeyManager.HOTKEY_ID_STRIP, combo.Item2, combo.Item3)
        Catch
        End Try
    End Sub

    Private Sub UnregisterStripHotkey()
        Try
            If _hotkeyWindowHandle <> IntPtr.Zero Then
                HotkeyManager.UnregisterHotKey(_hotkeyWindowHandle, HotkeyManager.HOTKEY_ID_STRIP)
            End If
        Catch
        End Try
    End Sub

    Private Sub RegisterBinHotkey()
        Try
            Dim combo = HotkeyManager.BinHotkeyOptions(_settings.BinHotkeyCombo)
            EnsureMessageWindow()
            HotkeyManager.RegisterHotKey(_hotkeyWindowHandle, HotkeyManager.HOTKEY_ID_BIN, combo.Item2, combo.Item3)
        Catch
        End Try
    End Sub
    Private Sub UnregisterBinHotkey()
        Try
            If _hotkeyWindowHandle <> IntPtr.Zero Then
                HotkeyManager.UnregisterHotKey(_hotkeyWindowHandle, HotkeyManager.HOTKEY_ID_BIN)
            End If
        Catch
        End Try
    End Sub

    ' The screen-off hotkey.
    Private Sub RegisterScreenHotkey()
        Try
            Dim combo = HotkeyManager.ScreenHotkeyOptions(_settings.ScreenHotkeyCombo)
            EnsureMessageWindow()
            HotkeyManager.RegisterHotKey(_hotkeyWindowHandle, HotkeyManager.HOTKEY_ID_SCREEN, combo.Item2, combo.Item3)
        Catch
        End Try
    End Sub

    Private Sub UnregisterScreenHotkey()
        Try
            If _hotkeyWindowHandle <> IntPtr.Zero Then
                HotkeyManager.UnregisterHotKey(_hotkeyWindowHandle, HotkeyManager.HOTKEY_ID_SCREEN)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>Ensure the hidden window that receives PC Sweeper's own
    ''' global-hotkey messages exists. Runs on the UI thread only.</summary>
    Private Sub EnsureMessageWindow()
        ' The window is created once and reused by all three hotkeys; the ids tell their messages
        ' apart.
        If _hotkeyWindowHandle <> IntPtr.Zero Then Return
        ' Shutdown is handed over as well, so the message window can end the application.
        _msgWindow = New HotkeyMessageWindow(AddressOf OnStripHotkeyPressed, AddressOf OnBinHotkeyPressed,
                                             AddressOf OnScreenHotkeyPressed, AddressOf Shutdown)
        _hotkeyWindowHandle = _msgWindow.Handle
    End Sub

    Private Sub OnStripHotkeyPressed()
        StripClipboardToPlainText()
    End Sub

    Private Sub OnBinHotkeyPressed()
        RequestEmptyBinDeferred(False)
    End Sub

    ' The hotkey path waits 750 ms before the screen-off steps start.
    Private Sub OnScreenHotkeyPressed()
        ' The hotkey path waits longer than the menu's 500 ms before starting.
        ScreenOff(750)
    End Sub

    Private Sub BuildTrayIcon()
        _trayIcon = New NotifyIcon With {
            .Icon = AppIcon.Build(),
            .Text = "PCSweeper",
            .Visible = True,
            .ContextMenuStrip = BuildContextMenu()
        }
        ' A left-click only pokes the Bin (nothing changes in the clipboard) -- the
        ' menu, which carries every other thing (pause, edit, options), is for the
        ' right-click
        ' MouseClick carries the button on Mono too, where Click comes with plain EventArgs.
        AddHandler _trayIcon.MouseClick, AddressOf OnTrayClick
        AddHandler _trayIcon.MouseMove, AddressOf OnTrayMouseMove
    End Sub

    ''' <summary>
    ''' Rebuilding the tooltip on hover keeps it in step with _clipboardWasPopulated, which changes
    ''' between menu actions.
    ''' </summary>
    Private Sub OnTrayMouseMove(sender As Object, e As MouseEventArgs)
        UpdateTooltip()
    End Sub

    Private Function BuildContextMenu() As ContextMenuStrip
        Dim cms As New ContextMenuStrip()

        ' Theming: the menu follows the user's choice (or, for System, the Windows
        ' appearance setting). The Gray and Dark themes get the custom
        ' DarkMenuRenderer; Light keeps the stock look.
        Dim eff As WindowsTheme.EffectiveTheme = WindowsTheme.ResolveTheme(_settings.ThemeMode)
        ' Color.Empty stands for "no tint". The Light theme leaves both the heading and the
        ' renderer untouched.
        Dim headingTint As Color = Color.Empty
        Select Case eff
            Case WindowsTheme.EffectiveTheme.Gray
                Dim gbg As Color = Color.FromArgb(90, 90, 98)
                Dim gfg As Color = Color.FromArgb(230, 230, 235)
                cms.BackColor = gbg
                cms.ForeColor = gfg
                cms.Renderer = New DarkMenuRenderer(gbg, gfg, Color.FromArgb(188, 188, 196), Color.FromArgb(120, 120, 128))
                headingTint = Color.FromArgb(210, 210, 220)
            Case WindowsTheme.EffectiveTheme.Dark
                Dim dbg As Color = Color.FromArgb(30, 30, 46)
                Dim dfg As Color = Color.FromArgb(210, 210, 225)
                cms.BackColor = dbg
                cms.ForeColor = dfg
                cms.Renderer = New DarkMenuRenderer(dbg, dfg, Color.FromArgb(116, 116, 141), Color.FromArgb(60, 60, 85))
                headingTint = Color.FromArgb(150, 150, 180)
        End Select

        '  "PC Sweeper" menu heading (disabled, so not actionable) -- its bolding
        '  makes it read as a section title rather than just another item.
        Dim heading As New ToolStripMenuItem($"PC Sweeper {AppVersion.GetVersionLabel()}") With {
            .Enabled = False,
            .Tag = DarkMenuRenderer.HeadingTag
        }
        heading.Font = New Font(heading.Font, FontStyle.Bold)
        If headingTint <> Color.Empty Then
            heading.ForeColor = headingTint
            Dim dr = TryCast(cms.Renderer, DarkMenuRenderer)
            If dr IsNot Nothing Then
                dr.HeadingColor = headingTint
            End If
        End If
        cms.Items.Add(heading)
        cms.Items.Add(New ToolStripSeparator())

        AddMenuItem(cms, "Clear Clipboard Now", AddressOf OnClearNow)
        ' Labels are fixed when the menu is built, so every toggle rebuilds the menu to show the
        ' current state and hotkey combo.
        AddMenuItem(cms, If(_settings.IsEnabled, "Pause Cleaning", "Resume Cleaning"), AddressOf OnTogglePause)
        cms.Items.Add(New ToolStripSeparator())

        ' Plain-text conversion of the clipboard text, and its hotkey.
        AddMenuItem(cms, $"Strip to Plain Text  ({HotkeyManager.HotkeyOptions(_settings.HotkeyCombo).Item1})", Sub(s, e) StripClipboardToPlainText())
        AddMenuItem(cms, If(_settings.HotkeyEnabled, "Disable Plain Text Hotkey", "Enable Plain Text Hotkey"), AddressOf OnToggleHotkey)
        cms.Items.Add(New ToolStripSeparator())

        AddMenuItem(cms, $"Empty Recycle Bin Now  ({HotkeyManager.BinHotkeyOptions(_settings.BinHotkeyCombo).Item1})", Sub(s, e) RequestEmptyBinDeferred(False))
        AddMenuItem(cms, If(_settings.BinIsEnabled, "Pause Bin Emptying", "Resume Bin Emptying"), AddressOf OnToggleBinPause)
        AddMenuItem(cms, If(_settings.BinHotkeyEnabled, "Disable Bin Hotkey", "Enable Bin Hotkey"), AddressOf OnToggleBinHotkey)
        cms.Items.Add(New ToolStripSeparator())

        '  The screen-off item and its hotkey. The label says what it will really
        '  do (the "Lock ..." variant once that option's on).
        AddMenuItem(cms, $"{ScreenMenuText(_settings.ScreenOffLock)}  ({HotkeyManager.ScreenHotkeyOptions(_settings.ScreenHotkeyCombo).Item1})",
                    AddressOf OnScreenOffNow)
        AddMenuItem(cms, If(_settings.ScreenHotkeyEnabled, "Disable Screen Hotkey", "Enable Screen Hotkey"), AddressOf OnToggleScreenHotkey)
        cms.Items.Add(New ToolStripSeparator())

        AddMenuItem(cms, "Options...", AddressOf OnOpenOptions)
        AddMenuItem(cms, "Help...", AddressOf OnHelp)
        AddMenuItem(cms, "About...", AddressOf OnAbout)
        AddMenuItem(cms, "Check for Updates...", AddressOf OnCheckForUpdates)
        cms.Items.Add(New ToolStripSeparator())

        AddMenuItem(cms, "Donate", AddressOf OnDonate)
        AddMenuItem(cms, "Feedback", AddressOf OnFeedback)
        AddMenuItem(cms, "Support", AddressOf OnSupport)
        cms.Items.Add(New ToolStripSeparator())

        AddMenuItem(cms, "Exit", AddressOf OnExit)

        Return cms
    End Function

    Private Sub AddMenuItem(cms As ContextMenuStrip, text As String, handler As EventHandler)
        Dim item As New ToolStripMenuItem(text)
        AddHandler item.Click, handler
        cms.Items.Add(item)
    End Sub

    Private Sub BuildTimer()
        ' The clear timer is built but not started here; the poller starts it once content is
        ' found.
        _timer = New Timer() With {
            .Interval = _settings.IntervalMs()
        }
        ' Start it if enabled
        If _settings.IsEnabled Then
            _timer.Start()
        End If
        _clearTimer = New Timer With {
            .Interval = _settings.ClearDelayMs()
        }
    End Sub

    ' Build the Bin Timer -- same check-every + inactivity approach as the clipboard.
    Private Sub BuildBinTimer()
        ' Start the inactivity clock *now* if no run has been recorded yet, or if
        ' the recorded time lies in the future (an old or hand-edited ini file, a
        ' clock change) -- so the Bin isn't emptied out right away.
        If _settings.BinLastRunUtc = DateTime.MinValue OrElse
                _settings.BinLastRunUtc > DateTime.UtcNow Then
            MarkBinRun()
        End If
        _binTimer = New Timer() With {
            .Interval = BIN_POLL_MS
        }
        If _settings.BinIsEnabled Then
            _binTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' Record that the bin schedule has just taken its turn -- whether or not the
    ''' bin was emptied -- so the next run falls a full period after now.
    ''' </summary>
    Private Sub MarkBinRun()
        ' Saved immediately, so a restart keeps the schedule's position.
        _settings.BinLastRunUtc = DateTime.UtcNow
        IniFile.Save(_settings)
    End Sub

    ''' <summary>
    ''' Apply a settings snapshot -- from the Options dialog's OK path (a copy) -- and
    ''' bring every subsystem that runs off it back into accord. Always UI thread.
    ''' </summary>
    Public Sub ApplySettings(s As AppSettings)
        ' LastUpdateCheckUtc is owned by this instance, not by the Options snapshot. Copying it
        ' across keeps an Options OK from rolling back a check that finished while the dialog was
        ' open.
        s.LastUpdateCheckUtc = _settings.LastUpdateCheckUtc
        ' A changed bin schedule (or one just turned back on) starts its period
        ' fresh now -- no makeup for the hours or days past.
        Dim nowSaved As Boolean =
                s.BinIntervalValue <> _settings.BinIntervalValue OrElse
                s.BinIntervalUnit <> _settings.BinIntervalUnit OrElse
                (s.BinIsEnabled AndAlso Not _settings.BinIsEnabled)
        ' An unchanged schedule is carried across verbatim.
        s.BinLastRunUtc = If(nowSaved, DateTime.UtcNow, _settings.BinLastRunUtc)
        _settings = s
        IniFile.Save(s)
        ' Rebuild timers safely
        _timer.Stop()
        _clearTimer.Stop()
        ' Tracking and protection are dropped so the next poll re-reads the clipboard and starts a
        ' countdown under the new delay. Text protected before this point is no longer kept.
        _clipboardWasPopulated = False
        _protectedHash = ""

        _timer.Interval = _settings.IntervalMs()
        _clearTimer.Interval = _settings.ClearDelayMs()
        If _settings.IsEnabled Then
            _timer.Start()
        End If


        'Rebuild Bin timer safely
        _binTimer.Stop()
        If _settings.BinIsEnabled Then
            _binTimer.Start()
        End If

        '  The screen-off-after-idle poll: start/stop it with its (possibly just
        '  flipped) enabled flag, and forget any "already done" state so the new
        '  settings take effect freshly.
        _screenTimer.Stop()
        ' Clearing _screenDone lets the very same last-input tick trigger again under the new
        ' settings.
        _screenDone = False
        If _settings.ScreenOffEnabled Then
            _screenTimer.Start()
        End If

        ' Run at Windows startup
        If s.RunAtStartup Then
            StartupHelper.Enable()
        Else
            StartupHelper.Disable()
        End If

        '  Rewire the hotkeys to match the new settings
        UnregisterStripHotkey()
        If _settings.HotkeyEnabled Then
            RegisterStripHotkey()
        End If

        UnregisterBinHotkey()
        If _settings.BinHotkeyEnabled Then
            RegisterBinHotkey()
        End If

        UnregisterScreenHotkey()
        If _settings.ScreenHotkeyEnabled Then
            RegisterScreenHotkey()
        End If

        ' Rebuilt so the labels, hotkey combos and theme follow the new settings.
        _trayIcon.ContextMenuStrip = BuildContextMenu()
        UpdateTooltip()

    End Sub


    ''' <summary>
    ''' The tray icon's tooltip text, built from the current state.
    ''' <paramref name="clearingInProgress"/> is the poller's view of it -- the
    ''' clipboard was found populated and the "wait before clearing" timer is
    ''' counting down. Shared and pure so the self-test harness can probe the
    ''' wording directly.
    ''' </summary>
    Friend Shared Function TooltipText(s As AppSettings,
            clearingInProgress As Boolean) As String
        Dim t As String

        If (Not s.IsEnabled AndAlso Not s.BinIsEnabled) Then
            t = "PC Sweeper [PAUSED]"           'neither timer is watching
        ElseIf (Not s.IsEnabled) Then
            t = $"PC Sweeper -- clipboard timer off; bin every {s.BinIntervalDisplay()}"
        Else
            ' Active timer -- checks the clipboard every interval
            t = If(clearingInProgress,
                "PC Sweeper -- clearing in progress",
                $"PC Sweeper -- checking every {s.IntervalDisplay()}")
            ' Note when the bin timer is off.
            If (Not s.BinIsEnabled) Then
                t += "; bin timer off"
            End If
        End If
        ' NotifyIcon.Text has a hard limit of 63 characters.
        If (t.Length > 63) Then Return t.Substring(0, 63)
        Return t
    End Function

    Private Sub UpdateTooltip()
        _trayIcon.Text = TooltipText(_settings, _clipboardWasPopulated)
    End Sub

    Private Sub OnTimerTick(sender As Object, e As EventArgs) Handles _timer.Tick
        ' An empty clipboard stops any running countdown and forgets the protected hash, so
        ' copying the same text again later is treated as new.
        If Not ClipboardHasContent() Then
            If _clipboardWasPopulated Then
                _clearTimer.Stop()
                _clipboardWasPopulated = False
            End If
            _protectedHash = ""    'Nothing left to protect
            Exit Sub
        End If

        ' Leave protected text alone until something else is copied.
        Try
            If _protectedHash <> "" AndAlso Clipboard.ContainsText() Then
                ' A match exits before the countdown can start, so protected text is never cleared by
                ' the timer. Any other text drops the protection for good.
                If ComputeHash(Clipboard.GetText(TextDataFormat.UnicodeText)) = _protectedHash Then Exit Sub
                _protectedHash = ""
            End If
        Catch
            ' The clipboard is held open by another process: the next poll looks again.
            Exit Sub
        End Try

        ' Clipboard has something in it. If we weren't already tracking, start now.
        If Not _clipboardWasPopulated Then
            _clipboardWasPopulated = True
            ' Pick up the latest clear-delay setting
            _clearTimer.Interval = _settings.ClearDelayMs()
            _clearTimer.Start()
        End If
        ' If already tracking, do nothing more -- the clear-timer is already running.
    End Sub

    Private Sub OnClearTimerTick(sender As Object, e As EventArgs) Handles _clearTimer.Tick
        _clearTimer.Stop()
        _clipboardWasPopulated = False
        DoClear(True)
    End Sub

    Private Function ClipboardHasContent() As Boolean
        Try
            ' Any exception, for example while another process holds the clipboard open, counts as
            ' "no content". The poller then stops a running countdown and drops protection.
            Return Clipboard.ContainsData(DataFormats.Text) OrElse
                   Clipboard.ContainsData(DataFormats.FileDrop) OrElse
                   Clipboard.ContainsData(DataFormats.Bitmap) OrElse
                   Clipboard.ContainsData(DataFormats.Html) OrElse
                   Clipboard.ContainsData(DataFormats.Rtf)
            ' Other clipboard formats aren't checked -- only the most common,
            ' pragmatic cases are handled.
        Catch
            Return False
        End Try
    End Function

    ' Clears the clipboard. fromTimer=True for an inactivity-timer expiry, which may
    ' pop up a confirmation or countdown (depending on options). The "Clear
    ' Clipboard Now" menu item clears directly (fromTimer=False).
    Private Sub DoClear(fromTimer As Boolean)
        If (fromTimer) Then
            If _settings.ConfirmBeforeClear Then
                ' _confirmPending is shared by the confirmation and countdown paths. Only one
                ' clipboard prompt of either kind can be open at a time.
                If _confirmPending Then Exit Sub    ' already prompting -- don't stack another atop the unanswered prompt
                _confirmPending = True
                ' Don't let the poller stack a second prompt while this one's
                ' open; once the prompt's answered, restart the poller if
                ' automatic clearing is still on.
                _timer.Stop()
                _clearTimer.Stop()
                Dim answer As DialogResult = MessageBox.Show(
                    "Clear the clipboard now?",
                    "PC Sweeper",
                    MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
                _confirmPending = False
                If _settings.IsEnabled Then
                    _timer.Start()
                End If
                ' A "No" leaves _clipboardWasPopulated False (reset by the clear timer tick), so
                ' the next poll that finds content starts a fresh, full delay. Declining postpones
                ' the clear by one delay rather than cancelling it.
                If answer <> DialogResult.Yes Then Exit Sub
            ElseIf _settings.ShowCountdown Then
                If _confirmPending Then Exit Sub
                _confirmPending = True
                _timer.Stop()
                _clearTimer.Stop()
                Using cd As New CountdownForm(_settings.CountdownSeconds, _settings.ThemeMode, "Cleaning clipboard in:")
                    cd.BeepEachSecond = _settings.CountdownBeep
                    cd.ShowDialog()
                    _confirmPending = False
                    If _settings.IsEnabled Then
                        _timer.Start()
                    End If
                    If cd.Cancelled Then Exit Sub
                End Using
            End If
        End If

        Dim cleared As Boolean = False
        Try
            ' Checked again after the prompt, since the clipboard may have changed while the
            ' dialog was open.
            If ClipboardHasContent() Then     ' Only bother if there's something to clear
                Clipboard.Clear()
                _clipboardWasPopulated = False
                cleared = True
                If _settings.ShowNotification Then
                    _trayIcon.BalloonTipTitle = "PC Sweeper"
                    _trayIcon.BalloonTipText = "Clipboard cleared."
                    _trayIcon.BalloonTipIcon = ToolTipIcon.None
                    _trayIcon.ShowBalloonTip(3000)
                End If
            End If
        Catch
            ' Let the poller clear it later
        End Try
        ' Also clear the Win+V history, unless a timer pass found nothing to clear.
        If (cleared OrElse Not fromTimer) Then
            ClearHistoryIfWanted()
        End If
    End Sub

    ''' <summary>
    ''' Windows keeps a Win+V clipboard history that survives a normal clear of the
    ''' clipboard. If this option's on, it is emptied (in the background) right
    ''' after the ordinary clipboard clear.
    ''' </summary>
    Private Sub ClearHistoryIfWanted()
        ' _historyBusy keeps a second background clear from starting while one is running.
        ' KeepPinnedItems is read now, so a settings change mid-clear doesn't affect it.
        If _settings.ClearHistory AndAlso Not _historyBusy AndAlso ClipboardHistory.IsSupported() Then
            Dim keepPinned As Boolean = _settings.KeepPinnedItems
            Try
                ' The scheduler is captured on the UI thread before the async call, so the
                ' continuation, the busy reset and the notice run on the UI thread.
                Dim uiScheduler = TaskScheduler.FromCurrentSynchronizationContext()
                _historyBusy = True
                ClipboardHistory.ClearAsync(keepPinned).ContinueWith(
                    Sub(t)
                        _historyBusy = False
                        Dim outcome As HistoryOutcome
                        If t.IsFaulted OrElse t.IsCanceled Then
                            outcome = New HistoryOutcome With {
                                .Attempted = True, .Failed = True,
                                .ErrorText = "Clearing the clipboard history stopped unexpectedly.",
                                .Detail = If(t.Exception IsNot Nothing, t.Exception.ToString(), "")
                            }
                        Else
                            outcome = t.Result
                        End If
                        ShowHistoryResult(outcome)
                    End Sub, uiScheduler)
            Catch
                ' A synchronous throw from ClearAsync never reaches the continuation, so the busy
                ' flag is reset here or later clears would be blocked for the rest of the run.
                _historyBusy = False
            End Try
        End If
    End Sub

    '  Show the notice (at most one per run) when clearing the Win+V history has
    '  gone wrong -- it tells the user the ordinary clipboard clear did happen.
    Private Sub ShowHistoryResult(outcome As HistoryOutcome)
        ' Only a failure, and only the first one in this run, shows a notice.
        If Not (outcome.Failed AndAlso Not _historyErrorShown) Then Return
        _historyErrorShown = True
        ErrorDialog.Display("PC Sweeper",
            "Could not clear the Windows clipboard history (the Win+V list)." &
            Environment.NewLine & Environment.NewLine &
            outcome.ErrorText &
            Environment.NewLine & Environment.NewLine &
            "The clipboard itself was cleared as usual. PC Sweeper will keep " &
            "trying each time it clears the clipboard, but will not show this " &
            "message again until it is restarted.",
            outcome.Detail, False)
    End Sub

    ' UI THREAD. Fires every BIN_POLL_MS -- checks the schedule.
    Private Sub OnBinTimerTick(sender As Object, e As EventArgs) Handles _binTimer.Tick
        Dim now As DateTime = DateTime.UtcNow
        ' A future time is only reset here. The bin is not emptied on this tick, and the next due
        ' time is one full period from now.
        If _settings.BinLastRunUtc > now Then
            ' A recorded time lying in the future (an old or hand-edited ini file,
            ' a clock change): start a new period of the same schedule from now.
            MarkBinRun()
        ElseIf _settings.BinDue(now) Then
            ' The schedule is due: restart the period first, then empty the bin
            ' (an already empty bin is left alone quietly).
            MarkBinRun()
            RequestEmptyBin(True)
        End If
    End Sub

    '  Empty the Recycle Bin from a 1 ms one-shot timer, so the click or hotkey
    '  that asked for it is finished first.
    Private Sub RequestEmptyBinDeferred(fromTimer As Boolean)
        ' Rapid clicks or hotkey repeats collapse into one request: a pending deferred request is
        ' replaced rather than queued.
        If _binDeferTimer IsNot Nothing Then
            _binDeferTimer.Stop()
            _binDeferTimer.Dispose()
        End If
        ' A 1 ms timer ticks only after the current click or hotkey message has been fully
        ' handled.
        _binDeferTimer = New Timer() With {
            .Interval = 1
        }
        AddHandler _binDeferTimer.Tick,
                   Sub(s, e)
                       _binDeferTimer.Stop()
                       RequestEmptyBin(fromTimer)
                   End Sub
        _binDeferTimer.Start()
    End Sub


    Private Function HasContentWithTimeout(timeoutMs As Integer) As Boolean
        Return BinItemCountWithTimeout(timeoutMs) > 0
    End Function

    '  Read the Recycle Bin's item count off the UI thread, with a time limit (the
    '  query can stall for seconds after a reboot). Returns -1 when the count
    '  could not be read in time.
    Private Function BinItemCountWithTimeout(timeoutMs As Integer) As Long
        Dim count As Long = -1
        Dim t As New Threading.Thread(Sub()
                                          Try
                                              count = RecycleBin.ItemCount()
                                          Catch
                                              count = -1
                                          End Try
                                      End Sub)
        ' The count is read on a background STA thread.
        t.SetApartmentState(Threading.ApartmentState.STA)
        t.IsBackground = True
        t.Start()
        ' If Join times out, -1 is returned. The background thread keeps running, and whatever it
        ' later writes to count is ignored. IsBackground keeps that thread from holding the
        ' process open at exit.
        Return If(t.Join(timeoutMs), count, -1)
    End Function

    Private Sub RequestEmptyBin(fromTimer As Boolean)
        '  A scheduled pass only goes on when the bin surely has something in it.
        '  A manual pass reports an empty bin, and goes on when the count can't
        '  be read in time.
        If fromTimer Then
            ' The two paths treat an unreadable count (-1) in opposite ways. A scheduled pass
            ' gives up unless it sees a count above 0 within 8 s. A manual pass reports "already
            ' empty" only for a count of exactly 0, and carries on when the count is -1 after 1.5
            ' s.
            If Not HasContentWithTimeout(8000) Then Exit Sub
        Else
            If BinItemCountWithTimeout(1500) = 0 Then
                ShowBalloon(AlreadyEmptyText)
                Exit Sub
            End If
        End If

        If _settings.BinConfirmBeforeEmpty Then
            If _binConfirmPending Then Exit Sub    ' already prompting
            _binConfirmPending = True
            ' Don't let the poller take a newer trip to the bin (or stack a second
            ' prompt) while this one's open; once the prompt's answered, restart
            ' the poller if the scheduled empty is still turned on.
            _binTimer.Stop()
            Using cf As ConfirmForm = ConfirmForm.ForRecycleBin(_settings.ThemeMode)
                cf.ShowDialog()
                _binConfirmPending = False
                If _settings.BinIsEnabled Then
                    _binTimer.Start()
                End If
                ' "Don't show again" is saved whatever the answer was, so a cancelled prompt still
                ' turns the prompt off for later passes.
                If cf.DontShowAgain Then
                    _settings.BinConfirmBeforeEmpty = False
                    IniFile.Save(_settings)
                End If
                If Not cf.Confirmed Then Exit Sub
            End Using
        ElseIf _settings.BinShowCountdown Then
            If _binConfirmPending Then Exit Sub
            _binConfirmPending = True
            _binTimer.Stop()
            Using cd As New CountdownForm(_settings.BinCountdownSeconds, _settings.ThemeMode, "Emptying Recycle Bin in:")
                cd.BeepEachSecond = _settings.BinCountdownBeep
                cd.ShowDialog()
                _binConfirmPending = False
                If _settings.BinIsEnabled Then
                    _binTimer.Start()
                End If
                If cd.Cancelled Then Exit Sub
            End Using
        End If
        DoEmptyBin(fromTimer)
    End Sub

    ''' <summary>
    ''' Empty the Recycle Bin (on a background thread), then -- depending on the
    ''' settings and whether the pass came from the schedule
    ''' (<paramref name="fromTimer"/>) -- show a brief "Recycle Bin emptied in N
    ''' seconds." balloon, an "already empty" notice, or an error.
    ''' </summary>
    Private Sub DoEmptyBin(fromTimer As Boolean)
        Try
            ' The deleting can stall for a long time on a Recycle Bin that's open
            ' in Explorer -- don't block the UI thread for it.
            Dim hwnd = _hotkeyWindowHandle
            ' Captured on the UI thread, where this is the WinForms context. Every sc.Post below
            ' therefore runs its outcome handling, including MarkBinRun and the dialogs, back on
            ' the UI thread.
            Dim sc = Threading.SynchronizationContext.Current
            Dim t As New Threading.Thread(Sub()
                                              Try
                                                  Dim ok As Boolean = RecycleBin.EmptyBin(hwnd)
                                                  ' The RecycleBin Last* values are read on the same
                                                  ' worker thread, straight after EmptyBin, before
                                                  ' anything else can call into RecycleBin.
                                                  Dim wasEmpty As Boolean = RecycleBin.LastWasAlreadyEmpty
                                                  Dim errMsg As String = RecycleBin.LastErrorMessage
                                                  ' The elapsed time is shown to one decimal place in
                                                  ' the user's culture. For example, 2400 ms gives
                                                  ' "2.4" (or "2,4" where the comma is the decimal
                                                  ' separator).
                                                  Dim seconds As String = (RecycleBin.LastEmptyMs / 1000.0) _
                                  .ToString("0.0", Globalization.CultureInfo.CurrentCulture)
                                                  sc.Post(Sub(state)
                                                              If ok Then
                                                                  ' Restart the schedule's period.
                                                                  MarkBinRun()
                                                                  If _settings.ShowNotification Then
                                                                      ShowBalloon($"Recycle Bin emptied in {seconds} seconds.")
                                                                  End If
                                                              ElseIf wasEmpty Then
                                                                  ' "Already empty" -- restart the
                                                                  ' period, too, but stay quiet on a
                                                                  ' scheduled pass unless notifications
                                                                  ' are on.
                                                                  MarkBinRun()
                                                                  ' A manual pass always reports an already-empty bin.
                                                                  ' A scheduled pass reports it only when
                                                                  ' notifications are on.
                                                                  If Not fromTimer OrElse
                                                                     _settings.ShowNotification Then
                                                                      ShowBalloon(AlreadyEmptyText)
                                                                  End If
                                                              Else
                                                                  ' Real problem -- show what went
                                                                  ' wrong.
                                                                  ShowBinError(
"Could not empty the Recycle Bin." & Environment.NewLine & Environment.NewLine &
"If a Recycle Bin window is open in File Explorer, close it and try again.", errMsg)
                                                              End If
                                                          End Sub, Nothing)
                                              Catch ex As Exception
                                                  Dim errText As String = ex.Message
                                                  Dim errDetail As String = ex.ToString()
                                                  sc.Post(Sub(state)
                                                              ShowBinError("Could not empty the Recycle Bin:" &
                                                                           Environment.NewLine & errText, errDetail)
                                                          End Sub, Nothing)
                                              End Try
                                          End Sub)
            ' The shell call runs on an STA thread.
            t.SetApartmentState(Threading.ApartmentState.STA)
            t.IsBackground = True
            t.Start()
            ' Wait up to 8 s; if it's still running, tell the user it's still working.
            Dim waited As Boolean = t.Join(8000)
            If (Not waited) Then
                ShowBalloon("Still working on emptying the Recycle Bin -- this can take a little while on this system. If you have a Recycle Bin window open, closing it may help.")
            End If
        Catch ex As Exception
            ShowBinError("Could not empty the Recycle Bin:" & Environment.NewLine & ex.Message, ex.ToString())
        End Try
    End Sub

    Private Sub OnTrayClick(sender As Object, e As EventArgs)
        ' Left-click: empty the Bin right away. The right-click opens the menu,
        ' which carries all the other commands (pause, edit, options...).
        Dim mouse As MouseEventArgs = TryCast(e, MouseEventArgs)
        If mouse IsNot Nothing AndAlso mouse.Button = MouseButtons.Left Then
            RequestEmptyBinDeferred(False)
        End If
    End Sub

    Private Sub ShowSplash()
        Dim splash As New SplashForm(_settings.ThemeMode)
        splash.Show()
        splash.Refresh()
        ' Pump messages so the splash can close itself; give up after 5 s
        Dim sw As Stopwatch = Stopwatch.StartNew()
        ' DoEvents pumps messages so the splash can close itself, and the 20 ms sleep keeps the
        ' wait from spinning. The constructor stays here for up to 5 s.
        While sw.ElapsedMilliseconds < 5000 AndAlso splash.Visible
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        If (Not splash.IsDisposed) Then
            splash.Close()
            splash.Dispose()
        End If
    End Sub

    Private Sub OnAbout(sender As Object, e As EventArgs)
        Using about As New AboutForm(_settings.ThemeMode)
            about.ShowDialog()
        End Using
    End Sub

    Private Sub OnHelp(sender As Object, e As EventArgs)
        ShowHelp(Nothing)
    End Sub

    '  Opens the help window (once, no matter how many things want to talk to it):
    '  the menu's Help, an Options dialog's help button (which then jumps the
    '  window straight to the Options section) ...
    Private Sub ShowHelp(startAt As String)
        ' Only one help window at a time. The flag is reset in Finally, so an exception can't
        ' leave help blocked.
        If _helpOpen Then Exit Sub
        _helpOpen = True
        Try
            Using hf As New HelpForm(_settings.ThemeMode, startAt)
                hf.ShowDialog()
            End Using
        Finally
            _helpOpen = False
        End Try
    End Sub
    Private Sub OnOpenOptions(sender As Object, e As EventArgs)
        ' Only one Options form at a time; a second request brings the existing one forward
        ' instead of opening another.
        If _optionsForm IsNot Nothing AndAlso Not _optionsForm.IsDisposed Then
            _optionsForm.BringToFront()        '  if it's just hiding behind another window, this brings it forward again.
            Exit Sub
        End If
        _optionsForm = New OptionsForm(_settings)
        AddHandler _optionsForm.SettingsChanged, AddressOf ApplySettings
        AddHandler _optionsForm.OptionsHelpRequested, Sub() ShowHelp("OPTIONS")
        AddHandler _optionsForm.ScreenOffRequested, Sub() ScreenOff(500)
        _optionsForm.Show()
    End Sub

    '  Register the app's notification settings with Windows so its balloons are
    '  shown to the user.
    Private Sub RegisterForNotifications()
        Try
            Dim appId As String = "CaldaTia.PCSweeper"
            Dim configPath As String = $"Software\Microsoft\Windows\CurrentVersion\Notifications\Settings\{appId}"
            ' Opens the key or creates it. "Enabled" is written only when absent, so a user's
            ' later choice there is kept; "ShowInActionCenter" is set on every start.
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(configPath)
                If key IsNot Nothing Then
                    If key.GetValue("Enabled") Is Nothing Then
                        key.SetValue("Enabled", 1, RegistryValueKind.DWord)
                    End If
                    key.SetValue("ShowInActionCenter", 1, RegistryValueKind.DWord)
                End If
            End Using
        Catch
        End Try
    End Sub

    ' Called by ErrorDialog (via its AfterCopy hook) after the user copies an
    ' error/update dialog's detail to the clipboard. Keeps the clipboard for as
    ' long as the user doesn't overwrite it.
    Private Sub ProtectCopiedText(text As String)
        Try
            ' Stopping the countdown and clearing tracking means the copied text isn't cleared by
            ' a countdown that started earlier.
            _protectedHash = ComputeHash(text)
            _clearTimer.Stop()
            _clipboardWasPopulated = False
        Catch
        End Try
    End Sub

    ' Shows a tray balloon -- or hands the message to the self-test hook when set.
    Private Sub ShowBalloon(message As String)
        If BalloonHook IsNot Nothing Then
            BalloonHook(message)
            Return
        End If
        _trayIcon.BalloonTipTitle = "PC Sweeper"
        _trayIcon.BalloonTipText = message
        _trayIcon.BalloonTipIcon = ToolTipIcon.None
        _trayIcon.ShowBalloonTip(3000)
    End Sub

    '  Shows a Recycle Bin error -- at most one at a time -- or hands it to the
    '  self-test hook when set.
    Private Sub ShowBinError(message As String, detail As String)
        If BinErrorHook IsNot Nothing Then
            BinErrorHook(message & " | " & detail)
            Return
        End If
        ' At most one Bin error dialog at a time. The flag is cleared in Finally when Display
        ' returns.
        If _binErrorShowing Then Exit Sub
        _binErrorShowing = True
        Try
            ErrorDialog.Display("PC Sweeper", message, detail, False)
        Finally
            _binErrorShowing = False
        End Try
    End Sub

    ''' <summary>
    ''' Strip the clipboard text down to plain text (mainly via the hotkey): no
    ''' formatting, only the characters themselves are left. Runs now.
    ''' </summary>
    Private Sub StripClipboardToPlainText()
        Try
            ' Images and file lists are rejected first, so content mixing them with text is never
            ' replaced by its text part alone.
            Dim data As IDataObject = Clipboard.GetDataObject()
            If data IsNot Nothing AndAlso (data.GetDataPresent(DataFormats.Bitmap) OrElse
                    data.GetDataPresent(DataFormats.FileDrop)) Then
                ShowBalloon("Clipboard contains an image or file — nothing to convert.")
                Return
            End If
            If Not Clipboard.ContainsText() Then
                ShowBalloon("Clipboard is empty — nothing to convert.")
                Return
            End If
            Dim original As String = Clipboard.GetText(TextDataFormat.UnicodeText)
            If String.IsNullOrEmpty(original) Then
                ShowBalloon("Clipboard is empty — nothing to convert.")
                Return
            End If
            Dim plain As String = StripToPlainText(original)

            ' If the conversion changes nothing and no formatting (RTF or HTML) comes with the
            ' text, say so and leave the clipboard alone.
            Dim alreadyPlain As Boolean = NormalizeNewlines(original).Trim() = plain AndAlso
                Not (data.GetDataPresent(DataFormats.Rtf) OrElse data.GetDataPresent(DataFormats.Html))
            If alreadyPlain Then
                ShowBalloon("Clipboard text is already plain text.")
                Return
            End If
            ' Set as a plain string: under Mono, SetText also registers a serialized format that
            ' makes a later read of another program's text throw.
            Clipboard.SetDataObject(plain, True)

            ' Keep the stripped text on the clipboard for as long as the timer
            ' poller keeps seeing it unchanged there.
            _protectedHash = ComputeHash(plain)
            _clearTimer.Stop()
            _clipboardWasPopulated = False

            ShowBalloon("Clipboard converted to plain text.")
        Catch ex As Exception
            ShowBalloon("Could not access clipboard. Please try again.")
        End Try
    End Sub

    ''' <summary>
    ''' Strip text down to plain Windows-1252 characters: control characters other
    ''' than tab, LF and CR are dropped, and so is every character that has no
    ''' Windows-1252 form. Line endings become LF and the result is trimmed.
    ''' </summary>
    Friend Shared Function StripToPlainText(input As String) As String
        ' The empty replacement fallbacks make characters without a Windows-1252 form encode to
        ' zero bytes, so they vanish instead of turning into "?". For example, "é" is kept and "→"
        ' is dropped.
        Dim cp1252 As System.Text.Encoding = System.Text.Encoding.GetEncoding(1252,
                New System.Text.EncoderReplacementFallback(""),
                New System.Text.DecoderReplacementFallback(""))
        Dim sb As New System.Text.StringBuilder()
        ' Text is walked one Char at a time, so each half of a surrogate pair is tried alone.
        ' Neither half has a Windows-1252 form, so characters outside the Basic Multilingual Plane
        ' are dropped whole.
        For Each ch As Char In input
            If Not Char.IsControl(ch) OrElse ch = vbTab OrElse ch = ControlChars.Lf OrElse
                    ch = ControlChars.Cr Then
                ' Round-trip this character through Windows-1252: a character
                ' with no Windows-1252 form encodes to nothing and is dropped.
                Dim cText As String = ch
                Dim bytes() As Byte = New Byte(cp1252.GetMaxByteCount(cText.Length) - 1) {}
                Dim byteCount As Integer = cp1252.GetBytes(cText, 0, cText.Length, bytes, 0)
                If byteCount > 0 Then
                    sb.Append(cp1252.GetString(bytes, 0, byteCount))
                End If
            End If
        Next
        Return NormalizeNewlines(sb.ToString()).Trim()
    End Function

    ' Any line ending -- CRLF or a bare CR -- becomes plain LF, so texts that
    ' differ only in their line endings compare equal.
    Private Shared Function NormalizeNewlines([text] As String) As String
        ' CRLF must be replaced before a bare CR. In the other order "a\r\nb" would become
        ' "a\n\nb", adding a blank line.
        Return [text].Replace(ControlChars.CrLf, ControlChars.Lf).Replace(ControlChars.Cr, ControlChars.Lf)
    End Function

    ' Fingerprint of clipboard text, to tell whether the clipboard still holds the
    ' protected text.
    Friend Shared Function ComputeHash(text As String) As String
        ' SHA-256 of the UTF-8 bytes, Base64-encoded. Only equality of these strings is used, to
        ' tell whether the clipboard still holds the protected text.
        Using sha As Security.Cryptography.SHA256 = Security.Cryptography.SHA256.Create()
            Dim bytes() As Byte = System.Text.Encoding.UTF8.GetBytes(text)
            Return Convert.ToBase64String(sha.ComputeHash(bytes))
        End Using
    End Function

    Private Sub OnToggleHotkey(sender As Object, e As EventArgs)
        _settings.HotkeyEnabled = Not _settings.HotkeyEnabled

        If _settings.HotkeyEnabled Then
            RegisterStripHotkey()
        Else
            UnregisterStripHotkey()
        End If
        IniFile.Save(_settings)
        _trayIcon.ContextMenuStrip = BuildContextMenu()
    End Sub

    ''' <summary>
    ''' Turn the screen-off hotkey on or off, registering or unregistering it with
    ''' Windows on the same thread.
    ''' </summary>
    Private Sub OnToggleScreenHotkey(sender As Object, e As EventArgs)
        _settings.ScreenHotkeyEnabled = Not _settings.ScreenHotkeyEnabled
        If _settings.ScreenHotkeyEnabled Then
            RegisterScreenHotkey()
        Else
            UnregisterScreenHotkey()
        End If
        IniFile.Save(_settings)
        _trayIcon.ContextMenuStrip = BuildContextMenu()
    End Sub
    ''' <summary>
    ''' Turn the Bin hotkey on or off, registering or unregistering it with Windows
    ''' on the same thread.
    ''' </summary>
    Private Sub OnToggleBinHotkey(sender As Object, e As EventArgs)
        _settings.BinHotkeyEnabled = Not _settings.BinHotkeyEnabled
        If _settings.BinHotkeyEnabled Then
            RegisterBinHotkey()
        Else
            UnregisterBinHotkey()
        End If
        IniFile.Save(_settings)
        _trayIcon.ContextMenuStrip = BuildContextMenu()
    End Sub

    ' Pause or resume the scheduled Bin emptying.
    Private Sub OnToggleBinPause(sender As Object, e As EventArgs)
        _settings.BinIsEnabled = Not _settings.BinIsEnabled

        If _settings.BinIsEnabled Then
            ' When resuming, start a full period from now rather than emptying
            ' the bin at once.
            _settings.BinLastRunUtc = DateTime.UtcNow
            _binTimer.Start()
        Else
            _binTimer.Stop()            ' Turn off BinTimer
        End If

        IniFile.Save(_settings)
        _trayIcon.ContextMenuStrip = BuildContextMenu()   ' Rebuild the tray menu.
        UpdateTooltip()                                   ' Show which of the two timers is running in the tray icon tooltip.
    End Sub

    ' Pause or resume the clipboard cleaning.
    Private Sub OnTogglePause(sender As Object, e As EventArgs)
        _settings.IsEnabled = Not _settings.IsEnabled

        If _settings.IsEnabled Then
            _timer.Start()
        Else
            ' Pausing also stops any running countdown and drops tracking, so resuming starts from
            ' a fresh poll.
            _timer.Stop()
            _clearTimer.Stop()
            _clipboardWasPopulated = False
        End If
        IniFile.Save(_settings)
        UpdateTooltip()
        _trayIcon.ContextMenuStrip = BuildContextMenu()
    End Sub

    Private Sub OnClearNow(sender As Object, e As EventArgs)
        DoClear(False)
    End Sub

    Private Sub OnCheckForUpdates(sender As Object, e As EventArgs)
        StartUpdateCheck(True)
    End Sub

    ''' <summary>
    ''' The "update available" announcement text, used also by the self-test harness.
    ''' </summary>
    Friend Shared Function UpdateAvailableText(outcome As UpdateCheckOutcome) As String
        Dim t As String = $"A newer build of PC Sweeper is available (Build {outcome.ServerBuild}; you have Build {BuildInfo.Number})." &
                          Environment.NewLine & Environment.NewLine &
                          "Click OK to download it."
        ' When the numbered file couldn't be confirmed, the notice names both files so the user
        ' knows which one DownloadUrl will fetch.
        If Not outcome.NumberedFileFound Then
            t &= Environment.NewLine & Environment.NewLine &
                 $"({IO.Path.GetFileName(AppVersion.NumberedUrl("https://pcsweeper.example/files/software/pcsweeper.zip", outcome.ServerBuild))} could not be confirmed on " &
                 $"the server, so {IO.Path.GetFileName("https://pcsweeper.example/files/software/pcsweeper.zip")} will be downloaded instead.)"
        End If
        Return t
    End Function

    Private Sub ShowUpdateResult(outcome As UpdateCheckOutcome, fromMenu As Boolean)
        ' A failed check does not update LastUpdateCheckUtc, so the automatic interval keeps
        ' counting from the last success.
        If outcome.Failed Then
            ' A failing automatic check stays quiet; only a manual check reports
            ' the failure.
            If Not fromMenu Then Exit Sub
            ErrorDialog.Display("Check for Updates",
                "Could not check for updates." & Environment.NewLine & Environment.NewLine &
                "Error code:  " & outcome.ErrorCode & Environment.NewLine & outcome.ErrorText,
                outcome.Detail, False)
            Exit Sub
        End If

        _startupCheckPending = False
        ' A successful check -- whether from the clock or a manual click -- restarts
        ' the interval the automatic checks count from.
        _settings.LastUpdateCheckUtc = DateTime.UtcNow
        IniFile.Save(_settings)

        ' The server's build is compared against this build's number, which both messages show.
        If outcome.ServerBuild > BuildInfo.Number Then
            If MessageBox.Show(UpdateAvailableText(outcome), "Update Available",
                                   MessageBoxButtons.OKCancel, MessageBoxIcon.Information,
                                   MessageBoxDefaultButton.Button1) = DialogResult.OK Then
                Links.Open(outcome.DownloadUrl)
            End If
        ElseIf fromMenu Then
            MessageBox.Show(
                "PC Sweeper is up to date." &
                Environment.NewLine & Environment.NewLine &
                $"You have Build {BuildInfo.Number}. The download posted on pcsweeper.example is Build {outcome.ServerBuild}.",
                "Check for Updates", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    Private Sub OnDonate(sender As Object, e As EventArgs)
        Links.Open("https://www.paypal.com/ncp/payment/YOUR_PAYMENT_ID")
    End Sub

    Private Sub OnFeedback(sender As Object, e As EventArgs)
        Links.Open("mailto:author@pcsweeper.example?subject=PC%20Sweeper%20feedback")
    End Sub

    Private Sub OnSupport(sender As Object, e As EventArgs)
        Links.Open("mailto:author@pcsweeper.example?subject=PC%20Sweeper%20support%20request")
    End Sub
    Private Sub OnExit(sender As Object, e As EventArgs)
        If MessageBox.Show("Are you sure you want to exit PC Sweeper?", "PC Sweeper",
                           MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then
            Shutdown()
        End If
    End Sub

    Private Sub Shutdown()
        _timer.Stop()
        _clearTimer.Stop()
        _binTimer.Stop()
        _updateTimer?.Stop()
        If _binDeferTimer IsNot Nothing Then
            _binDeferTimer.Stop()
            _binDeferTimer.Dispose()
        End If
        _screenTimer?.Stop()
        _screenStepTimer?.Stop()
        UnregisterStripHotkey()
        UnregisterBinHotkey()
        UnregisterScreenHotkey()
        ' The icon is hidden before Dispose so it doesn't linger in the tray. Hotkeys are
        ' unregistered before Application.Exit tears down the message window.
        _trayIcon.Visible = False
        _trayIcon.Dispose()
        Application.Exit()
    End Sub

End Class
