''' <summary>Opens web pages and mailto: addresses with the user's default program.</summary>
Friend Module Links
    ''' <summary>
    ''' Shell execution first; where the shell cannot open an address (Mono), xdg-open is handed
    ''' it. A failure of both is reported.
    ''' </summary>
    Public Sub Open(url As String)
        Try
            Process.Start(New ProcessStartInfo(url) With {.UseShellExecute = True})
        Catch
            Try
                Process.Start("xdg-open", """" & url & """")
            Catch ex As Exception
                ErrorDialog.Display("PC Sweeper", "Could not open " & url, ex.ToString(), True)
            End Try
        End Try
    End Sub
End Module
