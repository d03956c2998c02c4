''' <summary>Venue-themed replacements for MessageBox, so prompts never fall back to a
''' stock grey dialog.</summary>
Public Module VenueDialog
    ''' <summary>
    ''' The result is ignored, so the call only blocks until the user dismisses the dialog.
    ''' </summary>
    Public Sub Alert(ByVal owner As IWin32Window, ByVal title As String, ByVal message As String)
        Using dialog As Form = Build(title, message, False)
            dialog.ShowDialog(owner)
        End Using
    End Sub

    ''' <summary>A venue-themed yes/no prompt, the stand-in for MessageBox.Show with
    ''' YesNo.</summary>
    Public Function Confirm(ByVal owner As IWin32Window, ByVal title As String, ByVal message As String) As Boolean
        Using dialog As Form = Build(title, message, True)
            ' Only the Yes button returns OK. No, Escape and closing the window all give Cancel,
            ' so each of those reads as False.
            Return dialog.ShowDialog(owner) = DialogResult.OK
        End Using
    End Function

    ''' <summary>
    ''' Returns an unshown form that the caller owns and disposes. With confirm set it has Yes and
    ''' No buttons; otherwise it has a single OK.
    ''' </summary>
    Private Function Build(ByVal title As String, ByVal message As String, ByVal confirm As Boolean) As Form
        Dim dialog As New Form() With {
            .Text = title,
            .FormBorderStyle = FormBorderStyle.FixedDialog,
            .StartPosition = FormStartPosition.CenterParent,
            .ClientSize = New Size(460, 210),
            .MaximizeBox = False,
            .MinimizeBox = False,
            .ShowInTaskbar = False
        }
        Theme.StyleForm(dialog)

        Dim text As New Label() With {
            .Text = message,
            .Dock = DockStyle.Fill,
            .ForeColor = Theme.Text,
            .Padding = New Padding(20, 18, 20, 8),
            .TextAlign = ContentAlignment.TopLeft
        }

        Dim buttons As New FlowLayoutPanel() With {
            .Dock = DockStyle.Bottom,
            .Height = 64,
            .FlowDirection = FlowDirection.RightToLeft,
            .Padding = New Padding(12),
            .BackColor = Theme.App
        }

        ' One primary button serves both modes, labelled Yes when confirming and OK when alerting.
        Dim ok As GoldButton = VenueKit.ActionButton(If(confirm, "Yes", "OK"), True)
        ok.Width = 110
        ok.DialogResult = DialogResult.OK
        ' The panel flows right to left, so this first button sits at the right edge and No lands
        ' to its left.
        buttons.Controls.Add(ok)

        If confirm Then
            Dim no As GoldButton = VenueKit.ActionButton("No")
            no.Width = 110
            no.DialogResult = DialogResult.Cancel
            buttons.Controls.Add(no)
            ' Escape maps to No. An alert has no cancel button.
            dialog.CancelButton = no
        End If

        dialog.AcceptButton = ok
        ' Docking runs from the last-added control, so the bottom button strip is placed first and
        ' the label fills the space above it.
        dialog.Controls.Add(text)
        dialog.Controls.Add(buttons)
        Return dialog
    End Function
End Module
