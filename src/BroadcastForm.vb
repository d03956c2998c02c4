''' <summary>
''' The audience window: a borderless window filled by a StageView of the same StageState the
''' console's preview paints.
''' </summary>
Public Class BroadcastForm
    Inherits Form

    Private _screenNote As String = ""

    Public Sub New(stage As StageState)
        Text = "selroRia broadcast"
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.Manual
        ShowInTaskbar = False
        BackColor = Color.Black
        Controls.Add(New StageView(stage) With {.Dock = DockStyle.Fill})
    End Sub

    ''' <summary>Names the screen the window is on, for the console's on-air note.</summary>
    Public ReadOnly Property ScreenNote As String
        Get
            Return _screenNote
        End Get
    End Property

    ''' <summary>Puts the window on the given screen, filling it.</summary>
    Public Sub Place(target As Screen, console As Form)
        Bounds = target.Bounds
        _screenNote = target.DeviceName
        If target.DeviceName = Screen.FromControl(console).DeviceName Then _screenNote &= " (console's screen)"
    End Sub

    ''' <summary>Closes the window; FormClosed tells the console it is off air.</summary>
    Public Sub RequestClose()
        Close()
    End Sub
End Class
