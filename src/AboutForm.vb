''' <summary>Help > About: the lordetro wordmark, the program's name and its version.</summary>
Public Class AboutForm
    Inherits Form

    Public Sub New()
        ' The title is the text the About test's Answer handler uses to recognise this dialog, so
        ' changing it also means changing that test.
        Text = "About selroRia"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(400, 240)
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        Theme.StyleForm(Me)

        Dim wordmark As New Label() With {.Text = "lordetro", .Dock = DockStyle.Top, .Height = 72, .ForeColor = Theme.Gold, .Font = Theme.Brand, .TextAlign = ContentAlignment.MiddleCenter}
        Dim name As New Label() With {.Text = "selroRia", .Dock = DockStyle.Top, .Height = 32, .ForeColor = Theme.Text, .Font = Theme.UiBold, .TextAlign = ContentAlignment.MiddleCenter}
        ' The version is read from the assembly that holds AboutForm. The About test compares it
        ' with the version of OperatorForm's assembly, so both types are expected to build into
        ' the same assembly.
        Dim version As New Label() With {.Text = "Version " & GetType(AboutForm).Assembly.GetName().Version.ToString(), .Dock = DockStyle.Top, .Height = 28, .ForeColor = Theme.Muted, .TextAlign = ContentAlignment.MiddleCenter}

        Dim closeButton = VenueKit.ActionButton("Close", True)
        closeButton.Width = 120
        closeButton.Dock = DockStyle.Right
        ' DialogResult.Cancel closes the modal dialog when the button is clicked, with no Click
        ' handler needed.
        closeButton.DialogResult = DialogResult.Cancel
        Dim bottom As New Panel() With {.Dock = DockStyle.Bottom, .Height = 56, .Padding = New Padding(12)}
        bottom.Controls.Add(closeButton)

        ' The last added docks first, so the wordmark sits at the top.
        Controls.Add(version)
        Controls.Add(name)
        Controls.Add(wordmark)
        ' The bottom panel is added last, so it docks first and takes the bottom strip before the
        ' three top-docked labels stack above it.
        Controls.Add(bottom)
        ' The same button is both AcceptButton and CancelButton, so Enter and Esc each close the
        ' dialog just as a click does.
        AcceptButton = closeButton
        CancelButton = closeButton
    End Sub
End Class
