''' <summary>
''' Holds the build number as a compile-time constant.
''' </summary>
Friend Module BuildInfo
    Public Const Number As Integer = 41
End Module
