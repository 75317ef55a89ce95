Friend Class ConfirmForm
    Inherits Form

    Private _chkDontShow As CheckBox
    ''' <summary>
    ''' Starts False, so closing through the title bar or with Escape reads as not confirmed.
    ''' </summary>
    Private _result As Boolean = False

    Public ReadOnly Property Confirmed As Boolean
        Get
            Return _result
        End Get
    End Property

    Public ReadOnly Property DontShowAgain As Boolean
        Get
            Return _chkDontShow.Checked
        End Get
    End Property

    ''' <summary>The text of the clipboard "also clear pinned items?" caution.</summary>
    Friend Shared ReadOnly PinnedWarningText As String =
        "Clear pinned clipboard items too?" & Environment.NewLine & Environment.NewLine &
        "Pinned items are the ones you chose to keep in the Windows clipboard " &
        "history (Win+V). With this box unchecked, PC Sweeper removes them as well, " &
        "every time it clears the clipboard -- including any passwords, addresses or " &
        "other text you pinned so you would not lose it." & Environment.NewLine &
        Environment.NewLine &
        "Removed items cannot be brought back. Are you sure?"

    ''' <summary>Opens the recycle-bin empty confirmation: Yes is the default answer.</summary>
    Public Shared Function ForRecycleBin(themeMode As Integer) As ConfirmForm
        ' Fixed 40-pixel text: checkbox at 16 + 40 + 8 = 64, buttons at 104, client height 150.
        Return New ConfirmForm(themeMode, "Empty the Recycle Bin now?",
                               320, 40, 10.0F, ContentAlignment.MiddleLeft, True)
    End Function

    ''' <summary>Opens the confirmation for also clearing the clipboard history's pinned
    ''' items: No is the safe default answer.</summary>
    Public Shared Function ForPinnedItems(themeMode As Integer) As ConfirmForm
        ' A height of 0 makes the constructor measure the long warning at the 428-pixel text
        ' width.
        Return New ConfirmForm(themeMode, PinnedWarningText,
                               460, 0, 9.5F, ContentAlignment.TopLeft, False)
    End Function

    ''' <summary>The shared modal two-button prompt. textHeight 0 = the measured height;
    ''' fontSize is the message's; align its alignment; yesIsDefault picks the default
    ''' (Enter) answer -- false moves the initial focus to No, the safe answer.</summary>
    Private Sub New(themeMode As Integer, message As String, width As Integer,
                    textHeight As Integer, fontSize As Single, align As ContentAlignment,
                    yesIsDefault As Boolean)
        Dim pal = PopupPalette.ForTheme(themeMode)
        Dim formBack As Color = pal.Back
        Dim fgColor As Color = pal.Fore
        Dim btnBack As Color = pal.ButtonBack
        Dim accent As Color = pal.Accent
        Dim msgFont As New Font("Segoe UI", fontSize)

        Dim pad As Integer = 16
        ' Message height measured at the same inset when none is given.
        Dim textWidth As Integer = width - pad * 2
        If textHeight <= 0 Then
            ' Measured at the label's width with TextBoxControl wrapping, so it breaks lines as
            ' the label will; 6 pixels are then added below.
            Dim measured = TextRenderer.MeasureText(message, msgFont,
                New Size(textWidth, Integer.MaxValue),
                TextFormatFlags.WordBreak Or TextFormatFlags.TextBoxControl)
            textHeight = measured.Height + 6
        End If

        ' Layout: measured message, dont-show checkbox below it, button row.
        Dim chkY As Integer = pad + textHeight + 8
        ' 40 pixels leave room for the 24-pixel checkbox plus a 16-pixel gap above the buttons.
        Dim btnY As Integer = chkY + 40

        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterScreen
        BackColor = formBack
        ' 46 is the 30-pixel buttons plus a 16-pixel bottom margin.
        ClientSize = New Size(width, btnY + 46)
        Text = "PC Sweeper"
        TopMost = True

        ' Message
        Dim lblMsg As New Label() With {
            .Text = message,
            .ForeColor = fgColor,
            .BackColor = formBack,
            .Font = msgFont,
            .Left = pad, .Top = pad, .Width = textWidth, .Height = textHeight,
            .TextAlign = align
        }
        Controls.Add(lblMsg)

        ' "Don't show this again"
        _chkDontShow = New CheckBox() With {
            .Text = "Don't show this again",
            .ForeColor = fgColor,
            .BackColor = formBack,
            .Left = pad, .Top = chkY,
            .Width = textWidth, .Height = 24
        }
        Controls.Add(_chkDontShow)

        ' Buttons: Yes / No
        Dim btnYes As New Button() With {
            .Text = "Yes",
            .ForeColor = fgColor,
            .BackColor = btnBack,
            .FlatStyle = FlatStyle.Flat,
            .Left = width - 190, .Top = btnY, .Width = 80, .Height = 30
        }
        btnYes.FlatAppearance.BorderColor = accent
        AddHandler btnYes.Click, Sub(s, e)
                                     _result = True
                                     Me.Close()
                                 End Sub
        Controls.Add(btnYes)

        Dim btnNo As New Button() With {
            .Text = "No",
            .ForeColor = fgColor,
            .BackColor = btnBack,
            .FlatStyle = FlatStyle.Flat,
            .Left = width - 100, .Top = btnY, .Width = 80, .Height = 30
        }
        btnNo.FlatAppearance.BorderColor = accent
        AddHandler btnNo.Click, Sub(s, e)
                                    _result = False
                                    Me.Close()
                                End Sub
        Controls.Add(btnNo)

        ' Escape = No, plus Enter = the prompt's default.
        AcceptButton = If(yesIsDefault, btnYes, btnNo)
        CancelButton = btnNo
        ' A safe-default No prompt must not land focus on Yes: an unlucky stray Enter
        ' would otherwise confirm what the user decided against.
        If Not yesIsDefault Then ActiveControl = btnNo
    End Sub

End Class
