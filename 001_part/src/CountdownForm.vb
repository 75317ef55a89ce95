Imports System.IO
Imports System.Media

''' <summary>
''' Pre-clear countdown popup with a synthesized tick beep.
'''
''' The click sound is generated here as a 16-bit PCM WAV in memory and
''' played with System.Media.SoundPlayer.
''' </summary>
Partial Friend Class CountdownForm

    ''' <summary>
    ''' Seconds still to show. OnTick lowers it by one, and StartSound uses it as the number of
    ''' clicks to render.
    ''' </summary>
    Private _remaining As Integer
    Private _cancelled As Boolean = False
    Private _message As String

    ''' <summary>
    ''' Optional per-second tick sound during the countdown.
    ''' </summary>
    Public Property BeepEachSecond As Boolean = False

    ''' <summary>Base tone used for most seconds of the countdown (Hz).</summary>
    Private Const ToneHz As Integer = 880
    ''' <summary>Higher tone used for the final second (Hz).</summary>
    Private Const LastToneHz As Integer = 1320
    ''' <summary>Duration of one click's tone, in milliseconds.</summary>
    Private Const ToneMs As Integer = 100
    ''' <summary>Fade-in / fade-out window at each click's edges, in milliseconds.</summary>
    Private Const FadeMs As Integer = 5
    ''' <summary>
    ''' Silent lead-in before the first click, in milliseconds. Leaving the
    ''' output device idle for this long before audio begins lets USB DAC / AVR
    ''' stacks finish waking the device enough that the leading edge of the
    ''' first click is not clipped.
    ''' </summary>
    Friend Const LeadInMs As Integer = 250
    ''' <summary>WAV sample rate, in Hz.</summary>
    Private Const SampleRate As Integer = 22050
    ''' <summary>Peak amplitude of the rendered waveform (0.0 - 1.0).</summary>
    Private Const Loudness As Double = 0.35

    Private _player As SoundPlayer = Nothing
    ''' <summary>
    ''' Guards StopSound, so the calls from both OnFormClosed and Dispose stop and release the
    ''' player only once.
    ''' </summary>
    Private _soundOn As Boolean = False

    ''' <summary>
    ''' Test seam. Null in production. When a test sets it, the countdown
    ''' publishes a short tag for every sound transition instead of synthesizing
    ''' and playing audio.
    ''' </summary>
    Friend Shared SoundHook As Action(Of String) = Nothing

    Public ReadOnly Property Cancelled As Boolean
        Get
            Return _cancelled
        End Get
    End Property

    ''' <summary>
    ''' Builds the in-memory WAV bytes for the countdown: one short tone per
    ''' second, with the final click higher in pitch so the finish is clearly
    ''' emphasized.
    ''' </summary>
    Friend Shared Function BuildCountdownWav(seconds As Integer) As Byte()
        ' At least one click is always rendered, so zero or negative input still gives a valid
        ' WAV.
        seconds = Math.Max(1, seconds)
        ' Length of one click in samples: 100 ms at 22050 Hz is 2205 samples, matching ToneMs.
        Dim toneSamples As Integer = 2205
        ' About 5 ms at 22050 Hz, matching FadeMs.
        Dim fadeSamples As Integer = 110
        ' 250 ms of silence at 22050 Hz is 5512 samples, matching LeadInMs.
        Dim toneStart As Integer = 5512                                ' 250 ms lead-in
        ' About 50 ms of silence after the last click, so the last click ends before the data
        ' does.
        Dim tail As Integer = 1102
        ' For 3 seconds this is 5512 + 44100 + 2205 + 1102 = 52919 samples, about 2.4 s.
        Dim total As Integer = toneStart + SampleRate * (seconds - 1) + toneSamples + tail

        Dim pcm(total - 1) As Short
        For s As Integer = 0 To seconds - 1
            Dim freq As Double = If(s = seconds - 1, LastToneHz, ToneHz)
            ' Clicks are one second apart. Click s starts at sample 5512 + 22050*s, so the last
            ' one still fits within total.
            Dim start As Integer = toneStart + SampleRate * s
            For i As Integer = 0 To toneSamples - 1
                ' Linear ramp over the first and last 110 samples of each click. For example, at i
                ' = 55 the gain is 0.5. In the middle it is capped at 1.
                Dim env As Double = Math.Min(1.0, Math.Min(i, toneSamples - 1 - i) / Math.Max(1, fadeSamples))
                ' Peak is 0.35 * 32767, about 11468, so CShort cannot overflow.
                pcm(start + i) = CShort(Math.Sin(2.0 * Math.PI * freq * i / SampleRate) * env * Loudness * 32767.0)
            Next
        Next

        Using ms As New MemoryStream()
            Using bw As New BinaryWriter(ms)
                ' Mono 16-bit audio, so each sample takes two bytes.
                Dim dataBytes As Integer = total * 2
                bw.Write(System.Text.Encoding.ASCII.GetBytes("RIFF"))
                ' The RIFF size excludes the 8-byte "RIFF" tag and size field. 36 is the rest of
                ' the 44-byte header.
                bw.Write(36 + dataBytes)
                bw.Write(System.Text.Encoding.ASCII.GetBytes("WAVEfmt "))
                bw.Write(16)
                ' Format tag 1 is uncompressed PCM. The next value is the channel count, 1.
                bw.Write(CShort(1))
                bw.Write(CShort(1))
                bw.Write(SampleRate)
                ' Byte rate: 22050 samples/s * 2 bytes = 44100. It must be changed along with
                ' SampleRate or the sample width.
                bw.Write(44100)
                ' Block align, two bytes per mono 16-bit frame.
                bw.Write(CShort(2))
                bw.Write(CShort(16))
                bw.Write(System.Text.Encoding.ASCII.GetBytes("data"))
                bw.Write(dataBytes)
                For Each sample As Short In pcm
                    bw.Write(sample)
                Next
                bw.Flush()
                Return ms.ToArray()
            End Using
        End Using
    End Function

    Private Sub StartSound()
        ' Nothing plays unless ticking is enabled and at least one second remains.
        If Not (BeepEachSecond AndAlso _remaining > 0) Then Return
        _timer.Stop()
        ' The first tick comes 250 ms later to allow for the WAV's silent lead-in. OnTick restores
        ' 1000 ms afterwards.
        _timer.Interval = 1250
        _timer.Start()
        _soundOn = True
        ' With a hook set, no audio is built or played. Only the tag is published.
        If SoundHook IsNot Nothing Then
            SoundHook.Invoke("play " & _remaining.ToString())
            Return
        End If
        ' A playback failure is ignored, so the countdown runs on silently.
        Try
            _player = New SoundPlayer(New MemoryStream(BuildCountdownWav(_remaining)))
            _player.Play()
        Catch
        End Try
    End Sub

    Private Sub StopSound()
        If Not _soundOn Then Return
        _soundOn = False
        If SoundHook IsNot Nothing Then
            ' The hook also gets "stop", and _player stays Nothing in that case.
            SoundHook.Invoke("stop")                    ' cancel / close: no more clicks
        End If
        Try
            If _player IsNot Nothing Then
                _player.Stop()
                _player.Dispose()
                _player = Nothing
            End If
        Catch
        End Try
    End Sub

    ''' <param name="seconds">Countdown length in seconds.</param>
    ''' <param name="themeMode">Theme selector passed to the popup palette.</param>
    ''' <param name="message">Status text. Defaults to "Cleaning clipboard in:".</param>
    Public Sub New(seconds As Integer, themeMode As Integer,
                   Optional message As String = "Cleaning clipboard in:")
        MyBase.New()
        _remaining = seconds
        _message = message
        BuildUI(themeMode)
        ' Placement is repeated in OnShown, so this first call only gives a starting position
        ' before the form appears.
        PositionNearTray()
    End Sub

    ''' <summary>Builds every child control.</summary>
    Private Sub BuildUI(themeMode As Integer)
        Dim palette As PopupPalette = PopupPalette.ForTheme(themeMode)
        Dim back As Color = palette.Back
        Dim fore As Color = palette.Fore
        Dim btnBack As Color = palette.ButtonBack
        Dim accent As Color = palette.Accent

        Me.FormBorderStyle = FormBorderStyle.None
        Me.BackColor = back
        Me.Size = New Size(260, 100)
        Me.TopMost = True
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.Manual
        Me.DoubleBuffered = True

        ' Subtle accent-colored outline, rather than the default thick dark 3D
        ' edges. Drawn over the client edge for a clean single-pixel frame.
        AddHandler Me.Paint, Sub(s, e)
                                 Using pen As New Pen(accent, 1.5F)
                                     e.Graphics.DrawRectangle(pen, 0, 0, Me.Width - 1, Me.Height - 1)
                                 End Using
                             End Sub

        _lblMessage = New Label With {
            .Text = _message,
            .ForeColor = fore,
            .BackColor = back,
            .Font = New Font("Segoe UI", 9.0F),
            .Left = 12, .Top = 12, .Width = 236, .Height = 20,
            .TextAlign = ContentAlignment.MiddleLeft
        }
        Me.Controls.Add(_lblMessage)

        _lblCount = New Label With {
            .Text = $"{_remaining}s",
            .ForeColor = accent,
            .BackColor = back,
            .Font = New Font("Segoe UI", 22.0F, FontStyle.Bold),
            .Left = 12, .Top = 30, .Width = 80, .Height = 44,
            .TextAlign = ContentAlignment.MiddleLeft
        }
        Me.Controls.Add(_lblCount)

        _btnCancel = New Button With {
            .Text = "Cancel",
            .ForeColor = fore,
            .BackColor = btnBack,
            .FlatStyle = FlatStyle.Flat,
            .Left = 164, .Top = 34, .Width = 80, .Height = 30,
            .Font = New Font("Segoe UI", 9.0F)
        }
        _btnCancel.FlatAppearance.BorderColor = accent
        AddHandler _btnCancel.Click, AddressOf OnCancel
        Me.Controls.Add(_btnCancel)

        _timer = New Timer With {.Interval = 1000}
        AddHandler _timer.Tick, AddressOf OnTick
        _timer.Start()
    End Sub

    Private Sub OnTick(sender As Object, e As EventArgs)
        ' Reset the interval every tick so a per-second tick click that
        ' extended the interval (StartSound) does not stretch the countdown.
        _timer.Interval = 1000
        _remaining -= 1
        _lblCount.Text = $"{_remaining}s"
        ' A countdown started at zero or below also ends here on the first tick, with OK.
        If _remaining <= 0 Then
            _timer.Stop()
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub

    Private Sub OnCancel(sender As Object, e As EventArgs)
        ' Only this path sets Cancelled. Closing the form any other way leaves it False.
        _cancelled = True
        _timer.Stop()
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub PositionNearTray()
        Dim area As Rectangle = Screen.PrimaryScreen.WorkingArea
        ' The 12-pixel margin keeps the popup off the taskbar edge, at the bottom right of the
        ' primary screen's working area.
        Me.Left = area.Right - Me.Width - 12
        Me.Top = area.Bottom - Me.Height - 12
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        PositionNearTray()
        ' Sound starts only once the form is visible, so the first click does not come before the
        ' popup.
        StartSound()
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' Sound is stopped before base closing runs, so no clicks continue after either cancel or
        ' completion.
        StopSound()
        MyBase.OnFormClosed(e)
    End Sub

End Class
