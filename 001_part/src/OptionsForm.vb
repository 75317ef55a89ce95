' Builds and runs a two-column settings dialog: clipboard clearing on the left, and Recycle Bin
' emptying and screen-off on the right, with theme, update and startup choices and the buttons
' spanning both columns below. The constructor creates every control with BuildUI and fills them
' from the current AppSettings with LoadValues, while _isLoading stops change handlers from
' treating that as user input. Edits stay in the controls until Apply, when OnApply builds a fresh
' AppSettings, raises SettingsChanged with it and keeps it as the new baseline. Picking a theme
' rebuilds the whole form in that palette and reloads values from that baseline. F1 and the Help
' button raise OptionsHelpRequested, and the screen button raises ScreenOffRequested; the work is
' left to whoever listens.
Partial Friend Class OptionsForm

    ''' <summary>
    ''' Last applied settings. LoadValues reads from it, including after a theme rebuild, and
    ''' OnApply replaces it.
    ''' </summary>
    Private _settings As AppSettings
    ''' <summary>
    ''' Theme shown in this dialog, as a theme combo index (0 System, 1 Light, 2 Lark, 3 Dark). It
    ''' follows the combo at once, while _settings.ThemeMode changes only on Apply.
    ''' </summary>
    Private _previewThemeMode As Integer
    ''' <summary>
    ''' True while controls are built or filled from code, so OnThemeChanged and OnKeepPinnedChanged
    ''' ignore the change events that causes.
    ''' </summary>
    Private _isLoading As Boolean = False
    ''' <summary>
    ''' Set only while OnKeepPinnedChanged re-ticks the box after a declined warning, so that
    ''' programmatic change is not taken as the user's.
    ''' </summary>
    Private _revertingPinned As Boolean = False
    ''' <summary>
    ''' Colours for the current _previewThemeMode. Every Add helper reads it, so it must be set
    ''' before any control is created.
    ''' </summary>
    Private _pal As DialogPalette
    ''' <summary>
    ''' Row pitch in pixels for checks, radios and headings, and the step most layout cursors
    ''' advance by.
    ''' </summary>
    Private Const RowH As Integer = 28

    ''' <summary>
    ''' Raised by Apply with a newly built settings object; listeners see it before _settings is
    ''' replaced.
    ''' </summary>
    Public Event SettingsChanged(s As AppSettings)
    Public Event OptionsHelpRequested()
    Public Event ScreenOffRequested()

    Public Sub New(current As AppSettings)
        _settings         = current
        ' The dialog starts in the saved theme; the theme combo may move it away before Apply.
        _previewThemeMode = current.ThemeMode
        ' Set before building so the change events raised while LoadValues fills the controls are
        ' not treated as user edits.
        _isLoading        = True
        BuildUI()
        LoadValues()
        _isLoading = False
        KeyPreview = True   ' so the form sees F1 before its controls
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        ' F1 is consumed here and becomes a help request; every other key goes on to the base
        ' handling.
        If e.KeyCode = Keys.F1 Then
            e.Handled = True
            RaiseEvent OptionsHelpRequested()

        Else
            MyBase.OnKeyDown(e)
        End If
    End Sub

    ' Every hover card in the form shares one owner-drawn ToolTip, so a
    ' card's padding, wrap and palette colours live in this routine rather
    ' than in each line's text. BuildUI replaces the instance on a theme change.
    Private Sub NewTips()
        ' A theme rebuild calls this again, so the previous ToolTip is disposed before its
        ' replacement takes over the field.
        _tips?.Dispose()
        _tips = New ToolTip With {
            .OwnerDraw    = True,
            .InitialDelay = 600,     ' standard hover delay
            .ReshowDelay  = 150,
            .AutoPopDelay = 20000,   ' readable at your own pace
            .ShowAlways   = True     ' show on inactive windows too
        }
        ' With OwnerDraw the card is sized here: the text is measured wrapped at TipMaxWidth, then
        ' padding is added on each side. Text measuring 300 by 45 gives a 316 by 57 card.
        AddHandler _tips.Popup, Sub(s, e)
                                    ' Size each tip to its own text so long
                                    ' lines wrap.
                                    Dim sz = TextRenderer.MeasureText(
                                        _tips.GetToolTip(e.AssociatedControl),
                                        TipFont, New Size(TipMaxWidth, Integer.MaxValue),
                                        TipFlags)
                                    e.ToolTipSize = New Size(
                                        sz.Width + TipPadX * 2, sz.Height + TipPadY * 2)
                                End Sub
        ' The Draw handler captures this local copy of the palette, so a tip keeps the colours of
        ' the build that created it.
        Dim pal = _pal
        AddHandler _tips.Draw, Sub(s, e)
                                   Using b As New SolidBrush(pal.FormBack)    ' opaque repaint
                                       e.Graphics.FillRectangle(b, e.Bounds)
                                   End Using
                                   Using pen As New Pen(pal.HintFore)         ' border
                                       e.Graphics.DrawRectangle(pen, 0, 0,
                                           e.Bounds.Width - 1, e.Bounds.Height - 1)
                                   End Using
                                   ' Text is drawn inside the same padding Popup added, with the
                                   ' same font and flags, so it wraps at the width it was measured
                                   ' at.
                                   Dim bounds As New Rectangle(TipPadX, TipPadY,
                                       e.Bounds.Width - TipPadX * 2,
                                       e.Bounds.Height - TipPadY * 2)
                                   TextRenderer.DrawText(e.Graphics, e.ToolTipText,
                                       TipFont, bounds, pal.LabelFore, TipFlags)
                               End Sub
    End Sub

    ''' <summary>
    ''' Attaches one hover text to several controls, typically a caption and its inputs; Nothing
    ''' entries are skipped.
    ''' </summary>
    Private Sub Tip(text As String, ParamArray controls As Control())
        For Each c In controls
            If c IsNot Nothing Then _tips.SetToolTip(c, text)
        Next
    End Sub

#Region "ToolTip wrapping"
    ''' <summary>
    ''' Text wider than this wraps onto further lines; the padding below is added outside it.
    ''' </summary>
    Private Const TipMaxWidth As Integer = 300
    Private Const TipPadX As Integer = 8
    Private Const TipPadY As Integer = 6
    ''' <summary>
    ''' NoPrefix keeps an ampersand in tip text literal; WordBreak lets measuring and drawing wrap
    ''' at word boundaries.
    ''' </summary>
    Private Const TipFlags As TextFormatFlags = TextFormatFlags.NoPrefix Or TextFormatFlags.WordBreak
    Private Shared ReadOnly TipFont As New Font("Segoe UI", 9.0F)
#End Region

#Region "Layout helpers"
    ''' <summary>
    ''' Base of the Add helpers: creates a label in the palette's label colours, places it and adds
    ''' it to parent.
    ''' </summary>
    Private Function AddLabel(parent As Control, text As String,
                              left As Integer, top As Integer,
                              width As Integer, height As Integer,
                              Optional align As ContentAlignment = ContentAlignment.TopLeft) As Label
        Dim lbl As New Label With {.Text = text, .ForeColor = _pal.LabelFore, .BackColor = _pal.FormBack,
                                   .Left = left, .Top = top, .Width = width, .Height = height, .TextAlign = align}
        parent.Controls.Add(lbl)
        Return lbl
    End Function

    ' A left-hand caption for a control: same line, matching height, 4px down.
    Private Function AddCaption(parent As Control, text As String, top As Integer, width As Integer) As Label
        Return AddLabel(parent, text, 0, top + 4, width, 22, ContentAlignment.MiddleLeft)
    End Function

    ''' <summary>
    ''' Full-width bold label one row tall; callers narrow it when something shares its row, as the
    ''' Screen heading does.
    ''' </summary>
    Private Function AddHeading(parent As Control, text As String, top As Integer) As Label
        Dim lbl = AddLabel(parent, text, 0, top, parent.Width, RowH)
        lbl.Font = New Font("Segoe UI", 8.5F, FontStyle.Bold)
        Return lbl
    End Function

    ''' <summary>
    ''' Italic full-width text in a given colour, used for the explanatory note and both preview
    ''' lines. The previews' ForeColor is later switched between PreviewFore and HintFore.
    ''' </summary>
    Private Function AddNote(parent As Control, text As String, size As Single,
                             color As Color, top As Integer, height As Integer) As Label
        Dim lbl = AddLabel(parent, text, 0, top, parent.Width, height)
        lbl.ForeColor = color
        lbl.Font      = New Font("Segoe UI", size, FontStyle.Italic)
        Return lbl
    End Function

    ''' <summary>
    ''' A one-pixel-high label filled with SepFore serves as a horizontal rule across parent.
    ''' </summary>
    Private Sub AddSeparator(parent As Control, top As Integer)
        parent.Controls.Add(New Label With {
            .BackColor = _pal.SepFore, .Left = 0, .Top = top, .Width = parent.Width, .Height = 1})
    End Sub

    Private Function AddCheck(parent As Control, text As String,
                              left As Integer, top As Integer, width As Integer) As CheckBox
        ' Creates a DimCheckBox, which carries both a normal and a dimmed text colour. It is
        ' returned as CheckBox, but SetAvailable relies on the real type.
        Dim c As New DimCheckBox With {.Text = text, .ForeColor = _pal.LabelFore, .BackColor = _pal.FormBack,
                                       .NormalFore = _pal.LabelFore, .DimFore = _pal.HintFore,
                                       .Left = left, .Top = top, .Width = width, .Height = RowH}
        parent.Controls.Add(c)
        Return c
    End Function

    ''' <summary>
    ''' Radios are indented 8 pixels. Radios added to the same parent form one exclusive group,
    ''' which is how each column's three before-clearing choices exclude each other.
    ''' </summary>
    Private Function AddRadio(parent As Control, text As String, top As Integer, width As Integer) As RadioButton
        Dim r As New RadioButton With {.Text = text, .ForeColor = _pal.LabelFore,
                                       .BackColor = _pal.FormBack, .Left = 8, .Top = top, .Width = width, .Height = RowH}
        parent.Controls.Add(r)
        Return r
    End Function

    Private Function AddSpinner(parent As Control, min As Integer, max As Integer, value As Integer,
                                left As Integer, top As Integer, width As Integer) As NumericUpDown
        ' Minimum and Maximum are set before Value in this initializer, so value must already lie
        ' in min to max or NumericUpDown throws.
        Dim n As New NumericUpDown With {.Minimum = min, .Maximum = max, .Value = value, .Increment = 1,
                                         .Left = left, .Top = top, .Width = width, .Height = 24,
                                         .BackColor = _pal.ControlBack, .ForeColor = _pal.ControlFore}
        parent.Controls.Add(n)
        Return n
    End Function

    Private Function AddCombo(parent As Control, left As Integer, top As Integer,
                              width As Integer, items As String()) As ComboBox
        ' DropDownList allows only listed items, so SelectedIndex and SelectedItem name one of
        ' items or nothing.
        Dim c As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList,
                                    .Left = left, .Top = top, .Width = width, .Height = 24,
                                    .BackColor = _pal.ControlBack, .ForeColor = _pal.ControlFore}
        c.Items.AddRange(items)
        parent.Controls.Add(c)
        Return c
    End Function

    ' "Show countdown: [5] seconds" row shared by the clipboard and bin panes.
    Private Function AddCountdownRow(parent As Control, top As Integer,
                                     ByRef spinner As NumericUpDown) As RadioButton
        ' The function's name doubles as its result variable. The radio spans 8 to 148, the 3-9
        ' spinner (default 5) starts at 152 one pixel lower, and the unit label follows at 200.
        AddCountdownRow = AddRadio(parent, "Show countdown:", top, 140)
        spinner = AddSpinner(parent, 3, 9, 5, 152, top + 1, 44)
        AddLabel(parent, "seconds", 200, top + 4, 60, RowH)
    End Function

    ' Dims a check when its option is not available.
    Private Sub SetAvailable(chk As CheckBox, available As Boolean)
        ' The cast throws for any CheckBox that is not a DimCheckBox, so only checks made by
        ' AddCheck may be passed here.
        CType(chk, DimCheckBox).Dimmed = Not available
    End Sub

    ' "Beep each second" shared by the clipboard and bin panes: follows its
    ' countdown radio up and down.
    Private Function AddBeepCheck(parent As Control, top As Integer,
                                  countdownRadio As RadioButton) As CheckBox
        ' Indented by RowH under its radio. Availability is set once now, then on every
        ' CheckedChanged of the radio, which fires both when it is selected and when a sibling
        ' radio takes the selection.
        Dim chk = AddCheck(parent, "Beep each second", RowH, top, parent.Width - RowH)
        SetAvailable(chk, countdownRadio.Checked)
        AddHandler countdownRadio.CheckedChanged, Sub() SetAvailable(chk, countdownRadio.Checked)
        Return chk
    End Function

    ' Shared build of the two hotkey groups: a separator line, a heading, the
    ' enable check and its combo. Returns the combo's bottom so the caller can
    ' line the columns up with the taller one.
    Private Function AddHotkeySection(parent As Control, top As Integer, heading As String,
                                      checkText As String,
                                      options As (String, UInteger, UInteger)(),
                                      ByRef enable As CheckBox, ByRef combo As ComboBox) As Integer
        ' The function name is the layout cursor. From top, the separator sits at 0, the heading
        ' at +12, the check at +40, caption and combo at +68, and the result is +102; a top of 398
        ' returns 500.
        AddHotkeySection = top
        AddSeparator(parent, AddHotkeySection)
        AddHotkeySection += 12
        AddHeading(parent, heading, AddHotkeySection)
        AddHotkeySection += RowH
        enable = AddCheck(parent, checkText, 0, AddHotkeySection, parent.Width)
        AddHotkeySection += RowH
        AddCaption(parent, "Hotkey:", AddHotkeySection, 50)
        ' Only the first item of each option tuple is shown; the combo index is what gets stored
        ' as the hotkey choice.
        combo = AddCombo(parent, 56, AddHotkeySection, 140, Array.ConvertAll(options, Function(o) o.Item1))
        AddHotkeySection += RowH + 6
    End Function
#End Region

    Private Sub BuildUI()
        ' Theme resolution comes first, because _pal must be ready before NewTips and every Add
        ' helper read it. Anything other than Light counts as dark for the buttons' flat style.
        Dim theme = WindowsTheme.ResolveTheme(_previewThemeMode)
        Dim dark = theme <> WindowsTheme.EffectiveTheme.Light
        _pal = DialogPalette.ForTheme(theme)
        NewTips()

        Text            = "PC Sweeper - Options"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox     = False
        MinimizeBox     = False
        StartPosition   = FormStartPosition.CenterScreen
        Font            = New Font("Segoe UI", 9.5F)
        BackColor       = _pal.FormBack

        ' Two columns either side of a one-pixel vertical rule. Everything
        ' scoped to the whole form -- startup, theme, buttons -- spans
        ' both columns below.
        Dim margin As Integer = 18, gutter As Integer = 29, colW As Integer = 290
        Dim top0 As Integer  = 14, lblW As Integer = 96, boxW As Integer = 72
        ' Width 645 = 18 + 290 + 29 + 290 + 18. The height is provisional and is recomputed once
        ' the buttons are placed.
        ClientSize = New Size(margin * 2 + colW * 2 + gutter, 310)
        Dim leftCol  As New Panel With {.Left = margin, .Top = top0, .Width = colW, .BackColor = _pal.FormBack}
        ' The right column starts at 337; the rule drawn later sits at 322 (18 + 290 + 29 \ 2),
        ' inside the gutter.
        Dim rightCol As New Panel With {.Left = margin + colW + gutter, .Top = top0, .Width = colW, .BackColor = _pal.FormBack}
        ' bodyCol gets its Top and Height only after both columns are laid out.
        Dim bodyCol  As New Panel With {.Left = margin, .Width = colW * 2 + gutter, .BackColor = _pal.FormBack}
        Controls.Add(leftCol)
        Controls.Add(rightCol)
        Controls.Add(bodyCol)

#Region "Left column: clipboard"
        Dim h As Integer = 0   ' layout cursor for the left column

        AddHeading(leftCol, "Clipboard", h) : h += RowH

        ' Captions are kept so the same tooltip can be attached to them as to their controls.
        Dim lblCheck = AddCaption(leftCol, "Check every:", h, lblW)
        _nudCheck     = AddSpinner(leftCol, 1, 60, 30, lblW, h, boxW)
        AddHandler _nudCheck.ValueChanged, AddressOf UpdatePreview
        _cmbCheckUnit = AddCombo(leftCol, lblW + boxW + 6, h, 82, {"Seconds", "Minutes"})
        ' Set before the unit handler is attached on the next line, so no range change or preview
        ' runs during the build.
        _cmbCheckUnit.SelectedIndex = 0
        AddHandler _cmbCheckUnit.SelectedIndexChanged, AddressOf OnCheckUnitChanged
        h += RowH

        Dim lblClear = AddCaption(leftCol, "Clear after:", h, lblW)
        _nudClear     = AddSpinner(leftCol, 1, 60, 1, lblW, h, boxW)
        AddHandler _nudClear.ValueChanged, AddressOf UpdatePreview
        _cmbClearUnit = AddCombo(leftCol, lblW + boxW + 6, h, 82, {"Seconds", "Minutes"})
        ' Clear after starts in Minutes while Check every starts in Seconds, until LoadValues
        ' overrides both.
        _cmbClearUnit.SelectedIndex = 1
        AddHandler _cmbClearUnit.SelectedIndexChanged, AddressOf OnClearUnitChanged
        h += RowH

        _chkEnabled = AddCheck(leftCol, "Timer enabled", 0, h, colW)
        AddHandler _chkEnabled.CheckedChanged, AddressOf UpdatePreview
        h += RowH

        ' Height 32 fits two lines at 8 points; the cursor then moves 38 to leave a gap.
        AddNote(leftCol, "Clipboard is checked at the interval above. If content " &
                         "is found, it is cleared after the delay above.", 8.0F, _pal.HintFore, h, 32)
        h += 38

        _radNone      = AddRadio(leftCol, "Clear silently", h, colW - 8)      : h += RowH
        _radConfirm   = AddRadio(leftCol, "Ask before clearing", h, colW - 8) : h += RowH
        ' Returns the radio and hands the 3-9 spinner back through _nudCountdown.
        _radCountdown = AddCountdownRow(leftCol, h, _nudCountdown)            : h += RowH

        _chkBeep = AddBeepCheck(leftCol, h, _radCountdown) : h += 34

        ' Empty here; UpdatePreview fills it once the timer controls exist.
        _lblPreview = AddNote(leftCol, "", 8.5F, _pal.PreviewFore, h, 34) : h += 40

        _chkNotify = AddCheck(leftCol, "Show ""Clipboard cleared."" notification", 0, h, colW) : h += RowH

        ' The caption depends on whether clipboard history is supported; UpdateHistoryControls
        ' also dims the check when it is not.
        _chkClearHistory = AddCheck(leftCol,
            If(ClipboardHistory.IsSupported(),
               "Also clear clipboard history (Win+V)",
               "Clear clipboard history (not available)"), 0, h, colW)
        AddHandler _chkClearHistory.CheckedChanged, AddressOf OnClearHistoryChanged
        h += RowH

        ' Indented 20 pixels under the history check, whose state decides whether it is available.
        _chkKeepPinned = AddCheck(leftCol, "Don't clear pinned items", 20, h, colW - 20)
        AddHandler _chkKeepPinned.CheckedChanged, AddressOf OnKeepPinnedChanged
        h += 34

        ' Where the left column ends.
        Dim bodyTop As Integer = h
#End Region

#Region "Right column: Recycle Bin and screen"
        ' The right column restarts the cursor at 0 on its own panel.
        h = 0

        AddHeading(rightCol, "Recycle Bin", h) : h += RowH

        Dim lblBin = AddCaption(rightCol, "Empty every:", h, lblW)
        ' Allows 1-999 in the unit chosen beside it. The unit index goes straight to
        ' BinIntervalUnit (0 minutes through 3 weeks).
        _nudBinInterval = AddSpinner(rightCol, 1, 999, 1, lblW, h, boxW)
        AddHandler _nudBinInterval.ValueChanged, AddressOf UpdateBinPreview
        _cmbBinUnit = AddCombo(rightCol, lblW + boxW + 6, h, 90,
                               {"Minutes", "Hours", "Days", "Weeks"})
        _cmbBinUnit.SelectedIndex = 2   ' days
        AddHandler _cmbBinUnit.SelectedIndexChanged, AddressOf UpdateBinPreview
        h += RowH

        _chkBinEnabled = AddCheck(rightCol, "Bin timer enabled", 0, h, colW)
        ' 32 instead of RowH leaves 4 extra pixels above the next heading.
        AddHandler _chkBinEnabled.CheckedChanged, AddressOf UpdateBinPreview : h += 32
        ' Kept so the tooltip about the before-emptying choices can attach to this heading.
        Dim lblBeforeEmpty = AddHeading(rightCol, "Before emptying:", h)
        h += RowH

        _radBinNone      = AddRadio(rightCol, "Empty silently", h, colW - 8)      : h += RowH
        _radBinConfirm   = AddRadio(rightCol, "Ask before emptying", h, colW - 8) : h += RowH
        _radBinCountdown = AddCountdownRow(rightCol, h, _nudBinCountdown)         : h += RowH

        _chkBinBeep = AddBeepCheck(rightCol, h, _radBinCountdown) : h += 34

        _lblBinPreview = AddNote(rightCol, "", 8.5F, _pal.PreviewFore, h, 34) : h += 40

        ' A rule closes the bin section, and the Screen row begins 6 pixels lower.
        AddSeparator(rightCol, h) : h += 6
        Dim lblScreen = AddHeading(rightCol, "Screen", h + 4)

        ' The button shares a row with the "Screen" heading: it sits on the
        ' right, and the heading takes what is left to its left.
        Dim btnScreenOff As New Button With {
            .Text = "Turn Off Screen Now", .Left = colW - 150, .Top = h, .Width = 150, .Height = 26,
            .BackColor = _pal.ControlBack, .ForeColor = _pal.ControlFore,
            .FlatStyle = If(dark, FlatStyle.Flat, FlatStyle.Standard)}
        ' The form only raises the request; turning the screen off is left to the listener.
        AddHandler btnScreenOff.Click, Sub() RaiseEvent ScreenOffRequested()
        rightCol.Controls.Add(btnScreenOff)
        ' The button's left edge is 140 (290 - 150), so the heading is cut to 134 pixels.
        ' BringToFront keeps the button above the heading, which was created first at full width.
        lblScreen.Width = btnScreenOff.Left - 6
        btnScreenOff.BringToFront()
        h += 30

        _chkScreenOff = AddCheck(rightCol, "Turn screen off after:", 0, h, 168)
        ' Combo items are the labels of AppSettings.ScreenOffChoices in the same order, so an
        ' index maps back to a minutes value in OnApply and LoadValues.
        _cmbScreenOff = AddCombo(rightCol, 170, h, 110, Array.ConvertAll(AppSettings.ScreenOffChoices, Function(m) AppSettings.ScreenOffLabel(m)))
        h += RowH

        _chkScreenLock = AddCheck(rightCol, "Lock the PC when the screen turns off", 0, h, colW) : h += RowH

        ' Here the check itself carries the Hotkey caption, and its combo starts at 96.
        _chkScreenHotkeyEnabled = AddCheck(rightCol, "Hotkey:", 0, h, 90)
        ' The index into HotkeyManager.ScreenHotkeyOptions is what gets stored; LoadValues clamps
        ' it to 0-4.
        _cmbScreenHotkey = AddCombo(rightCol, 96, h, 140, Array.ConvertAll(HotkeyManager.ScreenHotkeyOptions, Function(o) o.Item1))
        h += 32

        ' The hotkey groups start together, below the taller column.
        Dim leftBottom As Integer = bodyTop, rightBottom As Integer = h
        ' With the current rows both columns end at 398, so both hotkey sections start at 398 and
        ' return 500. The Max keeps them level if either column grows.
        h = Math.Max(leftBottom, rightBottom)
        Dim lHotkeys = AddHotkeySection(leftCol, h, "Plain Text Hotkey",
                                        "Enable plain text hotkey",
                                        HotkeyManager.HotkeyOptions, _chkHotkeyEnabled, _cmbHotkey)
        Dim rHotkeys = AddHotkeySection(rightCol, h, "Recycle Bin Hotkey",
                                        "Enable Recycle Bin hotkey",
                                        HotkeyManager.BinHotkeyOptions, _chkBinHotkeyEnabled, _cmbBinHotkey)
        Dim bodyBottom = Math.Max(lHotkeys, rHotkeys)
        ' Both panels get the same height, so nothing is clipped in the shorter one.
        leftCol.Height = bodyBottom : rightCol.Height = bodyBottom

#End Region

        ' The rule between the columns, down the whole of the taller body.
        Controls.Add(New Label With {.BackColor = _pal.SepFore, .Left = margin + colW + gutter \ 2,
                                     .Top = top0, .Width = 1, .Height = bodyBottom})

#Region "Below both columns"
        ' With the current rows this is 514 (14 + 500). A horizontal rule goes here, and bodyCol
        ' starts 12 lower at 526.
        Dim sectionTop = top0 + bodyBottom
        Controls.Add(New Label With {.BackColor = _pal.SepFore, .Left = margin, .Top = sectionTop,
                                     .Width = bodyCol.Width, .Height = 1})
        bodyCol.Top    = sectionTop + 12
        bodyCol.Height = 56   ' two rows

        ' Theme and update check on the left; the startup checks where the
        ' right column stands.
        Dim ctrlW As Integer = 124
        Dim lblTheme = AddCaption(bodyCol, "Theme:", 0, ctrlW)
        ' Item order is the theme mode: 0 System, 1 Light, 2 Lark, 3 Dark. This matches how
        ' _previewThemeMode and ThemeMode are read and written.
        _cmbTheme = AddCombo(bodyCol, ctrlW, 0, 140, {"System", "Light", "Lark", "Dark"})
        AddHandler _cmbTheme.SelectedIndexChanged, AddressOf OnThemeChanged
        Dim lblUpdates = AddCaption(bodyCol, "Check for updates:", RowH, ctrlW)
        ' Items come from AppSettings.UpdateCheckModeNames, and the index is stored as
        ' UpdateCheckMode.
        _cmbUpdateCheck = AddCombo(bodyCol, ctrlW, RowH, 140, AppSettings.UpdateCheckModeNames)

        ' The startup checks start at 319 (colW + gutter), which is 337 on the form, in line with
        ' the right column above.
        _chkSplash = AddCheck(bodyCol, "Show splash screen on startup", colW + gutter, 0, colW)
        _chkStartup = AddCheck(bodyCol, "Run at Windows startup", colW + gutter, RowH, colW)

        ' Buttons
        Dim top       = bodyCol.Bottom + 12
        Dim btnW As Integer = 86, btnH As Integer = 28
        ' Close is flush with the right margin at 541, Apply sits 8 pixels to its left at 447, and
        ' Help sits at the left margin.
        Dim btnClose  As New Button With {.Text = "Close", .Left = ClientSize.Width - margin - btnW,
                                          .Top = top, .Width = btnW, .Height = btnH,
                                          .BackColor = _pal.ControlBack, .ForeColor = _pal.ControlFore,
                                          .FlatStyle = If(dark, FlatStyle.Flat, FlatStyle.Standard)}
        Dim btnApply  As New Button With {.Text = "Apply", .Left = ClientSize.Width - margin - btnW * 2 - 8,
                                          .Top = top, .Width = btnW, .Height = btnH,
                                          .BackColor = _pal.ControlBack, .ForeColor = _pal.ControlFore,
                                          .FlatStyle = If(dark, FlatStyle.Flat, FlatStyle.Standard)}
        Dim btnHelp   As New Button With {.Text = "Help", .Left = margin,
                                          .Top = top, .Width = btnW, .Height = btnH,
                                          .BackColor = _pal.ControlBack, .ForeColor = _pal.ControlFore,
                                          .FlatStyle = If(dark, FlatStyle.Flat, FlatStyle.Standard)}
        AddHandler btnHelp.Click,  Sub() RaiseEvent OptionsHelpRequested()
        Controls.Add(btnHelp)
        AddHandler btnApply.Click, AddressOf OnApply
        ' Close does no saving of its own; unapplied edits simply go with the form.
        AddHandler btnClose.Click, Sub() Me.Close()
        Controls.Add(btnApply)
        Controls.Add(btnClose)

        ' The height now follows the buttons: with the current rows they start at 594, giving 638.
        ClientSize = New Size(ClientSize.Width, top + btnH + 16)
        ' Enter applies and Esc closes, through the form's accept and cancel buttons.
        AcceptButton = btnApply
        CancelButton = btnClose
#End Region

#Region "Tooltips"
        ' Where a control has a caption, the tip goes on both, so hovering either shows it.
        Tip("How often PC Sweeper looks at the clipboard. Looking changes nothing: it only starts the ""Clear after"" wait when something is there.", lblCheck, _nudCheck, _cmbCheckUnit)
        Tip("How long something you copy stays on the clipboard. The wait starts when PC Sweeper first sees it there, so you always get at least this long to paste it.", lblClear, _nudClear, _cmbClearUnit)
        Tip("Untick to stop clearing the clipboard automatically. ""Clear Clipboard Now"" on the tray menu still works. The same as Pause/Resume Cleaning on the menu.", _chkEnabled)
        Tip("Clears the clipboard without asking.", _radNone)
        Tip("Asks Yes or No before each clear. No leaves the clipboard alone for now; you are asked again after another ""Clear after"" wait.", _radConfirm)
        Tip("Shows a 3-9 second countdown beside the tray first, with a Cancel button. Cancel leaves the clipboard alone for now.", _radCountdown, _nudCountdown)
        Tip("A short tone when the countdown appears and each second after, so you do not miss it; the last second is higher. Available when ""Show countdown"" is selected.", _chkBeep)
        Tip("A small Windows notification each time the clipboard is cleared. This box also controls the ""Recycle Bin emptied"" notification.", _chkNotify)
        Tip("Windows keeps its own list of what you copy -- the clipboard history, opened with Win+V -- even after the clipboard is cleared. This empties that list too. Needs Windows 10 version 1809 or later.", _chkClearHistory)
        Tip("Keeps the items you pinned in the Win+V list. Untick it to remove those too; you are asked to confirm, because removed items cannot be brought back. Available when ""Also clear clipboard history"" is ticked.", _chkKeepPinned)
        Tip("Turns the plain-text hotkey on or off. ""Strip to Plain Text"" on the tray menu works either way.", _chkHotkeyEnabled)
        Tip("Press it after copying to turn the text on the clipboard into plain text: no fonts, colors, links or hidden formatting. If it does nothing, another program already uses that combination -- choose another.", _cmbHotkey)
        Tip("How often the Recycle Bin is emptied. The count carries on across restarts of PC Sweeper and of the PC; if it ran out while the PC was off, the bin is emptied soon after PC Sweeper starts. An empty bin is left alone.", lblBin, _nudBinInterval, _cmbBinUnit)
        Tip("Untick to stop emptying the Recycle Bin automatically. The hotkey, the menu and a click on the tray icon still work. The same as Pause/Resume Bin Emptying.", _chkBinEnabled)
        Tip("What happens just before the Recycle Bin is emptied -- however the emptying was started: the timer, the hotkey, the menu or a click on the tray icon.", lblBeforeEmpty)
        Tip("Empties the Recycle Bin without asking.", _radBinNone)
        Tip("Asks Yes or No first. Its ""Don't show this again"" box, with Yes, switches to ""Empty silently"".", _radBinConfirm)
        Tip("Shows a 3-9 second countdown beside the tray first, with a Cancel button.", _radBinCountdown, _nudBinCountdown)
        Tip("A short tone when the countdown appears and each second after; the last second is higher. Separate from the clipboard one. Available when ""Show countdown"" is selected.", _chkBinBeep)
        Tip("Turns the screen off once the keyboard and mouse have gone unused this long -- but not while a video, game or presentation fills the screen. A screen saver does not stop it. Windows' own screen timeout is left as it is.", _chkScreenOff, _cmbScreenOff)
        Tip("Locks the PC, as Win+L does, whenever PC Sweeper turns the screen off -- after the time above or with ""Turn Off Screen Now"". A dark screen alone is not private: anyone who moves the mouse sees what was there.", _chkScreenLock)
        Tip("Turns the screen off now, half a second after the click so your hand on the mouse does not wake it. Locks the PC first if ""Lock the PC..."" is ticked and Applied. Also on the tray menu.", btnScreenOff)
        Tip("Turns the screen hotkey on or off. ""Lock PC and Turn Off Screen"" on the tray menu and the button above work either way.", _chkScreenHotkeyEnabled)
        Tip("Press it anywhere in Windows to do what ""Turn Off Screen Now"" does. If it does nothing, another program already uses that combination -- choose another.", _cmbScreenHotkey)
        Tip("Turns the Recycle Bin hotkey on or off. ""Empty Recycle Bin Now"" on the menu and a click on the tray icon work either way.", _chkBinHotkeyEnabled)
        Tip("Press it anywhere in Windows to empty the Recycle Bin (your ""Before emptying"" choice applies). If it does nothing, another program already uses that combination -- choose another.", _cmbBinHotkey)
        Tip("System follows your Windows light or dark setting. Lark sits halfway between Light and Dark: a neutral medium gray. Options shows your choice at once; the rest of PC Sweeper follows when you click Apply.", lblTheme, _cmbTheme)
        Tip("How often PC Sweeper looks on downloads.example for a newer build. It never installs anything: when there is one, it offers to download it. ""Check for Updates..."" on the tray menu works at any time.", lblUpdates, _cmbUpdateCheck)
        Tip("Shows the PC Sweeper title screen for a few seconds when it starts. Click it to dismiss it sooner.", _chkSplash)
        Tip("Starts PC Sweeper when you sign in to Windows, through a shortcut in your Startup folder.", _chkStartup)
        Tip("Opens Help at the part about Options. F1 does the same.", btnHelp)
        Tip("Saves your changes. Options stays open.", btnApply)
        Tip("Closes Options. Anything changed since your last Apply is discarded.", btnClose)
#End Region
    End Sub

    Private Sub OnThemeChanged(sender As Object, e As EventArgs)
        ' Ignores the index LoadValues sets during construction or a rebuild.
        If _isLoading Then Return
        _previewThemeMode = _cmbTheme.SelectedIndex
        ' The rebuild is deferred with BeginInvoke, so the combo raising this event is not
        ' disposed while its own handler is still running.
        BeginInvoke(New MethodInvoker(Sub()
                                          ' Held true across BuildUI and LoadValues, so the new
                                          ' theme combo and pinned check do not re-enter their
                                          ' handlers.
                                          _isLoading = True
                                          ' The old controls are disposed, so their window and
                                          ' font handles go with them.
                                          Dim old = Controls.Cast(Of Control)().ToList()
                                          ' Controls.Clear only detaches, which is why the list
                                          ' was taken first to dispose each old control
                                          ' afterwards.
                                          Controls.Clear()
                                          old.ForEach(Sub(c) c.Dispose())
                                          BuildUI()
                                          ' Values come back from _settings, the last applied
                                          ' state, so unapplied edits in other controls are
                                          ' replaced. The theme combo instead shows
                                          ' _previewThemeMode.
                                          LoadValues()
                                          _isLoading = False
                                      End Sub))
    End Sub

    Private Sub LoadValues()
        ' Each stored total in seconds is split into a number and a unit by LoadSpinner.
        LoadSpinner(_nudCheck, _cmbCheckUnit, _settings.IntervalSeconds)
        LoadSpinner(_nudClear, _cmbClearUnit, _settings.ClearDelaySeconds)
        ' Countdown wins when both flags are stored true. OnApply writes both from the exclusive
        ' radios, so at most one is true after an Apply.
        If _settings.ShowCountdown Then
            _radCountdown.Checked = True
        ElseIf _settings.ConfirmBeforeClear Then
            _radConfirm.Checked = True
        Else
            _radNone.Checked = True
        End If
        ' Clamped to the spinner's 3-9 range, since an out-of-range Value would throw.
        _nudCountdown.Value      = Math.Max(3, Math.Min(9, _settings.CountdownSeconds))
        _chkBeep.Checked         = _settings.CountdownBeep
        _chkNotify.Checked       = _settings.ShowNotification
        _chkSplash.Checked       = _settings.ShowSplashOnStartup
        ' Taken from the actual startup entry, not from the saved RunAtStartup.
        _chkStartup.Checked      = StartupHelper.IsInStartup()
        _chkEnabled.Checked      = _settings.IsEnabled
        _chkClearHistory.Checked = _settings.ClearHistory
        _chkKeepPinned.Checked   = _settings.KeepPinnedItems
        ' Must run after both history checks are set, since it reads _chkClearHistory.Checked.
        UpdateHistoryControls()
        _chkHotkeyEnabled.Checked = _settings.HotkeyEnabled
        ' Clamping to 0-4 keeps an out-of-range stored combo from throwing on SelectedIndex.
        _cmbHotkey.SelectedIndex  = Math.Max(0, Math.Min(4, _settings.HotkeyCombo))
        ' Reads _previewThemeMode, not _settings.ThemeMode, so a rebuild keeps the theme just
        ' picked.
        _cmbTheme.SelectedIndex       = Math.Max(0, Math.Min(3, _previewThemeMode))
        _cmbUpdateCheck.SelectedIndex = Math.Max(0, Math.Min(4, _settings.UpdateCheckMode))
        ' The bin interval is stored as a number and a unit index, not a seconds total, so it
        ' needs no LoadSpinner split; it is only clamped to 1-999.
        _nudBinInterval.Value = Math.Max(1, Math.Min(999, _settings.BinIntervalValue))
        _cmbBinUnit.SelectedIndex = Math.Max(0, Math.Min(3, _settings.BinIntervalUnit))
        _chkBinEnabled.Checked = _settings.BinIsEnabled
        If _settings.BinShowCountdown Then
            _radBinCountdown.Checked = True
        ElseIf _settings.BinConfirmBeforeEmpty Then
            _radBinConfirm.Checked = True
        Else
            _radBinNone.Checked = True
        End If
        _nudBinCountdown.Value = Math.Max(3, Math.Min(9, _settings.BinCountdownSeconds))
        _chkBinBeep.Checked    = _settings.BinCountdownBeep
        _chkScreenOff.Checked  = _settings.ScreenOffEnabled
        ' The stored minutes are snapped to the nearest listed choice. If IndexOf still finds
        ' nothing (-1), the first choice is shown.
        _cmbScreenOff.SelectedIndex = Math.Max(0, Array.IndexOf(AppSettings.ScreenOffChoices,
                                          AppSettings.NearestScreenOffChoice(_settings.ScreenOffMinutes)))
        _chkScreenLock.Checked          = _settings.ScreenOffLock
        _chkScreenHotkeyEnabled.Checked = _settings.ScreenHotkeyEnabled
        _cmbScreenHotkey.SelectedIndex  = Math.Max(0, Math.Min(4, _settings.ScreenHotkeyCombo))
        _chkBinHotkeyEnabled.Checked    = _settings.BinHotkeyEnabled
        _cmbBinHotkey.SelectedIndex     = Math.Max(0, Math.Min(4, _settings.BinHotkeyCombo))
        ' Run explicitly, so both previews are right even when no loaded value raised a change
        ' event.
        UpdatePreview()
        UpdateBinPreview()
    End Sub

    Private Sub LoadSpinner(nud As NumericUpDown, cmb As ComboBox, totalSeconds As Integer)
        ' Whole minutes of at least 60 seconds show as minutes: 120 gives 2 Minutes, and 7200 is
        ' capped at 60 Minutes. Anything else shows as seconds, capped at 59: 90 gives 59 Seconds,
        ' and 0 or less gives 1.
        If totalSeconds Mod 60 = 0 AndAlso totalSeconds >= 60 Then
            ' Setting the unit may first raise OnCheckUnitChanged or OnClearUnitChanged. The
            ' explicit range below makes the result the same either way.
            cmb.SelectedItem = "Minutes"
            nud.Minimum      = 1
            nud.Maximum      = 60
            nud.Value        = Math.Min(60, totalSeconds \ 60)
        Else
            cmb.SelectedItem = "Seconds"
            nud.Minimum      = 1
            nud.Maximum      = 59
            nud.Value        = Math.Min(59, Math.Max(1, totalSeconds))
        End If
    End Sub

    ' Preview text for the clipboard timer pair.
    Friend Shared Function ClipboardSummary(timerOn As Boolean,
                                            checkSecs As Integer,
                                            clearSecs As Integer) As String
        ' Shared and free of form state, so the text can be produced without an open dialog.
        If Not timerOn Then
            Return "Timer not enabled -- the clipboard is not cleared automatically."
        End If
        ' Both arguments are totals in seconds, as SpinnerToSeconds returns them.
        Return $"Checked every {AppSettings.SecondsDisplay(checkSecs)}. " &
               $"Cleared {AppSettings.SecondsDisplay(clearSecs)} after content found."
    End Function

    ' As above, for a single interval.
    Friend Shared Function BinSummary(timerOn As Boolean, intervalDisplay As String) As String
        If Not timerOn Then
            Return "Bin timer not enabled -- the Recycle Bin is not emptied automatically."
        End If
        ' intervalDisplay arrives already formatted, as UpdateBinPreview does with
        ' BinIntervalDisplay.
        Return $"Recycle Bin emptied every {intervalDisplay}."
    End Function

    Private Function SpinnerToSeconds(nud As NumericUpDown, cmb As ComboBox) As Integer
        ' Compared by text, so no selection, or any item other than Minutes, counts as seconds. 5
        ' with Minutes is 300; 5 with Seconds is 5.
        If cmb.SelectedItem?.ToString() = "Minutes" Then
            Return CInt(nud.Value) * 60
        Else
            Return CInt(nud.Value)
        End If
    End Function

    Private Sub OnCheckUnitChanged(sender As Object, e As EventArgs)
        ' The number is kept and only clamped to the new range, not converted: 30 Seconds becomes
        ' 30 Minutes, and 60 Minutes becomes 59 Seconds.
        If _cmbCheckUnit.SelectedItem?.ToString() = "Minutes" Then
            _nudCheck.Minimum = 1 : _nudCheck.Maximum = 60
            _nudCheck.Value = Math.Max(1, Math.Min(60, CInt(_nudCheck.Value)))
        Else
            _nudCheck.Minimum = 1 : _nudCheck.Maximum = 59
            _nudCheck.Value = Math.Max(1, Math.Min(59, CInt(_nudCheck.Value)))
        End If
        UpdatePreview()
    End Sub

    Private Sub OnClearUnitChanged(sender As Object, e As EventArgs)
        ' Same rule as the check interval, applied to the clear delay.
        If _cmbClearUnit.SelectedItem?.ToString() = "Minutes" Then
            _nudClear.Minimum = 1 : _nudClear.Maximum = 60
            _nudClear.Value = Math.Max(1, Math.Min(60, CInt(_nudClear.Value)))
        Else
            _nudClear.Minimum = 1 : _nudClear.Maximum = 59
            _nudClear.Value = Math.Max(1, Math.Min(59, CInt(_nudClear.Value)))
        End If
        UpdatePreview()
    End Sub

    Private Sub UpdatePreview(Optional sender As Object = Nothing, Optional e As EventArgs = Nothing)
        ' Returns until the preview label and both spinners have been assigned.
        If _lblPreview Is Nothing OrElse _nudCheck Is Nothing OrElse _nudClear Is Nothing Then Return
        ' A check that is not yet assigned counts as on.
        Dim timerOn = _chkEnabled Is Nothing OrElse _chkEnabled.Checked
        _lblPreview.Text = ClipboardSummary(timerOn,
                                            SpinnerToSeconds(_nudCheck, _cmbCheckUnit),
                                            SpinnerToSeconds(_nudClear, _cmbClearUnit))
        ' Greyed with the hint colour when the timer is off.
        _lblPreview.ForeColor = If(timerOn, _pal.PreviewFore, _pal.HintFore)
    End Sub

    Private Sub UpdateBinPreview(Optional sender As Object = Nothing, Optional e As EventArgs = Nothing)
        If _lblBinPreview Is Nothing Then Return
        ' A throwaway settings object, used only so BinIntervalDisplay formats the interval the
        ' same way as elsewhere.
        Dim tmp As New AppSettings With {
            .BinIntervalValue = CInt(_nudBinInterval.Value),
            .BinIntervalUnit  = _cmbBinUnit.SelectedIndex}
        Dim timerOn = _chkBinEnabled Is Nothing OrElse _chkBinEnabled.Checked
        _lblBinPreview.Text = BinSummary(timerOn, tmp.BinIntervalDisplay())
        _lblBinPreview.ForeColor = If(timerOn, _pal.PreviewFore, _pal.HintFore)
    End Sub

    Private Sub UpdateHistoryControls()
        Dim supported = ClipboardHistory.IsSupported()
        SetAvailable(_chkClearHistory, supported)
        ' "Keep pinned items": only while history is being cleared -- dim it
        ' otherwise, but keep the stored choice.
        SetAvailable(_chkKeepPinned, supported AndAlso _chkClearHistory.Checked)
    End Sub

    Private Sub OnClearHistoryChanged(sender As Object, e As EventArgs)
        UpdateHistoryControls()
    End Sub

    ' Unticking the box lets pinned items be cleared too, which cannot be
    ' undone: ask first, unless the warning was dismissed for good.
    Private Sub OnKeepPinnedChanged(sender As Object, e As EventArgs)
        ' Acts only when the user unticks the box. Loading, the revert below, ticking, and an
        ' already dismissed warning all return at once.
        If _isLoading OrElse _revertingPinned OrElse _chkKeepPinned.Checked OrElse
           _settings.PinnedWarningDismissed Then Return
        ' The warning uses the dialog's preview theme, not the applied one.
        Using f = ConfirmForm.ForPinnedItems(_previewThemeMode)
            ShowPinnedWarning(f)
            If Not f.Confirmed Then
                ' If the warning is declined, the tick is put back under _revertingPinned, so the
                ' stored choice stays as it was.
                _revertingPinned = True
                _chkKeepPinned.Checked = True
                _revertingPinned = False
                Return
            End If
            ' The dismissal is saved to disk at once, without waiting for Apply, and OnApply
            ' copies it forward from _settings so it is kept.
            If f.DontShowAgain Then
                _settings.PinnedWarningDismissed = True
                IniFile.Save(_settings)
            End If
        End Using
    End Sub

    ' When set, answers the warning instead of showing it.
    Friend PinnedWarningAnswer As Action(Of ConfirmForm) = Nothing

    Private Sub ShowPinnedWarning(f As ConfirmForm)
        ' A set delegate receives the form in place of ShowDialog. Confirmed and DontShowAgain are
        ' read from the form afterwards either way.
        If PinnedWarningAnswer IsNot Nothing Then PinnedWarningAnswer(f) : Return
        f.ShowDialog(Me)
    End Sub

    Private Sub OnApply(sender As Object, e As EventArgs)
        ' A new object is built from the controls instead of editing _settings, so listeners get a
        ' complete snapshot. Apart from PinnedWarningDismissed, any other AppSettings members keep
        ' whatever New gives them.
        Dim s = New AppSettings With {
            .IntervalSeconds        = SpinnerToSeconds(_nudCheck, _cmbCheckUnit),
            .ClearDelaySeconds      = SpinnerToSeconds(_nudClear, _cmbClearUnit),
            .ConfirmBeforeClear     = _radConfirm.Checked,
            .ShowCountdown          = _radCountdown.Checked,
            .CountdownSeconds       = CInt(_nudCountdown.Value),
            .CountdownBeep          = _chkBeep.Checked,
            .ShowNotification       = _chkNotify.Checked,
            .ShowSplashOnStartup    = _chkSplash.Checked,
            .RunAtStartup           = _chkStartup.Checked,
            .IsEnabled              = _chkEnabled.Checked,
            .ClearHistory           = _chkClearHistory.Checked,
            .KeepPinnedItems        = _chkKeepPinned.Checked,
            .PinnedWarningDismissed = _settings.PinnedWarningDismissed,
            .HotkeyEnabled          = _chkHotkeyEnabled.Checked,
            .HotkeyCombo            = _cmbHotkey.SelectedIndex,
            .BinIsEnabled           = _chkBinEnabled.Checked,
            .BinIntervalValue       = CInt(_nudBinInterval.Value),
            .BinIntervalUnit        = _cmbBinUnit.SelectedIndex,
            .BinConfirmBeforeEmpty  = _radBinConfirm.Checked,
            .BinShowCountdown       = _radBinCountdown.Checked,
            .BinCountdownSeconds    = CInt(_nudBinCountdown.Value),
            .BinCountdownBeep       = _chkBinBeep.Checked,
            .ScreenOffEnabled       = _chkScreenOff.Checked,
            .ScreenOffMinutes       = AppSettings.ScreenOffChoices(Math.Max(0, _cmbScreenOff.SelectedIndex)),
            .ScreenOffLock          = _chkScreenLock.Checked,
            .ScreenHotkeyEnabled    = _chkScreenHotkeyEnabled.Checked,
            .ScreenHotkeyCombo      = _cmbScreenHotkey.SelectedIndex,
            .BinHotkeyEnabled       = _chkBinHotkeyEnabled.Checked,
            .BinHotkeyCombo         = _cmbBinHotkey.SelectedIndex,
            .ThemeMode              = _cmbTheme.SelectedIndex,
            .UpdateCheckMode        = _cmbUpdateCheck.SelectedIndex
        }
        ' Raised before _settings is replaced, so listeners run while the form still holds the
        ' previous settings; after this, a theme rebuild reloads from s.
        RaiseEvent SettingsChanged(s)
        _settings = s
    End Sub
End Class
