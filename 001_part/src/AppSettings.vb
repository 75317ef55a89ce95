Option Strict On

Imports System.Drawing.Drawing2D

''' <summary>Shared drawing helper: adds a rounded-rectangle outline to a path.</summary>
Module GraphicsPathExtensions
    ''' <summary>
    ''' Arcs go clockwise from the top-left corner. The path joins each arc's end to the next arc's
    ''' start with a straight edge, so reordering the calls would cross the outline.
    ''' </summary>
    Public Sub AddRoundedRectangle(path As GraphicsPath, rect As Rectangle, radius As Integer)
        ' Each corner arc sits in a d-by-d box, so a radius of 8 gives 16×16 corner boxes.
        Dim d = radius * 2
        path.AddArc(rect.Left, rect.Top, d, d, 180, 90) ' top-left
        path.AddArc(rect.Right - d, rect.Top, d, d, 270, 90) ' top-right
        path.AddArc(rect.Right - d, rect.Bottom - d, d, d, 0, 90) ' bottom-right
        path.AddArc(rect.Left, rect.Bottom - d, d, d, 90, 90) ' bottom-left
        ' Closes the figure, which draws the left edge from the bottom-left arc back to the
        ' top-left one.
        path.CloseFigure()
    End Sub
End Module

Friend Class AppSettings
    Property IntervalSeconds As Integer = 30
    Property ClearDelaySeconds As Integer = 60
    Property ConfirmBeforeClear As Boolean = False
    Property ShowCountdown As Boolean = False
    Property CountdownSeconds As Integer = 5
    Property ShowNotification As Boolean = True
    Property ShowSplashOnStartup As Boolean = True
    Property RunAtStartup As Boolean = False
    Property IsEnabled As Boolean = True
    Property HotkeyEnabled As Boolean = True
    Property HotkeyCombo As Integer = 0
    Property ClearHistory As Boolean = True
    Property KeepPinnedItems As Boolean = True
    Property PinnedWarningDismissed As Boolean = False
    Property CountdownBeep As Boolean = True
    Property BinCountdownBeep As Boolean = True

    ' Screen-off — a separate, opt-in timer that blanks the displays after the PC has
    ' stayed idle for the chosen span.
    Property ScreenOffEnabled As Boolean = False
    Property ScreenOffMinutes As Integer = 60
    Property ScreenOffLock As Boolean = True
    Property ScreenHotkeyEnabled As Boolean = True
    Property ScreenHotkeyCombo As Integer = 0

    ' Allowed screen-off durations, in minutes (1 min → 5 hr).
    Public Shared ReadOnly ScreenOffChoices As Integer() =
        {1, 2, 3, 5, 10, 15, 20, 25, 30, 45, 60, 90, 120, 180, 240, 300}

    ''' <summary>
    ''' The cases for 60 and 90 must stay ahead of "Is &gt; 60". Other values above 60 use whole
    ''' hours from integer division, e.g. 120 → "2 hours", 300 → "5 hours".
    ''' </summary>
    Shared Function ScreenOffLabel(minutes As Integer) As String
        Select Case minutes
            Case 1 : Return "1 minute"
            Case 60 : Return "1 hour"
            Case 90 : Return "90 minutes"
            Case Is > 60 : Return $"{minutes \ 60} hours"
            Case Else : Return $"{minutes} minutes"
        End Select
    End Function

    ''' <summary>Snaps <paramref name="minutes"/> to the nearest value in <see cref="ScreenOffChoices"/>.</summary>
    Shared Function NearestScreenOffChoice(minutes As Integer) As Integer
        ' Only a strictly smaller distance replaces the best value, so ties keep the earlier,
        ' smaller choice: 4 snaps to 3. Anything below 1 gives 1, and anything above 300 gives
        ' 300.
        Dim best = ScreenOffChoices(0)
        For Each c In ScreenOffChoices
            If Math.Abs(c - minutes) < Math.Abs(best - minutes) Then best = c
        Next
        Return best
    End Function

    ''' <summary>Shared "is the screen-off timer due?" check. Not already-done, not suspended
    ''' mid-interaction, and the idle span has reached the chosen <see cref="ScreenOffMinutes"/>.</summary>
    Function ScreenOffDue(idleMs As Long, notificationState As Integer, alreadyDone As Boolean) As Boolean
        If Not ScreenOffEnabled OrElse alreadyDone Then Return False
        ' The Long literal keeps the product in Long, e.g. 60 minutes → 3,600,000 ms.
        If idleMs < ScreenOffMinutes * 60000L Then Return False
        ' States 2, 3 and 4 block the timer; every other value, including 0, lets it fire.
        If notificationState = 2 OrElse notificationState = 3 OrElse notificationState = 4 Then
            Return False
        End If
        Return True
    End Function

    Property BinIsEnabled As Boolean = True
    Property BinIntervalValue As Integer = 1
    ''' <summary>
    ''' 0=minutes, 1=hours, 2=days, 3=weeks. The defaults of 1 and 2 mean once a day.
    ''' </summary>
    Property BinIntervalUnit As Integer = 2
    Property BinConfirmBeforeEmpty As Boolean = True
    Property BinShowCountdown As Boolean = False
    Property BinCountdownSeconds As Integer = 5
    Property BinHotkeyEnabled As Boolean = True
    Property BinHotkeyCombo As Integer = 0
    Property ThemeMode As Integer = 0 ' 0=Auto 1=Light 2=Gray 3=Dark
    ''' <summary>When to check for an updated release: 0=At Startup, 1=Daily, 2=Weekly,
    ''' 3=Monthly, 4=Never. Default At Startup.</summary>
    Property UpdateCheckMode As Integer = 0
    ''' <summary>UTC time of the last completed update check. Default
    ''' (01/01/0001 00:00) means "never checked" — trivially due on the first run.</summary>
    Property LastUpdateCheckUtc As DateTime = Date.MinValue
    Property BinLastRunUtc As DateTime = Date.MinValue

    ''' <summary>Shared "is the recycle bin due?" check. Not due if already emptied within the interval.</summary>
    Function BinDue(nowUtc As DateTime) As Boolean
        ' With BinLastRunUtc at Date.MinValue the elapsed span is huge, so the first check is
        ' always due.
        Return (nowUtc - BinLastRunUtc).TotalMilliseconds >= BinIntervalMs()
    End Function

    ''' <summary>Shared "is the update check due?" check. At Startup uses
    ''' <paramref name="startupCheckPending"/>, tracked at the call site;
    ''' Daily/Weekly/Monthly compare against <see cref="LastUpdateCheckUtc"/> with a small clock
    ''' guard so a clock change can't silently defer the check forever; Never can't fire.</summary>
    Function UpdateCheckDue(nowUtc As DateTime, startupCheckPending As Boolean) As Boolean
        Dim days As Integer
        Select Case UpdateCheckMode
            Case 0 : Return startupCheckPending
            Case 1 : days = 1
            Case 2 : days = 7
            Case 3 : days = 30
            Case Else : Return False
        End Select
        If LastUpdateCheckUtc > nowUtc Then Return True ' clock went backwards — don't wedge the check
        ' Monthly is a fixed 30 days, not a calendar month.
        Return (nowUtc - LastUpdateCheckUtc) >= TimeSpan.FromDays(days)
    End Function

    Function BinIntervalMs() As Long
        Dim unitMs As Long
        Select Case BinIntervalUnit
            Case 0 : unitMs = 60000 ' minutes
            Case 1 : unitMs = 3600000 ' hours
            Case 2 : unitMs = 86400000 ' days
            Case 3 : unitMs = 604800000 ' weeks
            ' Unknown units count as days, matching the fallback in BinIntervalDisplay.
            Case Else : unitMs = 86400000
        End Select
        ' unitMs is Long, so the product stays in Long: 52 weeks is about 31,449,600,000 ms, well
        ' past Integer range.
        Return BinIntervalValue * unitMs
    End Function

    ''' <summary>
    ''' Indexed by UpdateCheckMode, so the order must match the cases in UpdateCheckDue.
    ''' </summary>
    Public Shared ReadOnly UpdateCheckModeNames As String() =
        {"At Startup", "Daily", "Weekly", "Monthly", "Never"}

    Function BinIntervalDisplay() As String
        Dim unitName As String
        Select Case BinIntervalUnit
            Case 0 : unitName = If(BinIntervalValue = 1, "minute", "minutes")
            Case 1 : unitName = If(BinIntervalValue = 1, "hour", "hours")
            Case 2 : unitName = If(BinIntervalValue = 1, "day", "days")
            Case 3 : unitName = If(BinIntervalValue = 1, "week", "weeks")
            Case Else : unitName = "days"
        End Select
        Return $"{BinIntervalValue} {unitName}"
    End Function

    Function IntervalMs() As Integer
        Return IntervalSeconds * 1000
    End Function

    Function ClearDelayMs() As Integer
        Return ClearDelaySeconds * 1000
    End Function

    ''' <summary>
    ''' Examples: 1 → "1 second", 0 → "0 seconds", 120 → "2 minutes", 90 → "1 min 30 sec".
    ''' </summary>
    Shared Function SecondsDisplay(secs As Integer) As String
        If secs < 60 Then
            Return $"{secs} second{If(secs = 1, "", "s")}"
        ElseIf secs Mod 60 = 0 Then
            Dim m = secs \ 60
            Return $"{m} minute{If(m = 1, "", "s")}"
        Else
            Dim m = secs \ 60
            Dim s = secs Mod 60
            Return $"{m} min {s} sec"
        End If
    End Function

    Function IntervalDisplay() As String
        Return SecondsDisplay(IntervalSeconds)
    End Function
End Class
