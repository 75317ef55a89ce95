' Maps the app's theme setting to an effective light, gray or dark theme and builds colour
' palettes for the splash, dialog and popup windows from it. ResolveTheme uses modes 1 to 3
' directly and falls back to the current user's Windows app theme for any other value.
' SplashPalette and PopupPalette take the raw mode and resolve it themselves, while DialogPalette
' expects an already resolved theme. The splash border and popup accent come from the Windows
' colourization colour, with a fixed fallback colour when that can't be used.
Imports Microsoft.Win32

Friend Module WindowsTheme
    Enum EffectiveTheme
        Light
        Gray
        Dark
    End Enum

    ''' <summary>
    ''' Any mode other than 1, 2 or 3, including 0 (Auto) and out-of-range values, follows the
    ''' Windows setting. That means the registry is read again on each call.
    ''' </summary>
    Function ResolveTheme(themeMode As Integer) As EffectiveTheme
        Select Case themeMode
            Case 1 : Return EffectiveTheme.Light
            Case 2 : Return EffectiveTheme.Gray
            Case 3 : Return EffectiveTheme.Dark
            Case Else : Return If(IsDarkMode(), EffectiveTheme.Dark, EffectiveTheme.Light)
        End Select
    End Function

    ''' <summary>
    ''' Returns True only when AppsUseLightTheme exists and equals 0. A missing key or value, or any
    ''' exception while opening, reading or converting, leads to False, so Auto then resolves to
    ''' Light.
    ''' </summary>
    Function IsDarkMode() As Boolean
        Try
            Dim key = Registry.CurrentUser.OpenSubKey(
                "Software\Microsoft\Windows\CurrentVersion\Themes\Personalize")
            If key IsNot Nothing Then
                Dim val = key.GetValue("AppsUseLightTheme")
                key.Close()
                If val IsNot Nothing Then Return CInt(val) = 0
            End If
        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns the colourization colour made fully opaque. It returns the fixed fallback when the
    ''' key or value is missing, when reading throws, or when the colour's luminance falls outside
    ''' the open range 20 to 235.
    ''' </summary>
    Function GetAccentColor() As Color
        Try
            Dim key = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\DWM")
            If key IsNot Nothing Then
                Dim val = key.GetValue("ColorizationColor")
                key.Close()
                If val IsNot Nothing Then
                    ' The value is read as ARGB. The alpha byte is dropped and the result is made
                    ' fully opaque. A DWORD comes back as Int32, negative from an alpha of &H80 up,
                    ' so it is taken as its 32 bits.
                    Dim c = CUInt(Convert.ToInt64(val) And &HFFFFFFFFL)
                    Dim r = CInt((c >> 16) And &HFFUI)
                    Dim g = CInt((c >> 8) And &HFFUI)
                    Dim b = CInt(c And &HFFUI)
                    ' Weighted luminance on a 0 to 255 scale. For example, r = g = b = 10 gives
                    ' 10, which is below 20, so the fallback is returned. Pure white gives 255,
                    ' which is above 235, so it is rejected as well.
                    Dim lum = 0.299 * r + 0.587 * g + 0.114 * b
                    If lum > 20 AndAlso lum < 235 Then Return Color.FromArgb(255, r, g, b)
                End If
            End If
        Catch
        End Try
        Return Color.FromArgb(90, 100, 185)
    End Function
End Module

''' <summary>
''' Text and background colours for the splash window. The fields are public so that ForTheme can
''' fill a default instance directly.
''' </summary>
Structure SplashPalette
    Public BackColor As Color
    Public TitleColor As Color
    Public TaglineColor As Color
    Public BodyColor As Color
    Public LinkColor As Color
    Public ActiveLinkColor As Color
    Public HintColor As Color
    Public BorderColor As Color

    ''' <summary>
    ''' Only the text and background colours depend on the theme. BorderColor is set after the
    ''' Select, so every theme gets the same accent.
    ''' </summary>
    Shared Function ForTheme(themeMode As Integer) As SplashPalette
        Dim p As New SplashPalette()
        Select Case WindowsTheme.ResolveTheme(themeMode)
            Case WindowsTheme.EffectiveTheme.Dark
                p.BackColor = Color.FromArgb(24, 24, 38)
                p.TitleColor = Color.White
                p.TaglineColor = Color.FromArgb(180, 180, 215)
                p.BodyColor = Color.FromArgb(200, 200, 225)
                p.LinkColor = Color.FromArgb(110, 170, 255)
                p.ActiveLinkColor = Color.White
                p.HintColor = Color.FromArgb(112, 112, 142)
            Case WindowsTheme.EffectiveTheme.Gray
                p.BackColor = Color.FromArgb(90, 90, 98)
                p.TitleColor = Color.White
                p.TaglineColor = Color.FromArgb(225, 225, 232)
                p.BodyColor = Color.FromArgb(215, 215, 222)
                p.LinkColor = Color.FromArgb(150, 195, 255)
                p.ActiveLinkColor = Color.White
                p.HintColor = Color.FromArgb(190, 190, 198)
            Case Else
                p.BackColor = Color.FromArgb(245, 245, 252)
                p.TitleColor = Color.FromArgb(24, 24, 60)
                p.TaglineColor = Color.FromArgb(60, 60, 110)
                p.BodyColor = Color.FromArgb(50, 50, 80)
                p.LinkColor = Color.FromArgb(0, 90, 200)
                p.ActiveLinkColor = Color.FromArgb(0, 50, 150)
                p.HintColor = Color.FromArgb(124, 124, 144)
        End Select
        p.BorderColor = WindowsTheme.GetAccentColor()
        Return p
    End Function
End Structure

''' <summary>
''' Colours for settings dialogs and their input controls.
''' </summary>
Structure DialogPalette
    Public FormBack As Color
    Public LabelFore As Color
    Public HintFore As Color
    Public PreviewFore As Color
    Public SepFore As Color
    Public ControlBack As Color
    Public ControlFore As Color

    ''' <summary>
    ''' The caller decides how Auto is resolved before calling. Any value other than Dark or Gray
    ''' gets the light colours.
    ''' </summary>
    Shared Function ForTheme(theme As WindowsTheme.EffectiveTheme) As DialogPalette
        Dim p As New DialogPalette()
        Select Case theme
            Case WindowsTheme.EffectiveTheme.Dark
                p.FormBack = Color.FromArgb(30, 30, 46)
                p.LabelFore = Color.FromArgb(210, 210, 225)
                p.HintFore = Color.FromArgb(130, 130, 155)
                p.PreviewFore = Color.FromArgb(110, 160, 255)
                p.SepFore = Color.FromArgb(60, 60, 85)
                p.ControlBack = Color.FromArgb(42, 42, 60)
                p.ControlFore = Color.FromArgb(210, 210, 225)
            Case WindowsTheme.EffectiveTheme.Gray
                p.FormBack = Color.FromArgb(90, 90, 98)
                p.LabelFore = Color.FromArgb(230, 230, 235)
                p.HintFore = Color.FromArgb(190, 190, 198)
                p.PreviewFore = Color.FromArgb(170, 205, 255)
                p.SepFore = Color.FromArgb(120, 120, 128)
                p.ControlBack = Color.FromArgb(105, 105, 113)
                p.ControlFore = Color.FromArgb(230, 230, 235)
            Case Else
                p.FormBack = Color.FromArgb(245, 245, 250)
                p.LabelFore = Color.FromArgb(30, 30, 50)
                p.HintFore = Color.Gray
                p.PreviewFore = Color.FromArgb(40, 70, 160)
                p.SepFore = Color.FromArgb(200, 200, 215)
                p.ControlBack = Color.White
                p.ControlFore = Color.FromArgb(30, 30, 50)
        End Select
        Return p
    End Function
End Structure

''' <summary>
''' Colours for popup windows, plus an accent that is not tied to the theme.
''' </summary>
Structure PopupPalette
    Public Back As Color
    Public Fore As Color
    Public ButtonBack As Color
    Public Accent As Color

    Shared Function ForTheme(themeMode As Integer) As PopupPalette
        Dim p As New PopupPalette()
        Select Case WindowsTheme.ResolveTheme(themeMode)
            Case WindowsTheme.EffectiveTheme.Dark
                p.Back = Color.FromArgb(30, 30, 46)
                p.Fore = Color.FromArgb(220, 220, 235)
                p.ButtonBack = Color.FromArgb(50, 50, 70)
            Case WindowsTheme.EffectiveTheme.Gray
                p.Back = Color.FromArgb(90, 90, 98)
                p.Fore = Color.FromArgb(230, 230, 235)
                p.ButtonBack = Color.FromArgb(75, 75, 83)
            Case Else
                p.Back = Color.FromArgb(245, 245, 252)
                p.Fore = Color.FromArgb(30, 30, 60)
                p.ButtonBack = Color.FromArgb(220, 220, 235)
        End Select
        ' Accent is read from the system colour for every theme, the same way as the splash
        ' border.
        p.Accent = WindowsTheme.GetAccentColor()
        Return p
    End Function
End Structure
