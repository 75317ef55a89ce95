' Draws a borderless, rounded, top-most branded card that serves as both the splash screen and the
' About box. The base constructor takes its colours from the palette chosen by themeMode, shapes
' the window and adds the support link. OnPaint then draws the fixed text bands through DrawLine.
' Each subclass supplies the height, credit text, hint text and hint position, and decides what
' Dismiss does. A click on the form or on the link both go through Dismiss, so the two subclasses
' differ only there.
Imports System.Drawing.Drawing2D

Friend MustInherit Class BrandForm
    Inherits Form

    Private ReadOnly _pal As SplashPalette
    Private ReadOnly _creditLine As String
    Private ReadOnly _hint As String
    Private ReadOnly _hintTop As Integer

    ' Each subclass decides what a click on the form does: the splash hides itself,
    ' the About box closes.
    Protected MustOverride Sub Dismiss()

    ' creditLine is the copyright line; hint is the dismissal line (and any
    ' automatic-close caption); hintTop is where that hint line begins.
    Protected Sub New(themeMode As Integer, height As Integer, creditLine As String,
                      hint As String, hintTop As Integer)
        _pal = SplashPalette.ForTheme(themeMode)
        _creditLine = creditLine
        _hint = hint
        _hintTop = hintTop

        ' The border style is removed before the region is built, so Width and Height below match
        ' ClientSize and the rounded clip fits the painted area.
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(500, height)
        BackColor = _pal.BackColor
        TopMost = True
        ShowInTaskbar = False
        DoubleBuffered = True

        ' Rounded corners.
        Dim borderPath As New GraphicsPath()
        GraphicsPathExtensions.AddRoundedRectangle(borderPath, New Rectangle(0, 0, Me.Width, Me.Height), 12)
        ' Pixels outside the 12-pixel rounded path are neither painted nor clickable.
        Region = New Region(borderPath)

        ' Support link: a LinkLabel whose e-mail address is the clickable part.
        Dim supportLink As New LinkLabel() With {
            .Text = "For support, email support@pcs.example",
            .Font = New Font("Segoe UI", 9.0F),
            .BackColor = _pal.BackColor,
            .ForeColor = _pal.BodyColor,
            .LinkColor = _pal.LinkColor,
            .ActiveLinkColor = _pal.ActiveLinkColor,
            .AutoSize = False,
            .Width = ClientSize.Width - 40,
            .Height = 22,
            .Left = 20,
            .Top = 152,
            .TextAlign = ContentAlignment.MiddleCenter
        }
        ' The link starts after the 19-character lead-in "For support, email " and covers the 19
        ' characters of the address, so only the address is underlined and clickable.
        supportLink.LinkArea = New LinkArea(19, 19)
        AddHandler supportLink.LinkClicked, Sub(s, e) Links.Open("mailto:support@pcs.example")
        Controls.Add(supportLink)

        ' Clicking anywhere on the form ends it.
        AddHandler Me.Click, Sub(s, e) Dismiss()
        ' Clicking the link must also end it, just like clicking the background.
        AddHandler supportLink.Click, Sub(s, e) Dismiss()
    End Sub

    ''' <summary>
    ''' The layout is fixed: title at 18, tagline at 62, divider at 97, credit at 104 and build at
    ''' 128 (ending at 150). The support link control sits at 152. The hint comes last, so hintTop
    ''' must clear 174 and leave 22 pixels before the bottom. For example, the splash uses 185 + 22
    ''' = 207 within a height of 215.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim g As Graphics = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
        Dim cw As Integer = ClientSize.Width
        Using sf As New StringFormat() With {
            .Alignment = StringAlignment.Center,
            .LineAlignment = StringAlignment.Center
        }
            ' Title.
            BrandTitle.Draw(g, New RectangleF(20, 18, cw - 40, 40), "Dana Marsh's ", "PC Sweeper",
                            _pal.TitleColor, 16.0F)

            ' Tagline.
            DrawLine(g, "Automatic clipboard and Recycle Bin privacy for Windows", 9.5F,
                     FontStyle.Italic, _pal.TaglineColor, 62, 26, sf)

            ' Divider.
            Using pen As New Pen(_pal.BorderColor, 1.0F)
                g.DrawLine(pen, 30, 97, cw - 30, 97)
            End Using

            ' Copyright credit line.
            DrawLine(g, _creditLine, 9.0F, FontStyle.Regular, _pal.BodyColor, 104, 26, sf)

            ' Current build.
            DrawLine(g, AppVersion.GetVersionLabel(), 8.5F, FontStyle.Regular, _pal.HintColor, 128, 22, sf)

            ' Dismissal hint.
            DrawLine(g, _hint, 7.5F, FontStyle.Italic, _pal.HintColor, _hintTop, 22, sf)
        End Using
    End Sub

    ''' <summary>
    ''' A font and a brush are created and disposed on every call. The text is laid out in a band
    ''' inset 20 pixels on each side and centred by the shared StringFormat.
    ''' </summary>
    Private Sub DrawLine(g As Graphics, text As String, size As Single,
                         style As FontStyle, color As Color, top As Integer,
                         height As Integer, fmt As StringFormat)
        Using f As New Font("Segoe UI", size, style)
            Using b As New SolidBrush(color)
                g.DrawString(text, f, b, New RectangleF(20, top, ClientSize.Width - 40, height), fmt)
            End Using
        End Using
    End Sub
End Class

Friend Class SplashForm
    Inherits BrandForm

    Public Sub New(themeMode As Integer)
        MyBase.New(themeMode, 215,
            "Portable app freeware  (C) 2026 Marsh Software",
            "Click anywhere to dismiss  -  closes automatically in 5 seconds", 185)
    End Sub

    ''' <summary>
    ''' Hide keeps the form object alive, so its owner can show it again or dispose of it later.
    ''' </summary>
    Protected Overrides Sub Dismiss()
        Hide()
    End Sub
End Class

Friend Class AboutForm
    Inherits BrandForm

    Public Sub New(themeMode As Integer)
        MyBase.New(themeMode, 235, "Freeware  (C) 2026 Marsh Software",
            "Click anywhere to close", 200)
    End Sub

    Protected Overrides Sub Dismiss()
        ' Close ends the About box for good, unlike the splash, which only hides.
        Close()
    End Sub
End Class
