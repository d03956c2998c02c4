''' <summary>
''' Asks who requested a song and at which table before it joins tonight's queue.
''' </summary>
Public Class RequestDialog
    Inherits Form

    Private ReadOnly _requester As TextBox
    Private ReadOnly _table As TextBox

    Public Sub New(title As String, artist As String)
        Text = "Request"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(460, 280)
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        Theme.StyleForm(Me)

        Dim root As New Panel() With {.Dock = DockStyle.Fill, .Padding = New Padding(16)}
        Dim head As New Label() With {.Text = title & vbCrLf & artist, .Dock = DockStyle.Top, .Height = 52, .ForeColor = Theme.Gold, .Font = Theme.UiBold}
        _requester = VenueKit.Field()
        _table = VenueKit.Field()
        Dim requesterCaption = VenueKit.Caption("Requester")
        requesterCaption.Dock = DockStyle.Top
        Dim tableCaption = VenueKit.Caption("Table")
        tableCaption.Dock = DockStyle.Top

        Dim buttons As New FlowLayoutPanel() With {.Dock = DockStyle.Bottom, .Height = 56, .Padding = New Padding(8), .FlowDirection = FlowDirection.RightToLeft}
        Dim ok = VenueKit.ActionButton("OK", True)
        ok.Width = 110
        ok.DialogResult = DialogResult.OK
        Dim cancel = VenueKit.ActionButton("Cancel", False)
        cancel.Width = 110
        cancel.DialogResult = DialogResult.Cancel
        buttons.Controls.Add(ok)
        buttons.Controls.Add(cancel)

        ' Docking runs from the last added control, so the song ends up at the top and the table
        ' field lowest.
        root.Controls.Add(_table)
        root.Controls.Add(tableCaption)
        root.Controls.Add(_requester)
        root.Controls.Add(requesterCaption)
        root.Controls.Add(head)
        ' Tab goes from the requester to the table.
        _requester.TabIndex = 0
        _table.TabIndex = 1
        Controls.Add(root)
        Controls.Add(buttons)
        AcceptButton = ok
        CancelButton = cancel
    End Sub

    ''' <summary>
    ''' Returns Nothing when the operator cancels. Requester and TableName are never Nothing,
    ''' because the queue's columns are NOT NULL.
    ''' </summary>
    Public Shared Function Ask(owner As IWin32Window, title As String, artist As String) As RequestInfo
        Using dialog As New RequestDialog(title, artist)
            If dialog.ShowDialog(owner) <> DialogResult.OK Then Return Nothing
            Return New RequestInfo With {.Requester = dialog._requester.Text.Trim(), .TableName = dialog._table.Text.Trim()}
        End Using
    End Function
End Class
