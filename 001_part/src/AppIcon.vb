' Builds the window icon by trying three sources in turn and returning the first that works. Each
' of the first two attempts has an empty Catch, so any load error falls through to the next source
' instead of failing the caller. The drawn fallback needs no files, so a valid icon always
' results.
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Reflection

' Window icon: prefer the embedded resource, else a file beside the app, else draw a broom placeholder.

Friend Module AppIcon

    Public Function Build() As Icon
        ' The requested size goes to both Icon constructors so the closest image in a multi-size
        ' .ico is chosen; the drawn fallback ignores it and is always 32x32.
        Dim sz As Size = SystemInformation.SmallIconSize

        Try
            ' A missing resource gives Nothing rather than an exception, which is why the stream
            ' is checked before use.
            Using stream As Stream = Assembly.GetExecutingAssembly().GetManifestResourceStream("PCSweeper.ico")
                If stream IsNot Nothing Then
                    Return New Icon(stream, sz)
                End If
            End Using
        Catch
        End Try

        Try
            Dim rootIco As String = Path.Combine(AppContext.BaseDirectory, "PCSweeper.ico")
            If File.Exists(rootIco) Then
                Return New Icon(rootIco, sz)
            End If
        Catch
        End Try

        Dim bmp As New Bitmap(32, 32)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.Clear(Color.Transparent)
            Using shield As New SolidBrush(Color.FromArgb(41, 52, 115))
                g.FillEllipse(shield, 0.5F, 0.5F, 31.0F, 31.0F)
            End Using
            ' The handle is drawn first so the bristle polygon covers its lower end at about
            ' (16.5, 13.8).
            Using handle = New Pen(Color.FromArgb(244, 226, 190), 2.8F) With {.StartCap = LineCap.Round, .EndCap = LineCap.Round}
                g.DrawLine(handle, 8.0F, 5.3F, 16.5F, 13.8F)
            End Using
            Dim bristles() As PointF = {
                New PointF(14.6F, 13.9F), New PointF(15.2F, 19.0F), New PointF(19.5F, 26.7F),
                New PointF(29.4F, 16.8F), New PointF(21.7F, 12.4F), New PointF(16.7F, 11.8F)}
            Using bg As New SolidBrush(Color.FromArgb(248, 194, 60))
                g.FillPolygon(bg, bristles)
            End Using
            ' The ferrule shares two vertices with the bristles, (14.6, 13.9) and (16.7, 11.8),
            ' and is painted last so it sits on top at the joint.
            Dim ferrule() As PointF = {
                New PointF(14.6F, 13.9F), New PointF(15.9F, 16.1F),
                New PointF(18.9F, 13.1F), New PointF(16.7F, 11.8F)}
            Using fr As New SolidBrush(Color.FromArgb(206, 52, 44))
                g.FillPolygon(fr, ferrule)
            End Using
        End Using

        Return Icon.FromHandle(bmp.GetHicon())
    End Function

End Module
