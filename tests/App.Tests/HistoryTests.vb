''' <summary>Clearing the clipboard history (Win+V) through its stand-in, a history file.</summary>
Public Class HistoryTests
    Implements IDisposable

    ''' <summary>
    ''' A new temporary file name for every instance, so each test works on a history file of its
    ''' own.
    ''' </summary>
    Private ReadOnly _history As String = IO.Path.Combine(IO.Path.GetTempPath(), "pcs-history-" & Guid.NewGuid().ToString("N") & ".txt")

    Public Sub New()
        ' The variable is set before any app starts, so every Clipboard call in the test reads
        ' this file; the three lines put one pinned item between two plain ones.
        Environment.SetEnvironmentVariable("PCSWEEPER_CLIPBOARD_HISTORY", _history)
        IO.File.WriteAllLines(_history, {"one", "[pinned] two", "three"})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Clearing the variable sends later code back to the default history path under the user
        ' profile.
        Environment.SetEnvironmentVariable("PCSWEEPER_CLIPBOARD_HISTORY", Nothing)
    End Sub

    ''' <summary>
    ''' Starts the app with any extra ini lines and runs Clear Now as the menu does. It then waits
    ''' up to five seconds for _historyBusy to fall, so the rewrite has finished before the file is
    ''' read back.
    ''' </summary>
    Private Function ClearNow(ParamArray iniLines As String()) As String()
        Dim app = StartApp(iniLines)
        Try
            Invoke(app, "OnClearNow", Nothing, EventArgs.Empty)
            PumpUntil(Function() Not CBool(Field(app, "_historyBusy")), 5000)
        Finally
            StopApp(app)
        End Try
        ' Returning Nothing for a missing file, rather than an empty array, lets the last test
        ' tell a deleted history from an emptied one.
        Return If(IO.File.Exists(_history), IO.File.ReadAllLines(_history), Nothing)
    End Function

    <Fact>
    Public Sub ClearClipboardNow_leaves_only_the_pinned_items()
        Assert.True(ClipboardHistory.IsSupported())
        Assert.Equal({"[pinned] two"}, ClearNow())
    End Sub

    <Fact>
    Public Sub Without_keep_pinned_nothing_is_left()
        Assert.Empty(ClearNow("KeepPinnedItems=False"))
    End Sub

    <Fact>
    Public Sub History_that_is_off_or_not_wanted_is_left_alone()
        Assert.Equal({"one", "[pinned] two", "three"}, ClearNow("ClearHistory=False"))
        IO.File.Delete(_history)
        ' With the file deleted, Clear is expected to make no attempt, and the ClearNow that
        ' follows must not create the file again.
        Dim outcome = ClipboardHistory.Clear(False)
        Assert.False(outcome.Attempted)
        Assert.Null(ClearNow())
    End Sub

    <Fact>
    Public Sub A_history_that_cannot_be_rewritten_is_a_failure_with_its_detail()
        ' The file stays open for reading with only reads shared, so the rewrite inside
        ' ClearHistory is expected to fail, and the IOException must reach the outcome's Detail.
        Using IO.File.Open(_history, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            Dim outcome = ClipboardHistory.Clear(True)
            Assert.True(outcome.Attempted AndAlso outcome.Failed)
            Assert.NotEqual("", outcome.ErrorText)
            Assert.Contains("IOException", outcome.Detail)
        End Using
    End Sub
End Class
