''' <summary>
''' Holds the shared colour palette and point-sized fonts, plus helpers that give a form its base
''' look and format millisecond times as clocks. The controls in this document read these values
''' directly, so changing one here restyles each of them. The fonts are built once when the module
''' loads.
''' </summary>
Friend Module Theme
    ' Surfaces
    Public ReadOnly App As Color = Color.FromArgb(18, 20, 26)
    Public ReadOnly Panel As Color = Color.FromArgb(28, 31, 39)
    Public ReadOnly PanelAlt As Color = Color.FromArgb(36, 40, 50)
    Public ReadOnly RowAlt As Color = Color.FromArgb(24, 27, 34)
    Public ReadOnly Line As Color = Color.FromArgb(70, 62, 42)

    ' Brand
    Public ReadOnly Gold As Color = Color.FromArgb(212, 175, 90)
    Public ReadOnly GoldDeep As Color = Color.FromArgb(154, 122, 48)
    Public ReadOnly Ink As Color = Color.FromArgb(24, 18, 10)

    ' Text
    Public ReadOnly Text As Color = Color.FromArgb(244, 241, 234)
    Public ReadOnly Muted As Color = Color.FromArgb(158, 152, 140)

    ' Status
    Public ReadOnly Selection As Color = Color.FromArgb(78, 62, 30)
    Public ReadOnly Playing As Color = Color.FromArgb(52, 42, 22)
    Public ReadOnly Danger As Color = Color.FromArgb(214, 122, 106)

    ''' <summary>
    ''' Each font falls back to Segoe UI if its named family can't be constructed.
    ''' </summary>
    Public ReadOnly Ui As Font = MakeFont("Segoe UI", 10.0F, FontStyle.Regular)
    Public ReadOnly UiBold As Font = MakeFont("Segoe UI", 10.0F, FontStyle.Bold)
    Public ReadOnly Grid As Font = MakeFont("Segoe UI", 9.0F, FontStyle.Regular)
    Public ReadOnly GridHeader As Font = MakeFont("Segoe UI", 9.0F, FontStyle.Bold)
    Public ReadOnly Small As Font = MakeFont("Segoe UI", 8.5F, FontStyle.Regular)
    Public ReadOnly NowTitle As Font = MakeFont("Segoe UI", 20.0F, FontStyle.Regular)
    Public ReadOnly NowArtist As Font = MakeFont("Segoe UI", 12.0F, FontStyle.Regular)
    Public ReadOnly Brand As Font = MakeFont("Segoe UI Light", 26.0F, FontStyle.Regular)
    Public ReadOnly BrandSmall As Font = MakeFont("Segoe UI", 8.5F, FontStyle.Regular)

    Private Function MakeFont(name As String, size As Single, style As FontStyle) As Font
        Try
            Return New Font(name, size, style, GraphicsUnit.Point)
        Catch
            Return New Font("Segoe UI", size, style, GraphicsUnit.Point)
        End Try
    End Function

    Public Sub StyleForm(form As Form)
        form.BackColor = App
        form.ForeColor = Text
        form.Font = Ui
        ' Dpi mode scales the form's layout from the screen DPI rather than from its font.
        form.AutoScaleMode = AutoScaleMode.Dpi
    End Sub

    Public Function FormatClock(ms As Long) As String
        If ms < 0 Then ms = 0
        Dim span = TimeSpan.FromMilliseconds(ms)
        ' Hours come from TotalHours, so a span longer than a day keeps counting instead of
        ' wrapping. For example, 3,725,000 ms shows 1:02:05, and 65,000 ms shows 1:05 with
        ' unpadded minutes.
        Dim hours As Integer = CInt(Math.Floor(span.TotalHours))
        If hours > 0 Then
            Return $"{hours}:{span.Minutes:00}:{span.Seconds:00}"
        End If
        Return $"{span.Minutes}:{span.Seconds:00}"
    End Function

    Public Function FormatDuration(ms As Integer?) As String
        ' A missing or non-positive length renders as an empty string rather than 0:00.
        If Not ms.HasValue OrElse ms.Value <= 0 Then Return ""
        Return FormatClock(ms.Value)
    End Function
End Module
