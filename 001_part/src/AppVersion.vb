''' <summary>
''' The version and build as shown to the user, and the build-numbered form of a download address.
''' </summary>
Friend Module AppVersion
    ''' <summary>The label in the menu heading, the splash and About screens and error reports.</summary>
    Public Function GetVersionLabel() As String
        Return $"v.1.0 (Build {BuildInfo.Number})"
    End Function

    ''' <summary>
    ''' The same address with the build before the file's extension: pcsweeper.zip and 29 give
    ''' pcsweeper29.zip. A file name without an extension gets the build at its end.
    ''' </summary>
    Public Function NumberedUrl(url As String, build As Integer) As String
        Dim dot As Integer = url.LastIndexOf("."c)
        If dot <= url.LastIndexOf("/"c) Then Return url & build.ToString()
        Return url.Insert(dot, build.ToString())
    End Function
End Module
