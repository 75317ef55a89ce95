' Draws a two-part title on one line, an italic run followed by a bold run, centred in a
' rectangle. Both runs are measured first so they sit side by side.
Imports System.Drawing.Drawing2D

Module BrandTitle
    ''' <summary>Draws <paramref name="italicPart"/> in italic followed by <paramref name="boldPart"/> in bold
    ''' as one vertically centred, horizontally centred line inside <paramref name="rect"/>.</summary>
    Public Sub Draw(g As Graphics, rect As RectangleF, italicPart As String, boldPart As String,
                           color As Color, fontSize As Single)
        Using italicFont As New Font("Segoe UI", fontSize, FontStyle.Italic),
        boldFont As New Font("Segoe UI", fontSize, FontStyle.Bold),
        brush As New SolidBrush(color)
            Dim italicSize = g.MeasureString(italicPart, italicFont)
            Dim boldSize = g.MeasureString(boldPart, boldFont)
            Dim totalWidth = italicSize.Width + boldSize.Width
            ' Centring uses the combined width. With rect.X = 0, rect.Width = 200 and totalWidth =
            ' 120, startX is 40. A line wider than rect gives a startX left of rect.X and
            ' overflows both sides.
            Dim startX = rect.X + (rect.Width - totalWidth) / 2.0F
            Dim lineH = Math.Max(italicSize.Height, boldSize.Height)
            Dim lineY = rect.Y + (rect.Height - lineH) / 2.0F
            g.DrawString(italicPart, italicFont, brush, startX, lineY)
            ' The bold run begins exactly where the measured italic width ends.
            g.DrawString(boldPart, boldFont, brush, startX + italicSize.Width, lineY)
        End Using
    End Sub
End Module
