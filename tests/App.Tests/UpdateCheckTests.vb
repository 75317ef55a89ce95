Imports System.Net

''' <summary>UpdateCheck.Run against a small local server.</summary>
Public Class UpdateCheckTests
    Implements IDisposable

    ''' <summary>
    ''' Files are keyed by the last segment of the request path only.
    ''' </summary>
    Private ReadOnly _files As New Dictionary(Of String, Byte())()
    ''' <summary>
    ''' Port 0 lets the system pick a free port, which is read back from LocalEndpoint below.
    ''' </summary>
    Private ReadOnly _listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
    Private ReadOnly _root As String

    ''' <summary>Answers GET and HEAD for the files in _files, 404 for others, until stopped.</summary>
    Public Sub New()
        _listener.Start()
        _root = $"http://127.0.0.1:{CType(_listener.LocalEndpoint, IPEndPoint).Port}/files/software/"
        Dim serve As New Threading.Thread(
            Sub()
                Try
                    Do
                        ' One request per connection: HTTP/1.0 with Content-Length, and the
                        ' connection closes when the Using ends.
                        Using client = _listener.AcceptTcpClient(), stream = client.GetStream()
                            Dim reader As New IO.StreamReader(stream)
                            ' The request line splits into method, path and protocol, so index 0
                            ' is GET or HEAD and index 1 is the path.
                            Dim request = reader.ReadLine().Split(" "c)
                            ' Headers are skipped up to the blank line. VB compares Nothing as
                            ' equal to "", so a client that closes early also ends the loop.
                            Do While reader.ReadLine() <> ""
                            Loop
                            Dim body As Byte() = Nothing
                            ' Any directory maps to the same names, so pcsweeper42.zip answers 404
                            ' until a test adds it.
                            Dim found = _files.TryGetValue(request(1).Split("/"c).Last(), body)
                            Dim head = System.Text.Encoding.ASCII.GetBytes(
                                If(found, "HTTP/1.0 200 OK", "HTTP/1.0 404 Not Found") & vbCrLf &
                                $"Content-Length: {If(found, body.Length, 0)}" & vbCrLf & vbCrLf)
                            stream.Write(head, 0, head.Length)
                            ' A HEAD reply carries the headers and length but never the body.
                            If found AndAlso request(0) <> "HEAD" Then stream.Write(body, 0, body.Length)
                        End Using
                    Loop
                Catch
                End Try
            End Sub) With {.IsBackground = True}
        ' A background thread cannot keep the test process alive. Once the listener stops,
        ' AcceptTcpClient throws and the empty Catch ends the loop.
        serve.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Stop()
    End Sub

    Private Shared Function Zip(ParamArray names As String()) As Byte()
        Using ms As New IO.MemoryStream()
            ' The archive must be disposed before ToArray so its central directory is written into
            ' the stream. The entries stay empty because UpdateCheck reads only their names.
            Using z As New IO.Compression.ZipArchive(ms, IO.Compression.ZipArchiveMode.Create)
                For Each n In names
                    z.CreateEntry(n)
                Next
            End Using
            Return ms.ToArray()
        End Using
    End Function

    <Fact>
    Public Sub A_newer_build_points_at_the_numbered_download_when_the_server_has_it()
        ' The numbered file is absent, so the HEAD request gets 404 and the outcome falls back to
        ' the plain address.
        _files("pcsweeper.zip") = Zip("PCSweeper.exe", "PCSweeper_Build_42.txt")
        Dim found = UpdateCheck.Run(_root & "pcsweeper.zip")
        Assert.False(found.Failed)
        Assert.Equal(42, found.ServerBuild)
        Assert.False(found.NumberedFileFound)
        Assert.Equal(_root & "pcsweeper.zip", found.DownloadUrl)
        ' The same bytes under the numbered name now answer HEAD with 200, so the numbered
        ' download is chosen.
        _files("pcsweeper42.zip") = _files("pcsweeper.zip")
        found = UpdateCheck.Run(_root & "pcsweeper.zip")
        Assert.True(found.NumberedFileFound)
        Assert.Equal(_root & "pcsweeper42.zip", found.DownloadUrl)
    End Sub

    <Fact>
    Public Sub Every_failure_is_an_outcome_with_an_UPD_code()
        Dim codes As New List(Of String)()
        ' Nothing leaves the dictionary empty, giving 404. The text bytes fail to open as a zip,
        ' giving UPD-ZIP. A zip without a marker gives UPD-NOBUILD. Each entry replaces the one
        ' before.
        For Each content In {Nothing, System.Text.Encoding.ASCII.GetBytes("not a zip"), Zip("PCSweeper.exe")}
            If content IsNot Nothing Then _files("pcsweeper.zip") = content
            Dim failed = UpdateCheck.Run(_root & "pcsweeper.zip")
            Assert.True(failed.Failed)
            Assert.NotEqual("", failed.ErrorText)
            Assert.NotEqual("", failed.Detail)
            codes.Add(failed.ErrorCode)
        Next
        ' With the listener stopped, the connection is refused and no HTTP response exists, which
        ' gives the network code.
        _listener.Stop()
        codes.Add(UpdateCheck.Run(_root & "pcsweeper.zip").ErrorCode)
        Assert.Equal({"UPD-HTTP-404", "UPD-ZIP", "UPD-NOBUILD", "UPD-NET-ConnectFailure"}, codes)
    End Sub

    <Fact>
    Public Sub A_copied_report_is_kept_from_the_clipboard_timer()
        ' The one-second timer would clear ordinary text within about two seconds, so the
        ' three-second wait below tests the exemption.
        Dim app = StartApp("IntervalSeconds=1", "ClearDelaySeconds=1")
        Try
            ' The constructor is not public, so reflection builds the dialog from its title,
            ' message, detail and a False flag.
            Dim dialog = Activator.CreateInstance(GetType(ErrorDialog), Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic,
                                                  Nothing, {"Check for Updates", "Could not check for updates.", "detail", False}, Nothing)
            Invoke(dialog, "OnCopy", Nothing, EventArgs.Empty)
            Assert.False(PumpUntil(Function() Not Clipboard.ContainsText(), 3000))
            ' The copied report starts with the dialog's title.
            Assert.StartsWith("Check for Updates", Clipboard.GetText())
        Finally
            StopApp(app)
        End Try
    End Sub

    <Fact>
    Public Sub Enter_closes_the_report_dialog_without_copying()
        ' The program runs first, as it does when the dialog opens: Mono posts WinForms callbacks to
        ' the thread that made the first control, and the dialog's own thread ends with it.
        Dim app = StartApp()
        Try
            Clipboard.SetDataObject("before", True)
            ' Keys go to the window under the pointer: the dialog, in the middle of the screen.
            Dim press = $"mousemove {Screen.PrimaryScreen.Bounds.Width \ 2} {Screen.PrimaryScreen.Bounds.Height \ 2} key "
            Dim keys = Task.Run(Sub()
                                    Threading.Thread.Sleep(1000)
                                    Process.Start("xdotool", press & "Return").WaitForExit()
                                    Threading.Thread.Sleep(3000)    ' Escape closes it if Enter did not
                                    Process.Start("xdotool", press & "Escape").WaitForExit()
                                End Sub)
            Dim shown = Stopwatch.StartNew()
            ' Display blocks until the dialog closes. Returning within 3.5 seconds shows Enter,
            ' sent after about one second, closed it before the Escape fallback at about four
            ' seconds.
            ErrorDialog.Display("Check for Updates", "Could not check for updates.", "detail")
            Assert.InRange(shown.ElapsedMilliseconds, 0, 3500)
            ' The clipboard still holding the earlier text shows Enter did not trigger Copy.
            Assert.Equal("before", Clipboard.GetText())
            ' Waiting here keeps the key task from outliving the test.
            keys.Wait()
        Finally
            StopApp(app)
        End Try
    End Sub
End Class
