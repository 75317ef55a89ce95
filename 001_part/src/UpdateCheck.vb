Imports System.IO.Compression
Imports System.Net

''' <summary>The values of AppSettings.UpdateCheckMode, in the order of UpdateCheckModeNames.</summary>
Friend Enum UpdateCheckMode
    StartOnly = 0
End Enum

''' <summary>What one update check found, or why it failed.</summary>
Friend Class UpdateCheckOutcome
    Public ErrorCode As String = ""
    Public ErrorText As String = ""
    Public Detail As String = ""
    Public ServerBuild As Integer = 0
    Public NumberedFileFound As Boolean = False
    Public DownloadUrl As String = ""

    ''' <summary>A check has failed once it has an error code.</summary>
    Public ReadOnly Property Failed As Boolean
        Get
            Return ErrorCode <> ""
        End Get
    End Property
End Class

''' <summary>
''' Looks on the server for the build posted there: the zip at the download address holds a build
''' marker, PCSweeper_Build_&lt;n&gt;.txt, beside PCSweeper.exe. Runs off the UI thread and never
''' throws: every failure comes back as an outcome with an UPD- error code.
''' </summary>
Friend Module UpdateCheck
    Private ReadOnly MarkerName As New System.Text.RegularExpressions.Regex("^PCSweeper_Build_(\d+)\.txt$",
            System.Text.RegularExpressions.RegexOptions.IgnoreCase)

    Public Function Run(url As String) As UpdateCheckOutcome
        Dim outcome As New UpdateCheckOutcome()
        Try
            Dim data() As Byte
            Using client As New WebClient()
                data = client.DownloadData(url)
            End Using
            Dim names As New List(Of String)()
            Using zip As New ZipArchive(New IO.MemoryStream(data), ZipArchiveMode.Read)
                For Each entry As ZipArchiveEntry In zip.Entries
                    names.Add(entry.FullName)
                    Dim m = MarkerName.Match(entry.Name)
                    If m.Success Then outcome.ServerBuild = CInt(m.Groups(1).Value)
                Next
            End Using
            If outcome.ServerBuild = 0 Then
                Return Fail(outcome, "UPD-NOBUILD", "The download on the server holds no build marker.",
                            url, "Entries: " & String.Join(", ", names))
            End If
        Catch ex As WebException
            Dim response = TryCast(ex.Response, HttpWebResponse)
            If response IsNot Nothing Then
                Return Fail(outcome, $"UPD-HTTP-{CInt(response.StatusCode)}",
                            $"The update server answered {CInt(response.StatusCode)} {response.StatusDescription}.", url, ex.ToString())
            End If
            Return Fail(outcome, $"UPD-NET-{ex.Status}", "Could not connect to the update server.", url, ex.ToString())
        Catch ex As IO.InvalidDataException
            Return Fail(outcome, "UPD-ZIP", "The download on the server is not a zip file.", url, ex.ToString())
        Catch ex As Exception
            Return Fail(outcome, $"UPD-EX-{ex.GetType().Name}", ex.Message, url, ex.ToString())
        End Try

        ' The build-numbered download is preferred where the server confirms it is there.
        Dim numbered As String = AppVersion.NumberedUrl(url, outcome.ServerBuild)
        Try
            Dim request = WebRequest.Create(numbered)
            request.Method = "HEAD"
            Using request.GetResponse()
            End Using
            outcome.NumberedFileFound = True
        Catch
        End Try
        outcome.DownloadUrl = If(outcome.NumberedFileFound, numbered, url)
        Return outcome
    End Function

    ''' <summary>The failed outcome; its detail names the address first.</summary>
    Private Function Fail(outcome As UpdateCheckOutcome, code As String, text As String, url As String, detail As String) As UpdateCheckOutcome
        outcome.ErrorCode = code
        outcome.ErrorText = text
        outcome.Detail = url & Environment.NewLine & detail
        Return outcome
    End Function
End Module
