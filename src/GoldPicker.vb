' Hand-draws a dark, gold-framed dropdown button and opens its Menu strip underneath when clicked.
' The hover flag is set on mouse enter and cleared on leave. It switches the frame, text and arrow
' colors, and each change invalidates the control so OnPaint redraws it. GoldMenuRenderer paints
' the menu to match: dark background and frame, a gold gradient behind the selected enabled item,
' and text colors chosen per item.
Imports System.Drawing.Drawing2D

Partial Public Class GoldPicker

    Private hover As Boolean = False

    Private ReadOnly cGold As Color = Color.FromArgb(214, 174, 98)
    Private ReadOnly cGoldLight As Color = Color.FromArgb(241, 214, 153)
    Private ReadOnly cFrame As Color = Color.FromArgb(122, 96, 58)

    Public Sub New()
        ' UserPaint with AllPaintingInWmPaint hands all drawing to OnPaint, and double buffering
        ' avoids flicker. ResizeRedraw repaints on every size change, because each element is
        ' placed from Width and Height.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
        BackColor = Color.FromArgb(20, 16, 12)
        ForeColor = cGold
        Font = New Font("Georgia", 9.0F, FontStyle.Regular, GraphicsUnit.Point)
        Cursor = Cursors.Hand

        ' Dropping the image and check margins lets item text start near the left edge.
        Menu.Renderer = New GoldMenuRenderer()
        Menu.ShowImageMargin = False
        Menu.ShowCheckMargin = False
        Menu.Font = New Font("Georgia", 9.0F, FontStyle.Regular, GraphicsUnit.Point)
        Menu.BackColor = Color.FromArgb(20, 16, 12)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim l_g As Graphics = e.Graphics
        ' DrawRectangle covers one pixel beyond its width and height, hence Width - 1 and Height -
        ' 1 keep the frame inside the control. The dark inner line sits one pixel inside it.
        Dim l_r = New Rectangle(0, 0, Width - 1, Height - 1)
        Using l_fBrush As New LinearGradientBrush(New Rectangle(0, 0, Width, Height), Color.FromArgb(38, 30, 22), Color.FromArgb(14, 11, 8), 90.0F)
            l_g.FillRectangle(l_fBrush, 0, 0, Width, Height)
        End Using

        Using l_pen As New Pen(If(hover, cGold, cFrame))
            l_g.DrawRectangle(l_pen, l_r)
        End Using
        Using l_innerPen As New Pen(Color.FromArgb(10, 8, 6))
            l_g.DrawRectangle(l_innerPen, 1, 1, Width - 3, Height - 3)
        End Using

        ' The text starts 10 px in and leaves 38 px on the right. With Width 200 the text spans x
        ' 10 to 172, the separator sits at x 176, and the arrow is centred at x 188. Overlong text
        ' ends in an ellipsis, and NoPrefix keeps ampersands literal.
        TextRenderer.DrawText(l_g, Text, Font, New Rectangle(10, 0, Width - 38, Height), If(hover, cGoldLight, cGold), TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix)

        Dim l_sep As Integer = Width - 24
        Using l_sepPen As New Pen(Color.FromArgb(80, 64, 40))
            l_g.DrawLine(l_sepPen, l_sep, 5, l_sep, Height - 6)
        End Using

        ' Antialiasing is switched on only after the straight lines, so only the triangle is
        ' smoothed. With Height 28, l_cy is 14 and the arrow runs from y 12 down to its tip at y
        ' 17.
        l_g.SmoothingMode = SmoothingMode.AntiAlias
        Dim l_cx As Integer = Width - 12
        Dim l_cy As Integer = Height \ 2
        Using l_b As New SolidBrush(If(hover, cGoldLight, cGold))
            l_g.FillPolygon(l_b, New Point() {New Point(l_cx - 4, l_cy - 2), New Point(l_cx + 4, l_cy - 2), New Point(l_cx, l_cy + 3)})
        End Using
    End Sub

    Protected Overrides Sub OnMouseEnter(ByVal e As EventArgs)
        hover = True
        Invalidate()
        MyBase.OnMouseEnter(e)
    End Sub
    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        hover = False
        Invalidate()
        MyBase.OnMouseLeave(e)
    End Sub
    Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)
        Invalidate()
        MyBase.OnTextChanged(e)
    End Sub

    Protected Overrides Sub OnClick(ByVal e As EventArgs)
        MyBase.OnClick(e)
        ' MinimumSize makes the dropdown at least as wide as the button, and auto-sized items can
        ' widen it further. It opens at the button's bottom-left corner.
        Menu.MinimumSize = New Size(Width, 0)
        For Each l_it As ToolStripItem In Menu.Items
            If TypeOf l_it Is ToolStripMenuItem Then l_it.AutoSize = True
        Next
        Menu.Show(Me, New Point(0, Height))
    End Sub
End Class

Public Class GoldMenuRenderer
    Inherits ToolStripProfessionalRenderer

    Private ReadOnly cBack As Color = Color.FromArgb(20, 16, 12)
    Private ReadOnly cFrame As Color = Color.FromArgb(122, 96, 58)
    Private ReadOnly cGold As Color = Color.FromArgb(214, 174, 98)
    Private ReadOnly cText As Color = Color.FromArgb(233, 223, 200)

    Public Sub New()
        MyBase.New()
        RoundedEdges = False
    End Sub

    Protected Overrides Sub OnRenderToolStripBackground(ByVal e As ToolStripRenderEventArgs)
        Using l_bBrush As New SolidBrush(cBack)
            e.Graphics.FillRectangle(l_bBrush, e.AffectedBounds)
        End Using
    End Sub
    Protected Overrides Sub OnRenderToolStripBorder(ByVal e As ToolStripRenderEventArgs)
        Using l_pen As New Pen(cFrame)
            e.Graphics.DrawRectangle(l_pen, 0, 0, e.ToolStrip.Width - 1, e.ToolStrip.Height - 1)
        End Using
    End Sub
    Protected Overrides Sub OnRenderMenuItemBackground(ByVal e As ToolStripItemRenderEventArgs)
        ' Items are filled with a 2 px inset at each side. A selected item gets the gradient only
        ' when enabled; a disabled one under the pointer falls through to the plain fill.
        Dim l_rc = New Rectangle(2, 0, e.Item.Width - 4, e.Item.Height)
        If e.Item.Selected AndAlso e.Item.Enabled Then
            Using l_fBrush As New LinearGradientBrush(l_rc, Color.FromArgb(241, 214, 153), Color.FromArgb(176, 132, 62), 90.0F)
                e.Graphics.FillRectangle(l_fBrush, l_rc)
            End Using

            Return
        End If
        Using l_bBrush As New SolidBrush(cBack)
            e.Graphics.FillRectangle(l_bBrush, l_rc)
        End Using
    End Sub
    Protected Overrides Sub OnRenderItemText(ByVal e As ToolStripItemTextRenderEventArgs)
        ' Selected items get dark text over the gradient. Otherwise a Tag equal to the string
        ' "manage" gets gold text. The TypeOf test comes first, so an item without a Tag never
        ' reaches Equals.
        If e.Item.Selected Then
            e.TextColor = Color.FromArgb(26, 18, 8)
        ElseIf TypeOf e.Item.Tag Is String AndAlso e.Item.Tag.Equals("manage") Then
            e.TextColor = cGold
        Else
            e.TextColor = cText
        End If
        MyBase.OnRenderItemText(e)
    End Sub
    Protected Overrides Sub OnRenderSeparator(ByVal e As ToolStripSeparatorRenderEventArgs)
        ' Separators are one line at half the item height, inset 6 px from each side.
        Dim l_y As Integer = e.Item.Height \ 2
        Using l_pen As New Pen(Color.FromArgb(80, 64, 40))
            e.Graphics.DrawLine(l_pen, 6, l_y, e.Item.Width - 6, l_y)
        End Using
    End Sub
End Class
