' Wraps a borderless text box in a themed panel, so the panel's padding and the gold rule it
' paints along its bottom edge frame the text. Each keystroke is passed on as SearchChanged. Value
' reads the current text. The grey hint text is set with a Win32 message that needs the text box's
' native window, so it is sent once that window exists.
Imports System.Runtime.InteropServices

''' <summary>The venue's search field - a panel with a gold rule underneath and a cue
''' banner in the text box.</summary>
Public Class SearchBox
    Inherits Panel

    Private Const EM_SETCUEBANNER As Integer = &H1501

    Private ReadOnly _box As New TextBox()

    Public Event SearchChanged As EventHandler

    Public Sub New()
        Height = 38
        BackColor = Theme.App
        ' The 8-pixel bottom padding keeps the filled text box clear of the rule drawn in OnPaint.
        Padding = New Padding(10, 8, 10, 8)
        _box.BorderStyle = BorderStyle.None
        _box.Dock = DockStyle.Fill
        _box.BackColor = Theme.App
        _box.ForeColor = Theme.Text
        _box.Font = Theme.Ui
        Controls.Add(_box)
        AddHandler _box.TextChanged, Sub() RaiseEvent SearchChanged(Me, EventArgs.Empty)
        ' EM_SETCUEBANNER needs a live window handle, so it is sent on HandleCreated rather than
        ' in the constructor; a wParam of 1 keeps the hint visible while the box has focus.
        AddHandler _box.HandleCreated, Sub() SendMessage(_box.Handle, EM_SETCUEBANNER, New IntPtr(1), "Search title, artist, or file")
    End Sub

    Public ReadOnly Property Value As String
        Get
            Return _box.Text
        End Get
    End Property

    Public Sub FocusSearch()
        _box.Focus()
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        Using pen As New Pen(Theme.Gold)
            ' Height - 1 is the last visible pixel row; a line at Height would fall outside the
            ' panel and be clipped.
            e.Graphics.DrawLine(pen, 0, Height - 1, Width, Height - 1)
        End Using
    End Sub

    <DllImport("user32.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As String) As IntPtr
    End Function
End Class
