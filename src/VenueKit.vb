''' <summary>A themed content panel - the venue's answer to the GroupBox every WinForms
''' settings screen uses. Flat panel colour, a hairline border and a gold caption,
''' so the big surfaces read as sections instead of empty space.</summary>
Public Class Card
    Inherits Panel

    ''' <summary>The inset area to fill with controls - the card itself only draws the
    ''' surface, so content can be Dock.Fill'ed into Body regardless of docking order.</summary>
    Public ReadOnly Body As Panel

    Public Sub New(ByVal title As String)
        BackColor = Theme.Panel
        ' The one-pixel padding keeps docked children off the border drawn in OnPaint.
        Padding = New Padding(1)
        Dock = DockStyle.Fill
        Margin = New Padding(8)

        Body = New Panel() With {
            .Dock = DockStyle.Fill,
            .BackColor = Theme.Panel,
            .Padding = New Padding(12)
        }

        Dim caption As New Label() With {
            .Text = title,
            .Dock = DockStyle.Top,
            .Height = 36,
            .ForeColor = Theme.Gold,
            .BackColor = Theme.Panel,
            .Font = Theme.UiBold,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Padding = New Padding(14, 0, 0, 0)
        }

        ' Added before the caption because the control added last docks first, so the caption
        ' takes the top 36 px and Body fills what is left.
        Controls.Add(Body)
        Controls.Add(caption)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        ' The hairline border, kept one pixel inside the far edges.
        Using pen As New Pen(Theme.Line)
            e.Graphics.DrawRectangle(pen, 0, 0, Width - 1, Height - 1)
        End Using
    End Sub
End Class

''' <summary>Shared between the card-based screens so caption, field and button styling
''' stay in lockstep.</summary>
Public Module VenueKit
    Public Function Caption(ByVal text As String, Optional ByVal muted As Boolean = False) As Label
        ' A transparent background lets the caption take the colour of whatever it sits on.
        Return New Label() With {
            .Text = text,
            .AutoSize = True,
            .ForeColor = If(muted, Theme.Muted, Theme.Text),
            .BackColor = Color.Transparent,
            .Font = Theme.Small,
            .Margin = New Padding(0, 0, 0, 4)
        }
    End Function

    ''' <summary>
    ''' Docked to the top, so several fields added to one parent stack one under another.
    ''' </summary>
    Public Function Field() As TextBox
        Return New TextBox() With {
            .BorderStyle = BorderStyle.FixedSingle,
            .BackColor = Theme.App,
            .ForeColor = Theme.Text,
            .Font = Theme.Ui,
            .Dock = DockStyle.Top,
            .Height = 28
        }
    End Function

    ''' <summary>
    ''' Only the height is fixed here; callers set the width, as the dialogs do with 110.
    ''' </summary>
    Public Function ActionButton(ByVal text As String, Optional ByVal primary As Boolean = False) As GoldButton
        Return New GoldButton() With {
            .Text = text,
            .Primary = primary,
            .Margin = New Padding(4),
            .Height = 36
        }
    End Function
End Module
