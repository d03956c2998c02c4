Imports System.Runtime.InteropServices

''' <summary>The queue grid, painted by hand to the venue theme - dark rows, gold text
''' on the active row and a deliberately dim played state.
'''
''' Items, subitems and selection are all owner-drawn, because the control paints
''' selection with system colours and ignores ours. HideSelection = False keeps the
''' selection visible when focus moves to the search box.</summary>
Public Class VenueList
    Inherits ListView

    Public Sub New()
        View = View.Details
        FullRowSelect = True
        MultiSelect = False
        HideSelection = False
        BorderStyle = BorderStyle.None
        HeaderStyle = ColumnHeaderStyle.Nonclickable
        OwnerDraw = True
        BackColor = Theme.Panel
        ForeColor = Theme.Text
        Font = Theme.Grid

        ' A SmallImageList is what gives the rows real padding in Details view. Nothing
        ' is ever attached to it.
        Dim pad As New ImageList()
        pad.ImageSize = New Size(1, 26)
        SmallImageList = pad
    End Sub

    Protected Overrides Sub OnHandleCreated(ByVal e As EventArgs)
        MyBase.OnHandleCreated(e)
        ' Dark scroll bars.
        Try
            ' Best effort only: any failure is swallowed and the default scroll bars stay.
            SetWindowTheme(Handle, "DarkMode_Explorer", Nothing)
        Catch
        End Try
    End Sub

    Protected Overrides Sub OnDrawColumnHeader(ByVal e As DrawListViewColumnHeaderEventArgs)
        Using fill As New SolidBrush(Theme.PanelAlt)
            e.Graphics.FillRectangle(fill, e.Bounds)
        End Using
        Dim area As New Rectangle(e.Bounds.X + 8, e.Bounds.Y, e.Bounds.Width - 12, e.Bounds.Height)
        TextRenderer.DrawText(e.Graphics, e.Header.Text, Theme.GridHeader, area, Theme.Gold, TextFormatFlags.EndEllipsis Or TextFormatFlags.VerticalCenter)
    End Sub

    Protected Overrides Sub OnDrawItem(ByVal e As DrawListViewItemEventArgs)
        ' Empty on purpose - the subitems draw the whole row.
    End Sub

    Protected Overrides Sub OnDrawSubItem(ByVal e As DrawListViewSubItemEventArgs)
        Dim entry As QueueEntry = TryCast(e.Item.Tag, QueueEntry)
        ' Rows whose Tag is not a QueueEntry draw as neither playing nor played.
        Dim playing As Boolean = (entry IsNot Nothing AndAlso entry.Status = QueueStatus.Playing)
        Dim played As Boolean = (entry IsNot Nothing AndAlso entry.Status = QueueStatus.Played)

        Dim background As Color
        If playing Then
            ' Selection wins over the playing highlight, so a selected playing row shows the
            ' selection colour.
            background = If(e.Item.Selected, Theme.Selection, Theme.Playing)
        ElseIf e.Item.Selected Then
            background = Theme.Selection
        Else
            ' Stripes follow the item index, so removing a row shifts the stripe colour of every
            ' row below it.
            background = If(e.ItemIndex Mod 2 = 0, Theme.Panel, Theme.RowAlt)
        End If

        Using fill As New SolidBrush(background)
            e.Graphics.FillRectangle(fill, e.Bounds)
        End Using

        Dim foreground As Color = Theme.Text
        If playing Then foreground = Theme.Gold
        If played Then foreground = Theme.Muted

        ' Text starts 8 px in and stops 4 px short of the right edge; Math.Max keeps a very narrow
        ' column from giving a negative width.
        Dim area As New Rectangle(e.Bounds.X + 8, e.Bounds.Y, Math.Max(0, e.Bounds.Width - 12), e.Bounds.Height)
        TextRenderer.DrawText(e.Graphics, e.SubItem.Text, Font, area, foreground, TextFormatFlags.EndEllipsis Or TextFormatFlags.VerticalCenter)
    End Sub

    <DllImport("uxtheme.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function SetWindowTheme(ByVal hwnd As IntPtr, ByVal app As String, ByVal id As String) As Integer
    End Function
End Class
