''' <summary>
''' Draws a flat, borderless button entirely in OnPaint, using the Theme palette. Entering and
''' leaving the mouse toggles a hover flag, and those events plus enabled changes invalidate the
''' control so the next paint picks new colours. A disabled button uses Panel with Muted text and a
''' Line border. A Primary button fills gold and deepens to GoldDeep on hover. Any other button
''' rests on PanelAlt and turns gold on hover, with the text switching to Ink whenever the body is
''' filled. The border runs to Width − 1 and Height − 1 so its right and bottom edges land inside
''' the control.
''' </summary>
Public Class GoldButton
    Inherits Button

    Private _hover As Boolean

    Public Property Primary As Boolean

    Public Sub New()
        FlatStyle = FlatStyle.Flat
        FlatAppearance.BorderSize = 0
        BackColor = Theme.PanelAlt
        ForeColor = Theme.Gold
        Font = Theme.Ui
        Height = 36
        Cursor = Cursors.Hand
        TabStop = True
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
    End Sub

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        _hover = True : Invalidate() : MyBase.OnMouseEnter(e)
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        _hover = False : Invalidate() : MyBase.OnMouseLeave(e)
    End Sub

    Protected Overrides Sub OnEnabledChanged(e As EventArgs)
        Invalidate() : MyBase.OnEnabledChanged(e)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        Dim hot As Boolean = _hover AndAlso Enabled

        Dim body As Color = Theme.PanelAlt
        Dim fore As Color = Theme.Gold
        If Not Enabled Then
            body = Theme.Panel
            fore = Theme.Muted
        ElseIf Primary OrElse hot Then
            body = If(Primary AndAlso Not hot, Theme.Gold,
                     If(hot AndAlso Primary, Theme.GoldDeep, Theme.Gold))
            fore = Theme.Ink
        End If

        Using background As New SolidBrush(body)
            g.FillRectangle(background, ClientRectangle)
        End Using

        Using border As New Pen(If(Enabled, Theme.Gold, Theme.Line))
            g.DrawRectangle(border, 0, 0, Width - 1, Height - 1)
        End Using

        TextRenderer.DrawText(g, Text, Font, ClientRectangle, fore,
                              TextFormatFlags.EndEllipsis Or TextFormatFlags.HorizontalCenter Or
                              TextFormatFlags.VerticalCenter)
    End Sub
End Class
