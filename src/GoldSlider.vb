''' <summary>
''' A horizontal track slider with a gold fill. Exposes Maximum and Value ints so it
''' can stand in for the scrub TrackBar without touching the player window.
''' </summary>
Public Class GoldSlider
    Inherits Control

    Private _min As Integer
    Private _max As Integer = 100
    Private sliderValue As Integer
    Private _drag As Boolean
    ''' <summary>
    ''' Set only while SetValueSilent runs; while it is true, SetValue raises no ValueChanged even
    ''' when asked to.
    ''' </summary>
    Private _silent As Boolean

    Public Event ValueChanged As EventHandler
    Public Event DragFinished As EventHandler

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
        Height = 28
        BackColor = Theme.Panel
        Cursor = Cursors.Hand
    End Sub

    Public Property Minimum As Integer
        Get
            Return _min
        End Get
        Set(value As Integer)
            _min = value : Invalidate()
        End Set
    End Property

    Public Property Maximum As Integer
        Get
            Return _max
        End Get
        Set(value As Integer)
            ' The new maximum can't fall below Minimum, and a current value above it is pulled
            ' down without raising ValueChanged.
            _max = Math.Max(_min, value)
            If sliderValue > _max Then sliderValue = _max
            Invalidate()
        End Set
    End Property

    Public Property Value As Integer
        Get
            Return sliderValue
        End Get
        Set(value As Integer)
            SetValue(value, True)
        End Set
    End Property

    Public ReadOnly Property IsDragging As Boolean
        Get
            Return _drag
        End Get
    End Property

    ''' <summary>Sets Value without raising ValueChanged.</summary>
    Public Sub SetValueSilent(value As Integer)
        _silent = True
        SetValue(value, False)
        _silent = False
    End Sub

    Private Sub SetValue(requested As Integer, raise As Boolean)
        ' The request is clamped before the comparison, so with range 0..100 a request of 150
        ' stores 100. An unchanged result returns early with no repaint and no event.
        Dim v As Integer = Math.Max(_min, Math.Min(_max, requested))
        If v = sliderValue Then Exit Sub
        sliderValue = v
        Invalidate()
        If raise AndAlso Not _silent Then RaiseEvent ValueChanged(Me, EventArgs.Empty)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        e.Graphics.Clear(BackColor)
        Dim mid As Integer = Height \ 2
        Dim inset As Integer = 8
        Dim trackEnd As Integer = Width - inset
        ' At 16 pixels wide or less there is no room between the 8-pixel insets, so only the
        ' background is drawn.
        If trackEnd <= inset Then Exit Sub

        Using line As New Pen(Theme.Line, 4.0F)
            e.Graphics.DrawLine(line, inset, mid, trackEnd, mid)
        End Using

        Dim range As Integer = Math.Max(1, _max - _min)
        ' Range is at least 1, so Minimum = Maximum can't divide by zero. Example: Width 216 gives
        ' a track from 8 to 208, and value 25 on 0..100 puts fillX at 8 + 200 × 0.25 = 58.
        Dim fillX As Integer = inset + CInt((trackEnd - inset) * ((sliderValue - _min) / CSng(range)))
        Using fill As New Pen(Theme.Gold, 4.0F)
            e.Graphics.DrawLine(fill, inset, mid, fillX, mid)
        End Using

        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Using head As New SolidBrush(Theme.Gold)
            e.Graphics.FillEllipse(head, fillX - 7, mid - 7, 14, 14)
        End Using
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button <> MouseButtons.Left Then Exit Sub
        _drag = True
        ' Capturing the mouse keeps move and up messages arriving while the pointer is dragged
        ' outside the control.
        Capture = True
        ApplyMouse(e.X)
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If _drag Then ApplyMouse(e.X)
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        If Not _drag Then Exit Sub
        _drag = False
        Capture = False
        ' The release point is applied before DragFinished, so handlers read the final value.
        ApplyMouse(e.X)
        RaiseEvent DragFinished(Me, EventArgs.Empty)
    End Sub

    Private Sub ApplyMouse(x As Integer)
        Dim inset As Integer = 8
        ' The track end is kept at least one pixel past the inset, so the divisor below is never
        ' zero or negative.
        Dim trackEnd As Integer = Math.Max(inset + 1, Width - inset)
        Dim fraction As Single = CSng(x - inset) / CSng(trackEnd - inset)
        fraction = Math.Max(0.0F, Math.Min(1.0F, fraction))
        ' This maps the pointer back through the same geometry as OnPaint: x 108 on a 216-wide
        ' control is (108 − 8) / 200 = 0.5, giving 50 on 0..100. Positions past either end clamp
        ' to 0 or 1, and going through Value raises ValueChanged.
        Value = _min + CInt(fraction * (_max - _min))
    End Sub
End Class
