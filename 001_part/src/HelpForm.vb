''' <summary>
''' The Help screen opened from the tray menu: a scrollable, read-only view of the
''' HelpContent text, optionally opened at a given section.
''' </summary>
Friend Class HelpForm
    Inherits Form

    Public Sub New(themeMode As Integer, Optional startAt As String = Nothing)
        Dim pal As DialogPalette = DialogPalette.ForTheme(WindowsTheme.ResolveTheme(themeMode))
        Dim formBack As Color = pal.FormBack
        Dim controlBack = pal.ControlBack
        Dim controlFore As Color = pal.ControlFore

        Text = "PC Sweeper - Help"
        FormBorderStyle = FormBorderStyle.Sizable
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(700, 520)
        MinimumSize = New Size(500, 300)
        Font = New Font("Segoe UI", 9.5F)
        BackColor = formBack

        ' Close button along the bottom, reachable by keyboard (Escape).
        Dim buttons As New Panel() With {.Dock = DockStyle.Bottom, .Height = 48, .BackColor = formBack}
        Controls.Add(buttons)

        Dim btnClose As New Button() With {.Text = "Close", .Width = 90, .Height = 28, .Top = 10}
        ' Left comes from the panel's initial width; the right anchor then keeps the 18-pixel gap
        ' when the window is resized.
        btnClose.Left = buttons.ClientSize.Width - btnClose.Width - 18
        btnClose.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        AddHandler btnClose.Click, Sub() Close()
        buttons.Controls.Add(btnClose)
        CancelButton = btnClose    ' Escape = Close

        ' The scrollable text itself.
        Dim txt As New RichTextBox() With {
            .Dock = DockStyle.Fill,
            .ReadOnly = True,
            .BorderStyle = BorderStyle.None,
            .BackColor = controlBack,
            .ForeColor = controlFore,
            .Font = New Font("Consolas", 9.5F),
            .Text = HelpContent.Text
        }
        ' The padding gives the text a 14-pixel margin in the text's own background colour.
        Dim host As New Panel() With {.Dock = DockStyle.Fill, .BackColor = controlBack, .Padding = New Padding(14)}
        host.Controls.Add(txt)
        Controls.Add(host)
        host.BringToFront()    ' so it fills the area above the bottom button panel

        If Not String.IsNullOrEmpty(startAt) Then
            ' Scrolling waits for Shown, because before the window is on screen and laid out,
            ' ScrollToCaret has no visible area to position.
            AddHandler Shown, Sub() ScrollToSection(txt, startAt)
        End If
    End Sub

    ''' <summary>The offset, in the HelpContent text, of the line that opens the given
    ''' section (matched as a whole line), or -1 when there is no such section.</summary>
    Friend Shared Function SectionStart(text As String, heading As String) As Integer
        ' Needs a line feed on both sides of the heading, so only a whole line matches. The text
        ' must therefore use bare LF breaks, as RichTextBox.Text returns them. Only the first
        ' match counts.
        Dim idx As Integer = text.IndexOf(vbLf & heading & vbLf, StringComparison.Ordinal)
        ' Plus one skips the leading line feed: a match at 40 gives 41, the heading's first
        ' character.
        Return If(idx >= 0, idx + 1, -1)
    End Function

    ''' <summary>Puts the named section's heading at the top of the visible area, with
    ''' the section's text following below it.</summary>
    Private Sub ScrollToSection(txt As RichTextBox, heading As String)
        ' Any failure just leaves the view at the top.
        Try
            Dim idx As Integer = SectionStart(txt.Text, heading)
            If idx < 0 Then Exit Sub

            ' Scroll to the very end first, so that scrolling back to the caret
            ' brings the heading line to the top of the view.
            txt.Select(txt.TextLength, 0)
            txt.ScrollToCaret()
            txt.Select(idx, 0)    ' collapse: place the caret at the heading line
            txt.ScrollToCaret()   ' bring the heading line into view, at the top
        Catch
            ' cosmetic only
        End Try
    End Sub
End Class
