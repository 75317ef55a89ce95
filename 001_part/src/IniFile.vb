''' <summary>
''' Persists an AppSettings object as a flat key=value text file beside the executable and rebuilds
''' one from that file. Save writes a single [Settings] header and then one line per property. Load
''' starts from a fresh AppSettings and overwrites only the keys it recognises, so missing, unknown
''' or malformed lines leave the defaults in place. Integers are clamped to fixed ranges by ReadInt,
''' booleans go through ReadBool, and timestamps share one invariant-culture pattern between
''' WriteUtc and ReadUtc so that a saved value reads back. Both directions swallow every exception.
''' </summary>
Friend Module IniFile

    ''' <summary>
    ''' T and Z are not custom format specifiers, so both are written and expected as literal
    ''' characters. No time zone offset is ever emitted or parsed.
    ''' </summary>
    Private Const UtcFormat As String = "yyyy-MM-ddTHH:mm:ssZ"

    ''' <summary>
    ''' The settings file always lives in the application's base directory, so that folder must be
    ''' writable for Save to persist anything.
    ''' </summary>
    Private ReadOnly IniPath As String = System.IO.Path.Combine(AppContext.BaseDirectory, "PCSweeper.ini")

    Public Sub Save(s As AppSettings)
        Try
            ' Each key written here must match a Case string in Load exactly, or the value is
            ' saved but never read back. Booleans interpolate as True or False, which ReadBool
            ' accepts.
            Dim lines() As String = {
                "[Settings]",
                $"IntervalSeconds={s.IntervalSeconds}",
                $"ClearDelaySeconds={s.ClearDelaySeconds}",
                $"ConfirmBeforeClear={s.ConfirmBeforeClear}",
                $"ShowCountdown={s.ShowCountdown}",
                $"CountdownSeconds={s.CountdownSeconds}",
                $"ShowNotification={s.ShowNotification}",
                $"ShowSplashOnStartup={s.ShowSplashOnStartup}",
                $"RunAtStartup={s.RunAtStartup}",
                $"IsEnabled={s.IsEnabled}",
                $"HotkeyEnabled={s.HotkeyEnabled}",
                $"HotkeyCombo={s.HotkeyCombo}",
                $"BinIsEnabled={s.BinIsEnabled}",
                $"BinIntervalValue={s.BinIntervalValue}",
                $"BinIntervalUnit={s.BinIntervalUnit}",
                $"BinConfirmBeforeEmpty={s.BinConfirmBeforeEmpty}",
                $"BinShowCountdown={s.BinShowCountdown}",
                $"BinCountdownSeconds={s.BinCountdownSeconds}",
                $"BinHotkeyEnabled={s.BinHotkeyEnabled}",
                $"BinHotkeyCombo={s.BinHotkeyCombo}",
                $"ThemeMode={s.ThemeMode}",
                $"UpdateCheckMode={s.UpdateCheckMode}",
                $"LastUpdateCheckUtc={WriteUtc(s.LastUpdateCheckUtc)}",
                $"BinLastRunUtc={WriteUtc(s.BinLastRunUtc)}",
                $"ClearHistory={s.ClearHistory}",
                $"KeepPinnedItems={s.KeepPinnedItems}",
                $"PinnedWarningDismissed={s.PinnedWarningDismissed}",
                $"CountdownBeep={s.CountdownBeep}",
                $"BinCountdownBeep={s.BinCountdownBeep}",
                $"ScreenOffEnabled={s.ScreenOffEnabled}",
                $"ScreenOffMinutes={s.ScreenOffMinutes}",
                $"ScreenOffLock={s.ScreenOffLock}",
                $"ScreenHotkeyEnabled={s.ScreenHotkeyEnabled}",
                $"ScreenHotkeyCombo={s.ScreenHotkeyCombo}"
            }
            ' This replaces the whole file on each call. If the write fails, the empty Catch drops
            ' the error, so the caller gets no signal and the old file may remain.
            System.IO.File.WriteAllLines(IniPath, lines)
        Catch
        End Try
    End Sub

    Public Function Load() As AppSettings
        Dim s As New AppSettings()
        Try
            ' If there is no file yet, for example on first run, every setting keeps its
            ' AppSettings default.
            If Not System.IO.File.Exists(IniPath) Then Return s
            For Each line In System.IO.File.ReadAllLines(IniPath)
                ' The limit of 2 keeps any later equals signs inside the value. The [Settings]
                ' header and blank lines split into one part and are skipped, and the section name
                ' itself is never checked.
                Dim parts = line.Split(New Char() {"="c}, 2)
                If parts.Length <> 2 Then Continue For
                Dim value = parts(1).Trim()
                ' If a key appears twice, the later line wins because each match simply reassigns
                ' the property.
                Select Case parts(0).Trim()
                    Case "IntervalSeconds"
                        ' As an example, IntervalSeconds=0 loads as 1, and IntervalSeconds=abc
                        ' keeps the default.
                        s.IntervalSeconds = ReadInt(value, 1, 3600, s.IntervalSeconds)
                    Case "ClearDelaySeconds"
                        s.ClearDelaySeconds = ReadInt(value, 1, 3600, s.ClearDelaySeconds)
                    Case "ConfirmBeforeClear"
                        s.ConfirmBeforeClear = ReadBool(value, s.ConfirmBeforeClear)
                    Case "ShowCountdown"
                        s.ShowCountdown = ReadBool(value, s.ShowCountdown)
                    Case "CountdownSeconds"
                        s.CountdownSeconds = ReadInt(value, 3, 9, s.CountdownSeconds)
                    Case "ShowNotification"
                        s.ShowNotification = ReadBool(value, s.ShowNotification)
                    Case "ShowSplashOnStartup"
                        s.ShowSplashOnStartup = ReadBool(value, s.ShowSplashOnStartup)
                    Case "RunAtStartup"
                        s.RunAtStartup = ReadBool(value, s.RunAtStartup)
                    Case "IsEnabled"
                        s.IsEnabled = ReadBool(value, s.IsEnabled)
                    Case "HotkeyEnabled"
                        s.HotkeyEnabled = ReadBool(value, s.HotkeyEnabled)
                    Case "HotkeyCombo"
                        s.HotkeyCombo = ReadInt(value, 0, 4, s.HotkeyCombo)
                    Case "BinIsEnabled"
                        s.BinIsEnabled = ReadBool(value, s.BinIsEnabled)
                    Case "BinIntervalValue"
                        s.BinIntervalValue = ReadInt(value, 1, 999, s.BinIntervalValue)
                    Case "BinIntervalUnit"
                        s.BinIntervalUnit = ReadInt(value, 0, 3, s.BinIntervalUnit)
                    Case "BinConfirmBeforeEmpty"
                        s.BinConfirmBeforeEmpty = ReadBool(value, s.BinConfirmBeforeEmpty)
                    Case "BinShowCountdown"
                        s.BinShowCountdown = ReadBool(value, s.BinShowCountdown)
                    Case "BinCountdownSeconds"
                        s.BinCountdownSeconds = ReadInt(value, 3, 9, s.BinCountdownSeconds)
                    Case "BinHotkeyEnabled"
                        s.BinHotkeyEnabled = ReadBool(value, s.BinHotkeyEnabled)
                    Case "BinHotkeyCombo"
                        s.BinHotkeyCombo = ReadInt(value, 0, 4, s.BinHotkeyCombo)
                    Case "ThemeMode"
                        s.ThemeMode = ReadInt(value, 0, 3, s.ThemeMode)
                    Case "UpdateCheckMode"
                        s.UpdateCheckMode = ReadInt(value, 0, 4, s.UpdateCheckMode)
                    Case "LastUpdateCheckUtc"
                        s.LastUpdateCheckUtc = ReadUtc(value, s.LastUpdateCheckUtc)
                    Case "BinLastRunUtc"
                        s.BinLastRunUtc = ReadUtc(value, s.BinLastRunUtc)
                    Case "ClearHistory"
                        s.ClearHistory = ReadBool(value, s.ClearHistory)
                    Case "KeepPinnedItems"
                        s.KeepPinnedItems = ReadBool(value, s.KeepPinnedItems)
                    Case "PinnedWarningDismissed"
                        s.PinnedWarningDismissed = ReadBool(value, s.PinnedWarningDismissed)
                    Case "CountdownBeep"
                        s.CountdownBeep = ReadBool(value, s.CountdownBeep)
                    Case "BinCountdownBeep"
                        s.BinCountdownBeep = ReadBool(value, s.BinCountdownBeep)
                    Case "ScreenOffEnabled"
                        s.ScreenOffEnabled = ReadBool(value, s.ScreenOffEnabled)
                    Case "ScreenOffMinutes"
                        ' The value is clamped first and then snapped. For example, 500 becomes
                        ' 300 before NearestScreenOffChoice is applied.
                        s.ScreenOffMinutes = AppSettings.NearestScreenOffChoice(ReadInt(value, 1, 300, s.ScreenOffMinutes))
                    Case "ScreenOffLock"
                        s.ScreenOffLock = ReadBool(value, s.ScreenOffLock)
                    Case "ScreenHotkeyEnabled"
                        s.ScreenHotkeyEnabled = ReadBool(value, s.ScreenHotkeyEnabled)
                    Case "ScreenHotkeyCombo"
                        s.ScreenHotkeyCombo = ReadInt(value, 0, 4, s.ScreenHotkeyCombo)
                End Select
            Next
        Catch
        End Try
        ' If an exception occurs partway through the file, the keys read before it are kept and
        ' the rest stay at their defaults.
        Return s
    End Function

    ''' <summary>
    ''' The upper bound is applied first, then the lower bound. With a range of 3 to 9, the text 12
    ''' gives 9, -5 gives 3, and 1.5 fails to parse and returns current.
    ''' </summary>
    Private Function ReadInt(text As String, min As Integer, max As Integer, current As Integer) As Integer
        Dim v As Integer
        If Not Integer.TryParse(text, v) Then Return current
        Return Math.Max(min, Math.Min(max, v))
    End Function

    Private Function ReadBool(text As String, current As Boolean) As Boolean
        Dim v As Boolean
        ' Boolean.TryParse accepts True or False in any letter case, but not 1, 0 or yes, so those
        ' keep the current value.
        If Not Boolean.TryParse(text, v) Then Return current
        Return v
    End Function

    Private Function ReadUtc(text As String, current As DateTime) As DateTime
        Dim d As DateTime
        ' Only the exact pattern is accepted, so a value without seconds or with an offset returns
        ' current. The two styles make a parsed value come back as UTC.
        If Not DateTime.TryParseExact(text, UtcFormat,
                System.Globalization.CultureInfo.InvariantCulture,
                System.Globalization.DateTimeStyles.AdjustToUniversal Or System.Globalization.DateTimeStyles.AssumeUniversal, d) Then
            Return current
        End If
        Return d
    End Function

    Private Function WriteUtc(d As DateTime) As String
        ' The DateTime is formatted as-is with no conversion, and the pattern has no fractional
        ' part, so a round trip through the file drops sub-second precision.
        Return d.ToString(UtcFormat, System.Globalization.CultureInfo.InvariantCulture)
    End Function

End Module
