''' <summary>Outcome of one history-file pass (wipe + removal + summary).</summary>
Friend Class HistoryOutcome
    ''' <summary>
    ''' All fields hold neutral defaults until a history pass sets them.
    ''' </summary>
    Public Attempted As Boolean = False
    Public Failed As Boolean = False
    Public ErrorText As String = ""
    Public Detail As String = ""
    Public LeftAfterClear As Integer = 0
    Public Removed As Integer = 0
End Class
