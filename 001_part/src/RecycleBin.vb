Imports System.Runtime.InteropServices

''' <summary>
''' Queries and empties the Windows Recycle Bin via the Shell APIs.
''' </summary>
Friend Module RecycleBin

    ' -------------------------------------------------------------------------
    ' P/Invoke declarations
    ' -------------------------------------------------------------------------

    <DllImport("shell32.dll", CharSet:=CharSet.Ansi)>
    Private Function SHQueryRecycleBin(pszRootPath As String, pSHQueryRBInfo As IntPtr) As Integer
    End Function

    <DllImport("shell32.dll", CharSet:=CharSet.Ansi)>
    Private Function SHEmptyRecycleBin(hwnd As IntPtr, pszRootPath As String, dwFlags As UInteger) As Integer
    End Function


    Private Const SHERB_NOCONFIRMATION As UInteger = &H1UI
    Private Const SHERB_NOPROGRESSUI As UInteger = &H2UI
    Private Const SHERB_NOSOUND As UInteger = &H4UI

    ''' <summary>
    ''' These HRESULTs are written as negative Integers, so they compare directly with the shell
    ''' return values.
    ''' </summary>
    Private Const E_INVALIDARG As Integer = &H80070057
    Private Const E_UNEXPECTED As Integer = &H8000FFFF

    ' -------------------------------------------------------------------------
    ' Hooks
    ' -------------------------------------------------------------------------

    ''' <summary>Unit-test seam. When set, <see cref="ItemCount"/> returns its value instead of querying the shell.</summary>
    Friend CountHook As Func(Of Long) = Nothing

    ''' <summary>Unit-test seam. When set, it replaces the SHEmptyRecycleBin call in <see cref="EmptyBin"/>.</summary>
    Friend EmptyHook As Func(Of Integer) = Nothing

    ''' <summary>Reset to False at the start of every EmptyBin call; True when the bin turned out to be empty already.</summary>
    Public LastWasAlreadyEmpty As Boolean = False

    ''' <summary>Error text of the last query or empty operation, or empty on success.</summary>
    Public LastErrorMessage As String = ""

    ''' <summary>Elapsed milliseconds from EmptyBin's internal Stopwatch.</summary>
    Public LastEmptyMs As Long = 0L

    ' -------------------------------------------------------------------------
    ' Private helpers
    ' -------------------------------------------------------------------------

    ''' <summary>
    ''' Runs SHQueryRecycleBin with the given structSize, returning the HRESULT.
    ''' On success numItems is written with the item count.
    ''' </summary>
    Private Function QueryItemCount(structSize As Integer, ByRef numItems As Long) As Integer
        ' 24 bytes covers both the 20-byte packed and the 24-byte aligned layout. The buffer is
        ' zeroed before cbSize is written.
        Dim dataPtr As IntPtr = Marshal.AllocHGlobal(24)
        Try
            For i = 0 To 23
                Marshal.WriteByte(dataPtr, i, 0)
            Next
            Marshal.WriteInt32(dataPtr, 0, structSize)

            ' A Nothing root path queries the bin across all drives.
            Dim hr = SHQueryRecycleBin(Nothing, dataPtr)
            If hr = 0 Then
                ' i64NumItems sits at offset 12 (20-byte packed layout) or 16 (24-byte aligned layout).
                numItems = Marshal.ReadInt64(dataPtr, If(structSize = 20, 12, 16))
            End If
            Return hr
        Finally
            Marshal.FreeHGlobal(dataPtr)
        End Try
    End Function


    ''' <summary>
    ''' True when the Recycle Bin holds at least one item.
    ''' </summary>
    Public Function HasContent() As Boolean
        Return ItemCount() > 0
    End Function

    ''' <summary>
    ''' Number of items currently in the Recycle Bin (0 = empty).
    ''' Returns -1 on error and sets LastErrorMessage.
    ''' </summary>
    Public Function ItemCount() As Long
        LastErrorMessage = ""
        If CountHook IsNot Nothing Then Return CountHook.Invoke()
        Try
            ' The layout is guessed from the process bitness first. E_INVALIDARG means the shell
            ' rejected that cbSize, so the other size is tried once.
            Dim structSize As Integer = If(IntPtr.Size = 4, 20, 24)
            Dim numItems As Long = 0
            Dim hr As Integer = QueryItemCount(structSize, numItems)

            If hr = E_INVALIDARG Then
                Dim altSize As Integer = If(structSize = 20, 24, 20)
                hr = QueryItemCount(altSize, numItems)
            End If

            If hr <> 0 Then
                LastErrorMessage = $"SHQueryRecycleBin failed (HRESULT 0x{hr:X8})"
                ' -1 means failure, so HasContent returns False on error as well as on empty.
                Return -1
            End If
            Return numItems
        Catch ex As Exception
            LastErrorMessage = $"SHQueryRecycleBin threw {ex.GetType().Name}: {ex.Message}"
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Empties the Recycle Bin with no confirmation dialog, progress UI, or sound.
    ''' </summary>
    ''' <returns>True on success, False on failure or when the bin was already empty
    ''' (then LastWasAlreadyEmpty is True).</returns>
    Public Function EmptyBin(ownerHandle As IntPtr) As Boolean
        LastErrorMessage = ""
        LastWasAlreadyEmpty = False

        Dim sw = Stopwatch.StartNew()
        Try
            Dim flags As UInteger = SHERB_NOCONFIRMATION Or
                                    SHERB_NOPROGRESSUI Or
                                    SHERB_NOSOUND

            ' EmptyHook, if set, replaces the SHEmptyRecycleBin call
            Dim hr As Integer = If(EmptyHook IsNot Nothing, EmptyHook.Invoke(), SHEmptyRecycleBin(ownerHandle, Nothing, flags))

            If hr <> 0 Then
                Dim msg = $"SHEmptyRecycleBin failed (HRESULT 0x{hr:X8})"
                ' An E_UNEXPECTED result with a zero count is reported as already empty rather
                ' than as an error. ItemCount clears LastErrorMessage, which is why the message is
                ' assigned afterwards.
                If hr = E_UNEXPECTED AndAlso ItemCount() = 0 Then
                    LastWasAlreadyEmpty = True
                    LastErrorMessage = ""
                    Return False
                End If
                LastErrorMessage = msg
                Return False
            End If

            Return True
        Catch ex As Exception
            LastErrorMessage = $"SHEmptyRecycleBin threw {ex.GetType().Name}: {ex.Message}"
            Return False
        Finally
            ' The elapsed time is recorded on every exit path, including exceptions.
            LastEmptyMs = sw.ElapsedMilliseconds
        End Try
    End Function

End Module
