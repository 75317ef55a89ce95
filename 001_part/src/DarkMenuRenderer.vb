''' <summary>
''' Paints tool-strip menus with caller-supplied colours. OnRenderItemText picks each item's text
''' colour from its state. The background and separator overrides fill items and draw divider lines.
''' DarkMenuColorTable feeds the base professional renderer matching colours for the areas it still
''' paints itself, such as the drop-down background, the image margin and the item border. A
''' selected enabled item gets the Windows accent background with white text.
''' </summary>
Friend Class DarkMenuRenderer
    Inherits ToolStripProfessionalRenderer

    Private ReadOnly _bg As Color
    Private ReadOnly _textNormal As Color
    Private ReadOnly _textDisabled As Color
    Private ReadOnly _separatorCol As Color

    ''' <summary>
    ''' Color.Empty means no override, so headings fall back to the ordinary disabled colour.
    ''' </summary>
    Public Property HeadingColor As Color = Color.Empty    ' set to override disabled-heading colour

    ''' <summary>Identifies a disabled heading item so RenderItemText can give it HeadingColor.</summary>
    Public Const HeadingTag As String = "heading"


    Public Sub New(bg As Color, textNormal As Color, textDisabled As Color, separatorCol As Color)
        ' The base renderer uses this table, whose selection colour is textNormal and whose other
        ' surfaces are bg.
        MyBase.New(New DarkMenuColorTable(bg, textNormal))
        _bg = bg
        _textNormal = textNormal
        _textDisabled = textDisabled
        _separatorCol = separatorCol
    End Sub

    Protected Overrides Sub OnRenderItemText(e As ToolStripItemTextRenderEventArgs)
        If Not e.Item.Enabled Then
            ' Shared Equals compares by value, so a null Tag is handled and any string equal to
            ' "heading" matches. Both conditions must hold before HeadingColor replaces the
            ' disabled colour.
            e.TextColor = If(Equals(e.Item.Tag, HeadingTag) AndAlso Not HeadingColor.IsEmpty,
                             HeadingColor, _textDisabled)
        ElseIf e.Item.Selected Then
            ' White pairs with the accent fill drawn in OnRenderMenuItemBackground. A disabled
            ' item that is selected takes the first branch and keeps its disabled colour.
            e.TextColor = Color.White
        Else
            e.TextColor = _textNormal
        End If
        MyBase.OnRenderItemText(e)
    End Sub

    Protected Overrides Sub OnRenderMenuItemBackground(e As ToolStripItemRenderEventArgs)
        Dim item = e.Item
        Dim g = e.Graphics
        ' The fill is inset 2 pixels at each side in item coordinates. For example, a 120-pixel
        ' item is filled from x = 2 across 116 pixels.
        Dim bounds = New Rectangle(2, 0, item.Width - 4, item.Height)
        If item.Selected AndAlso item.Enabled Then
            Using b As New SolidBrush(WindowsTheme.GetAccentColor())
                g.FillRectangle(b, bounds)
            End Using
        Else
            Using b As New SolidBrush(_bg)
                g.FillRectangle(b, bounds)
            End Using
        End If
    End Sub

    Protected Overrides Sub OnRenderSeparator(e As ToolStripSeparatorRenderEventArgs)
        Dim g = e.Graphics
        Using p As New Pen(_separatorCol)
            ' The line sits at the vertical middle, found by integer division (a 7-pixel separator
            ' draws at y = 3), and is inset 4 pixels at each end.
            g.DrawLine(p, 4, e.Item.Height \ 2, e.Item.Width - 4, e.Item.Height \ 2)
        End Using
    End Sub
End Class

''' <summary>
''' Returns bg for every surface except MenuItemSelected, so any area the base renderer paints
''' blends with the custom fills.
''' </summary>
Friend Class DarkMenuColorTable
    Inherits ProfessionalColorTable

    Private ReadOnly _bg As Color
    Private ReadOnly _selected As Color

    Public Sub New(bg As Color, selected As Color)
        _bg = bg
        _selected = selected
    End Sub

    Public Overrides ReadOnly Property MenuItemSelected As Color
        Get
            Return _selected
        End Get
    End Property
    Public Overrides ReadOnly Property MenuItemBorder As Color
        Get
            Return _bg
        End Get
    End Property
    Public Overrides ReadOnly Property ToolStripDropDownBackground As Color
        Get
            Return _bg
        End Get
    End Property
    Public Overrides ReadOnly Property ImageMarginGradientBegin As Color
        Get
            Return _bg
        End Get
    End Property
    Public Overrides ReadOnly Property ImageMarginGradientMiddle As Color
        Get
            Return _bg
        End Get
    End Property
    Public Overrides ReadOnly Property ImageMarginGradientEnd As Color
        Get
            Return _bg
        End Get
    End Property
End Class
