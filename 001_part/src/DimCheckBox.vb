Imports System.Windows.Forms.VisualStyles

Friend Class DimCheckBox
    Inherits CheckBox

    Public Property NormalFore As Color
    Public Property DimFore As Color


    Private _dimmed As Boolean = False
    Public Property Dimmed() As Boolean
        Get
            Return _dimmed
        End Get
        Set(value As Boolean)
            _dimmed = value

            ' IMPORTANT: disable normal use, because this control is essentially a label
            Me.AutoCheck = Not value
            Me.TabStop = Not value
            ' TabStop only covers the Tab key; clearing Selectable also keeps clicks from giving
            ' it focus.
            Me.SetStyle(ControlStyles.Selectable, Not value)

            ' Set the fore color accordingly...
            Me.ForeColor = If(value, Me.DimFore, Me.NormalFore)

            Me.Invalidate()

        End Set
    End Property


    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        ' The base paints first, so the dimmed glyph lands on top of it.
        MyBase.OnPaint(e)

        If (_dimmed) Then
            Try
                ' Checked can still be set from code while dimmed, since AutoCheck only blocks
                ' user toggling.
                Dim state As CheckBoxState = If(Me.Checked, CheckBoxState.CheckedDisabled, CheckBoxState.UncheckedDisabled)

                ' Render a disabled checkbox, OVER the blue (or whatever the checkbox+window boarder renders as)
                Dim sz As Size = CheckBoxRenderer.GetGlyphSize(e.Graphics, state)

                ' Disabled checkboxes render WITHOUT a background color (not even ClearColor), which results in simply a gray box at the moment (unless the checkbox natively has a background color...).
                ' SIGH - So cover that damn (usually blue) background up so it doesn't render...
                ' This simulates it acting as a label
                Using clBk As New SolidBrush(Me.BackColor)
                    ' Covers only the glyph column, from the left edge down the full height, so
                    ' whatever the base painted there is hidden and the text beside it is left
                    ' alone.
                    e.Graphics.FillRectangle(clBk, 0, 0, sz.Width + 1, Me.Height) '+1 to cover the right border too
                End Using

                ' Centres the glyph vertically with integer division: a height of 17 and a glyph
                ' of 13 put it at y = 2.
                CheckBoxRenderer.DrawCheckBox(e.Graphics, New Point(0, (Me.Height - sz.Height) \ 2), state) ' DRAW THE UI
            Catch
                ' 2017-10-09: OutOfMemory reported once - ONLY draw the checkbox if we can, failing that...don't worry about it
            End Try

        End If

    End Sub


    ' The OverRides below make sure this control really does act as a Label...
    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        If Not _dimmed Then MyBase.OnMouseEnter(e)
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        If Not _dimmed Then MyBase.OnMouseDown(e)
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        If Not _dimmed Then MyBase.OnMouseUp(e)
    End Sub

    Protected Overrides Sub OnClick(e As EventArgs)
        If Not _dimmed Then MyBase.OnClick(e)
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        If Not _dimmed Then MyBase.OnKeyDown(e)
    End Sub

    Protected Overrides Sub OnKeyUp(e As KeyEventArgs)
        If Not _dimmed Then MyBase.OnKeyUp(e)
    End Sub
End Class
