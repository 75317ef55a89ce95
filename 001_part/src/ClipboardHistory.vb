Option Strict On
Option Explicit On
Option Infer Off
Imports System.Reflection
Imports System.Text

''' <summary>
''' Empties the Windows clipboard history through the operating system's own control.
'''
''' The control lives in Windows.ApplicationModel.DataTransfer, a WinRT namespace that is
''' reached by reflection: it exists only on Windows 10 1809 and later, so it cannot be
''' named directly and still let the program start on older Windows. It is also
''' asynchronous, runs on a thread in a single-threaded apartment, and returns its results
''' through the AsTask bridge in the framework. Every failure is recorded so it can be
''' attached to an error report instead of surfacing as an exception.
''' </summary>
Module ClipboardHistory

    Private Const ClipboardName As String = "Windows.ApplicationModel.DataTransfer.Clipboard"
    Private Const ResultName As String = "Windows.ApplicationModel.DataTransfer.ClipboardHistoryItemsResult"

    ''' <summary>
    ''' Guards both the one-time type lookup and the one-time creation of the worker thread.
    ''' </summary>
    Private ReadOnly _gate As New Object
    Private _looked As Boolean
    Private _clipboard As Type

    ''' <summary>
    ''' Forces the answer during tests; Nothing leaves the capability check to Windows.
    ''' </summary>
    Friend TestSupported As Boolean?

    ''' <summary>The WinRT control needs a single-threaded apartment, so the clear is run on a single background thread kept for the program's whole life rather than a fresh one each time.</summary>
    Private ReadOnly _jobs As New System.Collections.Concurrent.BlockingCollection(Of Action)
    Private _worker As System.Threading.Thread

    Private Function WinRtType(ByVal fullName As String) As Type
        ' Each assembly name is tried in this order, and the first one that resolves the type
        ' wins.
        For Each assemblyName As String In {
            "Windows.ApplicationModel.DataTransfer", "Windows.Foundation", "Windows"}
            ' A failure on one name is swallowed so the next name is still tried.
            Try
                ' The project has no Windows SDK reference, so every WinRT type is
                ' reached by name: the runtime loads it from winmd metadata.
                Dim found As Type = System.Type.GetType(
                    $"{fullName}, {assemblyName}, ContentType=WindowsRuntime", False)
                If found IsNot Nothing Then Return found
            Catch
            End Try
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The Clipboard class, or Nothing on a version of Windows that has no clipboard
    ''' history to clear.
    ''' </summary>
    Private Function ClipboardType() As Type
        SyncLock _gate
            If Not _looked Then
                ' This is set before the lookup, so a lookup that throws or finds nothing is never
                ' retried and Nothing stays cached for the life of the process.
                _looked = True
                Try
                    Dim found As Type = WinRtType(ClipboardName)
                    ' This checks for the same parameterless ClearHistory that Clear invokes, so
                    ' IsSupported only reports True when that call can be made.
                    If found IsNot Nothing AndAlso found.GetMethod("ClearHistory", Type.EmptyTypes) IsNot Nothing Then _clipboard = found
                Catch
                End Try
            End If
            Return _clipboard
        End SyncLock
    End Function

    ''' <summary>
    ''' Whether this version of Windows has a class that can clear the clipboard history.
    ''' </summary>
    Public Function IsSupported() As Boolean
        ' The test override is checked before Windows is asked at all.
        If TestSupported IsNot Nothing Then Return TestSupported.Value
        Return ClipboardType() IsNot Nothing
    End Function

    ''' <summary>
    ''' Runs Clear on the background thread; see the comment on _jobs for why not another
    ''' thread.
    ''' </summary>
    Public Function ClearAsync(ByVal keepPinned As Boolean) As Task(Of HistoryOutcome)
        ' Every outcome, including a failure to queue the job, reaches the caller through this
        ' task rather than as a thrown exception.
        Dim done As New TaskCompletionSource(Of HistoryOutcome)()
        Try
            SyncLock _gate
                ' The thread is created on the first call only, and later calls reuse it.
                If _worker Is Nothing Then
                    _worker = New System.Threading.Thread(
                        Sub()
                            ' CompleteAdding is never called here, so this loop blocks waiting for
                            ' jobs for the life of the process. Jobs run one at a time in the
                            ' order they were added.
                            For Each job As Action In _jobs.GetConsumingEnumerable()
                                job()
                            Next
                        End Sub)
                    ' The apartment state has to be set before Start. It cannot be changed once
                    ' the thread runs.
                    _worker.SetApartmentState(System.Threading.ApartmentState.STA)
                    ' As a background thread it does not keep the process alive at exit.
                    _worker.IsBackground = True
                    _worker.Name = "PC Sweeper clipboard history"
                    _worker.Start()
                End If
            End SyncLock
            _jobs.Add(Sub()
                          Try
                              ' Clear records its own failures in the outcome, so this catch only
                              ' covers anything that escapes it.
                              done.TrySetResult(Clear(keepPinned))
                          Catch ex As Exception
                              done.TrySetException(ex)
                          End Try
                      End Sub)
        Catch ex As Exception
            done.TrySetException(ex)
        End Try
        Return done.Task
    End Function

    ''' <summary>
    ''' The real Windows version from the registry - the product name, the release name
    ''' and the build. Attached to a failure report and never cached.
    ''' </summary>
    Private Function RealWindowsVersion() As String
        Try
            Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion")
                If key Is Nothing Then Return "unknown"
                ' When DisplayVersion is missing, ReleaseId is used instead, and an empty string
                ' if neither exists.
                Return $"{key.GetValue("ProductName", "Windows")} {key.GetValue("DisplayVersion", key.GetValue("ReleaseId", ""))} " &
                       $"build {key.GetValue("CurrentBuildNumber", "?")}.{key.GetValue("UBR", "0")}"
            End Using
        Catch
            Return "unknown"
        End Try
    End Function

    Public Function Clear(ByVal keepPinned As Boolean) As HistoryOutcome
        Dim result As New HistoryOutcome()
        Dim log As New StringBuilder()
        log.AppendLine("Clear clipboard history; keep pinned items = " & keepPinned.ToString())
        Try
            Dim clip As Type = ClipboardType()
            If clip Is Nothing Then
                log.AppendLine("  This version of Windows has no clipboard history to clear.")
            Else
                ' If IsHistoryEnabled cannot be found, history is assumed to be on and the clear
                ' is still tried.
                Dim enabled As Boolean = True
                Dim isEnabled As MethodInfo = clip.GetMethod("IsHistoryEnabled", Type.EmptyTypes)
                If isEnabled IsNot Nothing Then enabled = CBool(isEnabled.Invoke(Nothing, Nothing))
                log.AppendLine("  Clipboard history turned on in Windows: " & enabled.ToString())

                ' When history is off, nothing is attempted and the outcome is neither attempted
                ' nor failed.
                If enabled Then
                    result.Attempted = True
                    Dim cleared As Boolean = CBool(clip.GetMethod("ClearHistory", Type.EmptyTypes).Invoke(Nothing, Nothing))
                    log.AppendLine("  ClearHistory returned " & cleared.ToString())
                    If Not cleared Then
                        result.Failed = True
                        result.ErrorText = "Windows reported that it did not clear the clipboard history."
                    End If

                    ' This runs even when ClearHistory returned False. Fail keeps the first
                    ' ErrorText, so that earlier message is not replaced.
                    If Not keepPinned Then RemoveWhatIsLeft(clip, result, log)
                End If
            End If
        Catch ex As Exception
            result.Attempted = True
            result.Failed = True
            ' Reflection wraps the Windows exception in a TargetInvocationException, so the
            ' innermost one carries the real message and HResult.
            Dim root As Exception = Innermost(ex)
            result.ErrorText = root.Message
            ' X8 prints the HResult as eight hex digits, so -2147467259 appears as 0x80004005.
            log.AppendLine($"  {root.GetType().FullName} (0x{root.HResult:X8}): {root.Message}")
        End Try
        If result.Failed Then
            log.AppendLine($"PC Sweeper {AppVersion.GetVersionLabel()}; {RealWindowsVersion()}; CLR {Environment.Version}; " &
                            $"{If(Environment.Is64BitProcess, "64", "32")}-bit process; " &
                            $"{Threading.Thread.CurrentThread.GetApartmentState()} thread")
        End If
        result.Detail = log.ToString().TrimEnd()
        Return result
    End Function

    ''' <summary>
    ''' Lists the items that are still in the history after ClearHistory (the pinned ones)
    ''' and deletes each of them, counting how many Windows removed.
    ''' </summary>
    Private Sub RemoveWhatIsLeft(ByVal clip As Type, ByVal r As HistoryOutcome, ByVal log As StringBuilder)
        Dim resultType As Type = WinRtType(ResultName)
        Dim getItems As MethodInfo = clip.GetMethod("GetHistoryItemsAsync", Type.EmptyTypes)
        Dim deleteItem As MethodInfo = clip.GetMethod("DeleteItemFromHistory")
        If resultType Is Nothing OrElse getItems Is Nothing OrElse deleteItem Is Nothing Then
            Fail(r, log, "This version of Windows cannot list the clipboard history, so pinned items could not be removed.")
            Return
        End If

        ' Waits at most 5000 ms for Windows to hand over the list.
        Dim outcome As Object = WaitFor(getItems.Invoke(Nothing, Nothing), resultType, 5000, log)
        If outcome Is Nothing Then
            Fail(r, log, "Windows did not hand over the list of clipboard history items, so pinned items could not be removed.")
            Return
        End If
        Dim status As Object = resultType.GetProperty("Status").GetValue(outcome, Nothing)
        log.AppendLine("  GetHistoryItemsAsync status: " & status.ToString())
        ' Only a status of 0 is treated as success. Any other value stops the removal.
        If Convert.ToInt32(status) <> 0 Then
            Fail(r, log, $"Windows refused to list the clipboard history ({status}), so pinned items could not be removed.")
            Return
        End If

        ' The items are copied into a list first, so deleting them never changes the collection
        ' being enumerated.
        Dim left As New List(Of Object)()
        Dim items As IEnumerable = TryCast(resultType.GetProperty("Items").GetValue(outcome, Nothing), IEnumerable)
        If items IsNot Nothing Then
            For Each item As Object In items
                left.Add(item)
            Next
        End If
        r.LeftAfterClear = left.Count
        For Each item As Object In left
            ' Only the items for which Windows reports a deletion are counted.
            If CBool(deleteItem.Invoke(Nothing, New Object() {item})) Then r.Removed += 1
        Next
        log.AppendLine($"  Items still listed after ClearHistory: {r.LeftAfterClear}; removed: {r.Removed}")

        If r.Removed < r.LeftAfterClear Then
            Fail(r, log, $"Windows would not remove {r.LeftAfterClear - r.Removed} of the {r.LeftAfterClear} pinned clipboard items.")
        End If
    End Sub

    Private Sub Fail(ByVal r As HistoryOutcome, ByVal log As StringBuilder, ByVal text As String)
        r.Failed = True
        ' The first error text is kept, and later ones only go into the log.
        If r.ErrorText = "" Then r.ErrorText = text
        log.AppendLine("  " & text)
    End Sub

    Private Function Innermost(ByVal ex As Exception) As Exception
        Do While ex.InnerException IsNot Nothing
            ex = ex.InnerException
        Loop
        Return ex
    End Function

    Private Function WaitFor(ByVal operation As Object, ByVal resultType As Type, ByVal timeoutMs As Integer, ByVal log As StringBuilder) As Object
        If operation Is Nothing Then Return Nothing
        Try
            ' The AsTask bridge in System.Runtime.WindowsRuntime turns the WinRT operation
            ' into a Task that can be waited on; without it the operation's status is
            ' polled instead.
            Dim ext As Type = Type.GetType("System.WindowsRuntimeSystemExtensions, System.Runtime.WindowsRuntime, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089", False)
            If ext Is Nothing Then
                Dim path As String = System.IO.Path.Combine(System.Runtime.InteropServices.RuntimeEnvironment.GetRuntimeDirectory(), "System.Runtime.WindowsRuntime.dll")
                If System.IO.File.Exists(path) Then ext = System.Reflection.Assembly.LoadFrom(path).GetType("System.WindowsRuntimeSystemExtensions", False)
            End If
            If ext IsNot Nothing Then
                For Each m As MethodInfo In ext.GetMethods()
                    ' The method is matched by shape: one generic argument and a single
                    ' IAsyncOperation`1 parameter. Any other AsTask overload is skipped.
                    If m.Name = "AsTask" AndAlso m.IsGenericMethodDefinition AndAlso
                       m.GetGenericArguments().Length = 1 AndAlso m.GetParameters().Length = 1 AndAlso
                       m.GetParameters()(0).ParameterType.Name = "IAsyncOperation`1" Then
                        Dim bridged As Task = CType(m.MakeGenericMethod(resultType).Invoke(Nothing, New Object() {operation}), Task)
                        ' On timeout the bridged task is left running and the caller just gets
                        ' Nothing.
                        If Not bridged.Wait(timeoutMs) Then
                            log.AppendLine($"  No answer from Windows within {timeoutMs} ms.")
                            Return Nothing
                        End If
                        ' The Task(Of T) type is only known at run time, so Result is read by
                        ' reflection.
                        Return bridged.GetType().GetProperty("Result").GetValue(bridged, Nothing)
                    End If
                Next
            End If
            ' This is also reached when the assembly loaded but no overload matched.
            log.AppendLine("  AsTask bridge not found; asking the operation for its status instead.")
        Catch ex As Exception
            Dim root As Exception = Innermost(ex)
            log.AppendLine($"  AsTask bridge failed: {root.GetType().Name}: {root.Message}")
        End Try

        Try
            Dim asyncInfo As Type = WinRtType("Windows.Foundation.IAsyncInfo")
            Dim asyncOperation As Type = WinRtType("Windows.Foundation.IAsyncOperation`1")
            If asyncInfo Is Nothing OrElse asyncOperation Is Nothing Then
                log.AppendLine("  Windows.Foundation.IAsyncInfo not found.")
                Return Nothing
            End If
            Dim status As PropertyInfo = asyncInfo.GetProperty("Status")
            Dim clock As Stopwatch = Stopwatch.StartNew()
            Dim state As Integer = 0
            ' The status is read at least once even when the timeout is 0. A status of 0 keeps the
            ' loop waiting in 25 ms steps.
            Do
                state = Convert.ToInt32(status.GetValue(operation, Nothing))
                If state <> 0 Then Exit Do
                Threading.Thread.Sleep(25)
            Loop While clock.ElapsedMilliseconds < timeoutMs
            ' Only a status of 1 leads to GetResults. Any other status, including a 0 left at
            ' timeout, returns Nothing.
            If state <> 1 Then
                log.AppendLine($"  The operation ended with status {state} after {clock.ElapsedMilliseconds} ms.")
                Return Nothing
            End If
            Return asyncOperation.MakeGenericType(resultType).GetMethod("GetResults").Invoke(operation, Nothing)
        Catch ex As Exception
            Dim root As Exception = Innermost(ex)
            log.AppendLine($"  Waiting on the operation failed: {root.GetType().Name}: {root.Message}")
            Return Nothing
        End Try
    End Function

End Module
