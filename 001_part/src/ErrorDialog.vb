' Shows an error or warning dialog with the message, an optional detail box and a button that
' copies a plain-text report. Display is the entry point. It builds the dialog on the calling
' thread when that thread is STA, and otherwise on a new STA thread that it waits for. If either
' path throws, it falls back to a MessageBox with the same report. BuildCopyText composes that
' report for both the dialog and the fallback, and it reads the shared ProductLine.
Imports System.Text
Imports System.Threading

Friend Class ErrorDialog

    ''' <summary>
    ''' Built once in the constructor, so every copy gives identical text, including the same
    ''' timestamp.
    ''' </summary>
    Private ReadOnly _copyText As String

    ''' <summary>
    ''' Also acts as a marker: a detail that already contains it gets no extra footer line.
    ''' </summary>
    Public Shared ProductLine As String = "PC Sweeper"
    ''' <summary>
    ''' Called with the copied text only after the clipboard write has succeeded.
    ''' </summary>
    Public Shared AfterCopy As Action(Of String) = Nothing

    Public Shared Sub Display(title As String, message As String, Optional detail As String = "", Optional isError As Boolean = False)
        ' Normalised here because BuildCopyText calls detail.Contains and would fail on Nothing.
        If detail Is Nothing Then detail = ""
        Try
            If Thread.CurrentThread.GetApartmentState() = ApartmentState.STA Then
                Using dlg As New ErrorDialog(title, message, detail, isError)
                    dlg.ShowDialog()
                End Using
            Else
                ' Marshal to an STA thread.
                Dim showOk As Boolean = False
                ' showOk stays False unless the dialog closes normally; Join ensures it is read
                ' only after the thread ends.
                Dim t As New Thread(Sub()
                                        Try
                                            Using dlg As New ErrorDialog(title, message, detail, isError)
                                                dlg.ShowDialog()
                                            End Using
                                            showOk = True
                                        Catch
                                            showOk = False
                                        End Try
                                    End Sub)
                t.SetApartmentState(ApartmentState.STA)
                t.Start()
                t.Join()
                ' Rethrowing sends a failure on the helper thread into the outer Catch, so the
                ' MessageBox fallback still runs.
                If Not showOk Then Throw New InvalidOperationException()
            End If
        Catch
            MessageBox.Show(BuildCopyText(title, message, detail), title, MessageBoxButtons.OK,
                            If(isError, MessageBoxIcon.Error, MessageBoxIcon.Warning))
        End Try
    End Sub

    Friend Shared Function BuildCopyText(title As String, message As String, detail As String) As String
        Dim sb As New StringBuilder()
        sb.AppendLine(title)
        sb.AppendLine()
        sb.AppendLine(message.Trim())
        If detail <> "" Then
            sb.AppendLine()
            sb.AppendLine(detail.Trim())
        End If
        ' An empty detail never contains the marker, so the footer is added in that case.
        If Not detail.Contains(ProductLine) Then
            sb.AppendLine()
            sb.AppendLine($"{ProductLine}; {Environment.OSVersion.VersionString}; {DateTime.UtcNow:yyyy-MM-dd HH:mm:ss} UTC")
        End If
        ' The first Replace turns CRLF into LF, and the second turns every LF into CRLF, so mixed
        ' endings never double. For example, "a\r\nb\nc" becomes "a\nb\nc" and then "a\r\nb\r\nc".
        ' TrimEnd drops the trailing newline left by AppendLine.
        Return sb.ToString().TrimEnd().Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)
    End Function

    Private Sub New(title As String, message As String, detail As String, isError As Boolean)
        _copyText = BuildCopyText(title, message, detail)

        Text = title
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False : MinimizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        TopMost = True
        Font = New Font("Segoe UI", 9.5F)

        Dim pad As Integer = 18
        Const iconSize As Integer = 32
        Dim msgLeft As Integer = pad + iconSize + 14
        ' With a detail box the dialog is widened to leave room for it.
        Dim clientW As Integer = If(detail <> "", 580, 470)
        ClientSize = New Size(clientW, 120)

        Dim pic As New PictureBox() With {
            .Image = If(isError, SystemIcons.Error, SystemIcons.Warning).ToBitmap(),
            .SizeMode = PictureBoxSizeMode.AutoSize,
            .Left = pad, .Top = pad
        }
        Controls.Add(pic)

        Dim msgW As Integer = clientW - msgLeft - pad
        Dim lbl As New Label() With {
            .Text = message.Trim(), .Font = Font,
            .Left = msgLeft, .Top = pad, .AutoSize = False
        }
        ' Measuring at a fixed width with unbounded height gives the wrapped height; 6 px are
        ' added as slack.
        Dim measure As Size = TextRenderer.MeasureText(lbl.Text, lbl.Font, New Size(msgW, Integer.MaxValue),
                                                       TextFormatFlags.WordBreak Or TextFormatFlags.TextBoxControl)
        lbl.Size = New Size(msgW, measure.Height + 6)
        Controls.Add(lbl)

        ' Starts below whichever is lower, the label or the icon. For example, a label ending at
        ' 41 against an icon ending at 50 gives y = 64.
        Dim y As Integer = Math.Max(lbl.Bottom, pad + iconSize) + 14
        If detail <> "" Then
            Dim box As New TextBox() With {
                .Multiline = True, .ReadOnly = True, .WordWrap = True,
                .ScrollBars = ScrollBars.Vertical,
                .Font = New Font("Consolas", 9.0F),
                .BackColor = SystemColors.Window,
                .Text = detail.Trim().Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf),
                .Left = pad, .Top = y, .Width = clientW - pad * 2, .Height = 170,
                .TabStop = False
            }
            Controls.Add(box)
            y += 170 + 14
        End If

        Dim btnOk As New Button() With {.Text = "OK", .Width = 90, .Height = 28, .Left = clientW - pad - 90, .Top = y}
        AddHandler btnOk.Click, Sub() Me.Close()

        ' Placed 8 px left of OK on the same row.
        _btnCopy = New Button() With {.Text = "Copy to Clipboard", .Width = 150, .Height = 28,
                                      .Left = btnOk.Left - 150 - 8, .Top = y}
        AddHandler _btnCopy.Click, AddressOf OnCopy

        Controls.Add(_btnCopy)
        Controls.Add(btnOk)
        ' With Enter and Esc both mapped to OK, either key closes the dialog.
        AcceptButton = btnOk
        CancelButton = btnOk
        ' Focus starts on OK: a focused Copy button would take the Enter itself.
        ActiveControl = btnOk
        ' The final height is the button row at y, plus 28 px for the buttons and a 16 px bottom
        ' margin.
        ClientSize = New Size(clientW, y + 28 + 16)
    End Sub

    Private Sub OnCopy(sender As Object, e As EventArgs)
        Try
            ' A plain string, as in TrayApp.StripClipboardToPlainText (Mono's SetText breaks later reads).
            Clipboard.SetDataObject(_copyText, True)
            ' The button caption is the only feedback that the copy worked.
            _btnCopy.Text = "Copied"
            AfterCopy?.Invoke(_copyText)
        Catch
            ' Any clipboard exception is reported on the button instead of escaping the click
            ' handler.
            _btnCopy.Text = "Could not copy"
        End Try
    End Sub
End Class
