' Stand-in for the part of Windows' WinRT API that PC Sweeper's ClipboardHistory.vb reaches by
' name: the clipboard history (Win+V) of Windows.ApplicationModel.DataTransfer.Clipboard, and the
' Windows.Foundation interfaces it waits on. Mono finds it as the assembly named Windows in the
' program's folder.
'
' The history is a plain text file: $PCSWEEPER_CLIPBOARD_HISTORY, or by default
' ~/.local/share/pcsweeper/clipboard-history.txt. One item a line; a pinned item starts with
' "[pinned] ". History counts as turned on while the file exists.

Namespace Windows.Foundation
    Public Enum AsyncStatus
        Started = 0
        Completed = 1
        Canceled = 2
        [Error] = 3
    End Enum

    Public Interface IAsyncInfo
        ReadOnly Property Status As AsyncStatus
    End Interface

    Public Interface IAsyncOperation(Of TResult)
        Inherits IAsyncInfo
        Function GetResults() As TResult
    End Interface
End Namespace

Namespace Windows.ApplicationModel.DataTransfer
    Public Enum ClipboardHistoryItemsResultStatus
        Success = 0
        AccessDenied = 1
        ClipboardHistoryDisabled = 2
    End Enum

    ''' <summary>One line of the history file.</summary>
    Public NotInheritable Class ClipboardHistoryItem
        Friend ReadOnly Line As String

        Friend Sub New(line As String)
            Me.Line = line
        End Sub
    End Class

    Public NotInheritable Class ClipboardHistoryItemsResult
        Friend Sub New(status As ClipboardHistoryItemsResultStatus, items As IReadOnlyList(Of ClipboardHistoryItem))
            Me.Status = status
            Me.Items = items
        End Sub

        Public ReadOnly Property Status As ClipboardHistoryItemsResultStatus
        Public ReadOnly Property Items As IReadOnlyList(Of ClipboardHistoryItem)
    End Class

    ''' <summary>An operation whose result is ready when it is handed out.</summary>
    Friend NotInheritable Class CompletedOperation(Of TResult)
        Implements Windows.Foundation.IAsyncOperation(Of TResult)

        Private ReadOnly _result As TResult

        Friend Sub New(result As TResult)
            _result = result
        End Sub

        Public ReadOnly Property Status As Windows.Foundation.AsyncStatus Implements Windows.Foundation.IAsyncInfo.Status
            Get
                Return Windows.Foundation.AsyncStatus.Completed
            End Get
        End Property

        Public Function GetResults() As TResult Implements Windows.Foundation.IAsyncOperation(Of TResult).GetResults
            Return _result
        End Function
    End Class

    Public NotInheritable Class Clipboard
        Private Const PinnedMark As String = "[pinned] "

        Private Shared Function HistoryPath() As String
            Dim configured As String = Environment.GetEnvironmentVariable("PCSWEEPER_CLIPBOARD_HISTORY")
            If Not String.IsNullOrEmpty(configured) Then Return configured
            Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile),
                                   ".local", "share", "pcsweeper", "clipboard-history.txt")
        End Function

        Public Shared Function IsHistoryEnabled() As Boolean
            Return IO.File.Exists(HistoryPath())
        End Function

        ''' <summary>Removes every item that is not pinned; a file that can't be rewritten throws.</summary>
        Public Shared Function ClearHistory() As Boolean
            Dim path As String = HistoryPath()
            IO.File.WriteAllLines(path, IO.File.ReadAllLines(path).Where(Function(l) l.StartsWith(PinnedMark)).ToArray())
            Return True
        End Function

        Public Shared Function GetHistoryItemsAsync() As Windows.Foundation.IAsyncOperation(Of ClipboardHistoryItemsResult)
            Dim result As ClipboardHistoryItemsResult
            If IsHistoryEnabled() Then
                result = New ClipboardHistoryItemsResult(ClipboardHistoryItemsResultStatus.Success,
                    IO.File.ReadAllLines(HistoryPath()).Select(Function(l) New ClipboardHistoryItem(l)).ToList())
            Else
                result = New ClipboardHistoryItemsResult(ClipboardHistoryItemsResultStatus.ClipboardHistoryDisabled,
                                                         New List(Of ClipboardHistoryItem)())
            End If
            Return New CompletedOperation(Of ClipboardHistoryItemsResult)(result)
        End Function

        ''' <summary>Removes the item's line; False when it is no longer there.</summary>
        Public Shared Function DeleteItemFromHistory(item As ClipboardHistoryItem) As Boolean
            Dim path As String = HistoryPath()
            If Not IO.File.Exists(path) Then Return False
            Dim lines As List(Of String) = IO.File.ReadAllLines(path).ToList()
            If Not lines.Remove(item.Line) Then Return False
            IO.File.WriteAllLines(path, lines)
            Return True
        End Function
    End Class
End Namespace
