' Paints the audience view from a shared StageState: blackout, a scaled video frame, a title card,
' or the wordmark. The constructor subscribes to the state's Changed event, and Dispose
' unsubscribes. Since Changed may arrive on any thread, the handler only queues a repaint. OnPaint
' then does all reading and drawing while holding the state's lock. Text is drawn with fonts sized
' in pixels from the control's height and cached per family, style and rounded size, and the
' control owns and disposes them.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text

''' <summary>
''' Draws the audience-facing stage: wordmark, title card, or the live video frame.
''' </summary>
Public Class StageView
    Inherits Control

    Private ReadOnly _stage As StageState
    Private ReadOnly _fonts As New Dictionary(Of String, Font)

    Public Sub New(stage As StageState)
        _stage = stage
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
        BackColor = Color.Black
        AddHandler _stage.Changed, AddressOf OnStageChanged
    End Sub

    ''' <summary>
    ''' Changed can be raised off the UI thread, for example by a frame publisher. BeginInvoke
    ''' queues the repaint there without blocking the caller.
    ''' </summary>
    Private Sub OnStageChanged(sender As Object, e As EventArgs)
        If IsDisposed Then Exit Sub
        If InvokeRequired Then
            BeginInvoke(New Action(AddressOf Invalidate))
        Else
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        e.Graphics.Clear(Color.Black)
        e.Graphics.TextRenderingHint = TextRenderingHint.ClearTypeGridFit

        SyncLock _stage.LockObj
            ' Everything below runs under LockObj, so PublishVideoFrame can't replace or overwrite
            ' the bitmap while it is being scaled. Exit Sub inside SyncLock still releases the
            ' lock, and blackout leaves the cleared black surface.
            If _stage.Blackout Then Exit Sub

            If _stage.Visual = StageVisual.Video AndAlso _stage.Frame IsNot Nothing Then
                DrawFrame(e.Graphics, ClientRectangle, _stage.Frame)
            ElseIf _stage.Visual = StageVisual.TitleCard Then
                DrawTitleCard(e.Graphics, ClientRectangle, _stage.Title, _stage.Artist)
            Else
                DrawWordmark(e.Graphics, ClientRectangle)
            End If
        End SyncLock
    End Sub

    Private Shared Sub DrawFrame(g As Graphics, bounds As Rectangle, frame As Bitmap)
        If frame.Width <= 0 OrElse frame.Height <= 0 OrElse bounds.Width <= 0 OrElse bounds.Height <= 0 Then Exit Sub
        ' Frames wider than 400 pixels are smoothed, while smaller ones use nearest neighbour so
        ' enlarged pixels stay hard-edged.
        If frame.Width > 400 Then
            g.InterpolationMode = InterpolationMode.HighQualityBicubic
            g.PixelOffsetMode = PixelOffsetMode.HighQuality
        Else
            g.InterpolationMode = InterpolationMode.NearestNeighbor
            g.PixelOffsetMode = PixelOffsetMode.Half
        End If
        ' The frame is fitted inside the bounds with its aspect ratio kept, then centred: 640×480
        ' in 1920×1080 scales by min(3, 2.25) = 2.25 to 1440×1080 at x 240, y 0.
        Dim scale As Single = Math.Min(bounds.Width / CSng(frame.Width), bounds.Height / CSng(frame.Height))
        Dim w As Integer = Math.Max(1, CInt(frame.Width * scale))
        Dim h As Integer = Math.Max(1, CInt(frame.Height * scale))
        Dim x As Integer = bounds.X + (bounds.Width - w) \ 2
        Dim y As Integer = bounds.Y + (bounds.Height - h) \ 2
        g.DrawImage(frame, New Rectangle(x, y, w, h))
    End Sub

    Private Sub DrawWordmark(g As Graphics, bounds As Rectangle)
        Const wordmark As String = "lordetro"
        ' Letter height follows the control with an 18-pixel floor: a 700-pixel-high control gives
        ' cap 100 and 28 pixels between letters.
        Dim cap As Single = Math.Max(18.0F, bounds.Height / 7.0F)
        Dim markFont = Cached("Segoe UI Light", cap, FontStyle.Regular)
        Dim spacing As Single = cap * 0.28F

        Dim letters As New List(Of Single)
        Dim totalWidth As Single = 0
        For Each ch In wordmark
            ' The typographic format drops GDI+ padding, so only the added spacing sets each gap
            ' and the summed width centres correctly.
            Dim wLetter = g.MeasureString(ch.ToString(), markFont, 1000, StringFormat.GenericTypographic).Width
            letters.Add(wLetter)
            totalWidth += wLetter
        Next
        totalWidth += spacing * (wordmark.Length - 1)

        Dim x As Single = bounds.X + (bounds.Width - totalWidth) / 2.0F
        Dim y As Single = bounds.Y + (bounds.Height - markFont.Height) / 2.0F

        Using gold As New SolidBrush(Theme.Gold)
            For i As Integer = 0 To wordmark.Length - 1
                g.DrawString(wordmark(i).ToString(), markFont, gold, x, y, StringFormat.GenericTypographic)
                x += letters(i) + spacing
            Next

            ' The underline is 22% of the width but at most 180 pixels, and its thickness grows
            ' with the letter size.
            Dim lineW As Single = Math.Min(bounds.Width * 0.22F, 180.0F)
            Dim lineY As Single = y + markFont.Height + cap * 0.15F
            Using pen As New Pen(Theme.Gold, Math.Max(1.0F, cap / 28.0F))
                g.DrawLine(pen, bounds.X + (bounds.Width - lineW) / 2.0F, lineY,
                           bounds.X + (bounds.Width + lineW) / 2.0F, lineY)
            End Using
        End Using
    End Sub

    Private Sub DrawTitleCard(g As Graphics, bounds As Rectangle, title As String, artist As String)
        ' Each size scales with height above a floor; at 800 pixels high, brand is 50, title 100
        ' and artist about 57.
        Dim brandSize As Single = Math.Max(12.0F, bounds.Height / 16.0F)
        Dim titleSize As Single = Math.Max(16.0F, bounds.Height / 8.0F)
        Dim artistSize As Single = Math.Max(12.0F, bounds.Height / 14.0F)
        Dim brandFont = Cached("Segoe UI Light", brandSize, FontStyle.Regular)
        Dim titleFont = Cached("Segoe UI", titleSize, FontStyle.Regular)
        Dim artistFont = Cached("Segoe UI", artistSize, FontStyle.Regular)

        Dim fmt As New StringFormat With {
            .Alignment = StringAlignment.Center,
            .LineAlignment = StringAlignment.Center,
            .Trimming = StringTrimming.EllipsisWord
        }
        ' The bands stack from 28% down: brand, then the title at 40% with 8% side margins, then
        ' the artist directly under the title. Long text is cut at a word with an ellipsis.
        Dim brandRect As New RectangleF(bounds.X, bounds.Y + bounds.Height * 0.28F, bounds.Width,
                                        brandSize * 2.2F)
        Dim titleRect As New RectangleF(bounds.X + bounds.Width * 0.08F, bounds.Y + bounds.Height * 0.4F,
                                        bounds.Width * 0.84F, titleSize * 2.6F)
        Dim artistRect As New RectangleF(bounds.X + bounds.Width * 0.1F, titleRect.Bottom,
                                         bounds.Width * 0.8F, artistSize * 2.0F)

        Using gold As New SolidBrush(Theme.Gold), muted As New SolidBrush(Theme.Muted)
            g.DrawString("lordetro", brandFont, gold, brandRect, fmt)
            g.DrawString(If(title, ""), titleFont, gold, titleRect, fmt)
            g.DrawString(If(artist, ""), artistFont, muted, artistRect, fmt)
        End Using
        fmt.Dispose()
    End Sub

    Private Function Cached(name As String, size As Single, style As FontStyle) As Font
        ' The key rounds the size, so 99.6 and 100.4 share one entry and reuse whichever font was
        ' made first for it.
        Dim key = name & "|" & style.ToString() & "|" & Math.Round(size).ToString()
        Dim existing As Font = Nothing
        If _fonts.TryGetValue(key, existing) Then Return existing

        Dim created As Font
        Try
            created = New Font(name, size, style, GraphicsUnit.Pixel)
        Catch
            ' If the named family throws, Segoe UI at the same size and style is cached under the
            ' original key.
            created = New Font("Segoe UI", size, style, GraphicsUnit.Pixel)
        End Try
        _fonts(key) = created
        Return created
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            ' Unsubscribing stops StageState from calling into a disposed control, and the cached
            ' fonts are disposed with it.
            RemoveHandler _stage.Changed, AddressOf OnStageChanged
            For Each cachedFont In _fonts.Values
                cachedFont.Dispose()
            Next
            _fonts.Clear()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
