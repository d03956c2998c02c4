' Four modal dialogs that work on the song library through LibraryDatabase. ScanDialog keeps the
' list of library folders and runs LibraryScanner on a worker task, posting progress and the final
' result back to the UI thread with BeginInvoke. HistoryDialog lists played requests, and
' LibraryFileDialog copies or moves one picked media file into a Root\Artist\Artist - Song layout
' and indexes it. RemoveSongDialog asks how a song should be removed. Each class has a shared
' entry method that builds the form inside Using, shows it modally, and reads a private result
' field before the form is disposed.
Imports System.IO
Imports System.Threading

''' <summary>
''' LibraryChanged becomes true after a folder is added or removed, after any scan that finished
''' without an exception (canceled ones included), or when the form closes while a scan is still
''' running.
''' </summary>
Public Class ScanDialog
    Inherits Form

    Private ReadOnly _db As LibraryDatabase
    Private ReadOnly _folders As New ListBox()
    Private ReadOnly _status As New Label()
    Private ReadOnly _bar As New ProgressBar()
    ''' <summary>
    ''' A new source is created for each scan. OnFormClosing is the only place that cancels it.
    ''' </summary>
    Private _cts As CancellationTokenSource
    ''' <summary>
    ''' Blocks a second scan while one is running. Finish clears it on the UI thread, whether the
    ''' scan succeeded, failed or was canceled.
    ''' </summary>
    Private _busy As Boolean
    Private _changed As Boolean

    Public Sub New(db As LibraryDatabase, autoStart As Boolean)
        _db = db
        Text = "Scan library folders"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(640, 460)
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        Theme.StyleForm(Me)

        _folders.Dock = DockStyle.Fill
        _folders.BackColor = Theme.App
        _folders.ForeColor = Theme.Text
        _folders.BorderStyle = BorderStyle.None
        _folders.Font = Theme.Ui

        _status.Dock = DockStyle.Bottom
        _status.Height = 36
        _status.ForeColor = Theme.Muted
        _status.Padding = New Padding(12, 8, 12, 0)
        _status.Text = "Add one or more folders on this PC, then scan."

        _bar.Dock = DockStyle.Bottom
        _bar.Height = 8

        ' The buttons are created as locals because no handler needs to reach them after
        ' construction.
        Dim buttons As New FlowLayoutPanel() With {.Dock = DockStyle.Bottom, .Height = 56, .Padding = New Padding(8), .FlowDirection = FlowDirection.LeftToRight}
        Dim addButton = VenueKit.ActionButton("Add folder", True)
        addButton.Width = 120
        Dim removeButton = VenueKit.ActionButton("Remove", False)
        removeButton.Width = 110
        Dim scanButton = VenueKit.ActionButton("Scan", False)
        scanButton.Width = 110
        Dim closeButton = VenueKit.ActionButton("Close", False)
        closeButton.Width = 110
        AddHandler addButton.Click, AddressOf AddFolder
        AddHandler removeButton.Click, AddressOf RemoveFolder
        ' The lambda drops sender and EventArgs because StartScan takes no parameters.
        AddHandler scanButton.Click, Sub() StartScan()
        AddHandler closeButton.Click, Sub() Close()
        buttons.Controls.Add(addButton)
        buttons.Controls.Add(removeButton)
        buttons.Controls.Add(scanButton)
        buttons.Controls.Add(closeButton)

        ' Docked controls added later claim the outer edge first. Added in this order, the buttons
        ' sit at the very bottom, the status label sits above them, the bar sits above the label,
        ' and the folder list fills the rest.
        Controls.Add(_folders)
        Controls.Add(_bar)
        Controls.Add(_status)
        Controls.Add(buttons)
        ' The folder list is filled before the autoStart check, so that check counts the folders
        ' actually stored in the database.
        ReloadFolders()

        ' The scan waits for Shown so the form has a window handle, which the BeginInvoke calls in
        ' Report and Finish need. When autoStart is set but there are no folders, nothing starts
        ' and the prompt text stays.
        If autoStart AndAlso _folders.Items.Count > 0 Then
            AddHandler Shown, Sub() StartScan()
        End If
    End Sub

    Public ReadOnly Property LibraryChanged As Boolean
        Get
            Return _changed
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds the list from the database on every change, so the list always shows what is stored
    ''' rather than what was typed.
    ''' </summary>
    Private Sub ReloadFolders()
        _folders.Items.Clear()
        For Each folder In _db.GetFolders()
            _folders.Items.Add(folder)
        Next
    End Sub

    Private Sub AddFolder(sender As Object, e As EventArgs)
        Using dialog As New FolderBrowserDialog()
            dialog.Description = "Choose a folder of karaoke files already on this PC"
            dialog.ShowNewFolderButton = False
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            ' The path goes to the database as picked. _changed is set even when the folder was
            ' already indexed.
            _db.AddFolder(dialog.SelectedPath)
            _changed = True
            ReloadFolders()
        End Using
    End Sub

    Private Sub RemoveFolder(sender As Object, e As EventArgs)
        If _folders.SelectedItem Is Nothing Then Return
        ' Items come only from GetFolders, so they are converted back to strings here.
        Dim folder = CStr(_folders.SelectedItem)
        If Not VenueDialog.Confirm(Me, "Remove folder",
            "Remove this folder from the index? The files stay on disk." & vbCrLf & folder) Then Return
        _db.RemoveFolder(folder)
        _changed = True
        ReloadFolders()
    End Sub

    ''' <summary>
    ''' The folder list and the token are captured on the UI thread before the worker starts. A
    ''' folder added during a scan is therefore not included, and the worker never reads the _cts
    ''' field.
    ''' </summary>
    Private Sub StartScan()
        If _busy Then Return
        Dim folders = _db.GetFolders()
        If folders.Count = 0 Then
            _status.Text = "Add a folder first."
            Return
        End If
        _busy = True
        _cts = New CancellationTokenSource()
        Dim scanner = New LibraryScanner(_db)
        Dim token = _cts.Token
        ' Any exception from Scan is caught and passed to Finish, so _busy is cleared even when
        ' the scan fails.
        Task.Run(Sub()
                     Dim result As ScanResult = Nothing
                     Dim failure As Exception = Nothing
                     Try
                         result = scanner.Scan(folders, AddressOf Report, token)
                     Catch ex As Exception
                         failure = ex
                     End Try
                     Try
                         BeginInvoke(Sub() Finish(result, failure))
                     Catch ex As InvalidOperationException
                         ' The dialog was closed and disposed first; a failure is still logged.
                         If failure IsNot Nothing Then AppLog.Write("Scan failed: " & failure.ToString())
                     End Try
                 End Sub)
    End Sub

    ''' <summary>
    ''' LibraryScanner calls this on the worker thread. The label and bar are updated through
    ''' BeginInvoke, and a disposed form is skipped.
    ''' </summary>
    Private Sub Report(progress As ScanProgress)
        If IsDisposed Then Return
        BeginInvoke(Sub()
                        ' Negative counts are clamped to zero before they are shown or applied to
                        ' the bar.
                        Dim total = Math.Max(progress.Total, 0)
                        Dim current = Math.Max(progress.Current, 0)
                        _status.Text = progress.Phase & "   " & current & " / " & total & "   " & progress.Detail
                        ' A zero total leaves the bar as it was. Maximum is set before Value, and
                        ' Value is capped at total. For example, Current 120 with Total 100 gives
                        ' Maximum 100 and Value 100, while the label still reads 120 / 100.
                        If total > 0 Then
                            _bar.Maximum = total
                            _bar.Value = Math.Min(total, current)
                        End If
                    End Sub)
    End Sub

    ''' <summary>
    ''' Runs on the UI thread through BeginInvoke. A failure only reports the error and leaves
    ''' _changed unchanged. Otherwise the counts are shown, for example "Canceled. Updated 3,
    ''' unchanged 10, removed 0."
    ''' </summary>
    Private Sub Finish(result As ScanResult, failure As Exception)
        _busy = False
        If failure IsNot Nothing Then
            _status.Text = failure.Message
            AppLog.Write("Scan failed: " & failure.ToString())
            Return
        End If
        ' A canceled scan still sets _changed, because any entries it updated before stopping are
        ' already in the database.
        _changed = True
        Dim message = "Updated " & result.Updated & ", unchanged " & result.Kept & ", removed " & result.Removed & "."
        If result.Canceled Then message = "Canceled. " & message
        _status.Text = message
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' This only requests cancellation and doesn't wait. The worker's result is posted to
        ' the form after it has closed, too late for Run, so the scan counts as a change now.
        If _busy AndAlso _cts IsNot Nothing Then
            _cts.Cancel()
            _changed = True
        End If
        MyBase.OnFormClosing(e)
    End Sub

    ''' <summary>
    ''' LibraryChanged is read before Using disposes the form. The form's own DialogResult is
    ''' ignored.
    ''' </summary>
    Public Shared Function Run(owner As IWin32Window, db As LibraryDatabase, autoStart As Boolean) As Boolean
        Using dialog As New ScanDialog(db, autoStart)
            dialog.ShowDialog(owner)
            Return dialog.LibraryChanged
        End Using
    End Function
End Class

''' <summary>
''' Shows at most 400 history rows, in the order LoadHistory returns them. PlayedUtc is displayed
''' exactly as stored.
''' </summary>
Public Class HistoryDialog
    Inherits Form

    Public Sub New(db As LibraryDatabase)
        Text = "Request history"
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(860, 520)
        MinimizeBox = False
        ShowInTaskbar = False
        Theme.StyleForm(Me)

        Dim list As New VenueList() With {.Dock = DockStyle.Fill}
        list.Columns.Add("When", 140)
        list.Columns.Add("Song", 240)
        list.Columns.Add("Artist", 180)
        list.Columns.Add("Requester", 140)
        list.Columns.Add("Table", 100)
        For Each entry In db.LoadHistory(400)
            Dim item As New ListViewItem(entry.PlayedUtc)
            item.SubItems.Add(entry.Title)
            item.SubItems.Add(entry.Artist)
            item.SubItems.Add(entry.Requester)
            item.SubItems.Add(entry.TableName)
            list.Items.Add(item)
        Next

        Dim closeButton = VenueKit.ActionButton("Close", True)
        closeButton.Width = 120
        closeButton.Dock = DockStyle.Right
        Dim bottom As New Panel() With {.Dock = DockStyle.Bottom, .Height = 56, .Padding = New Padding(12)}
        AddHandler closeButton.Click, Sub() Me.Close()
        bottom.Controls.Add(closeButton)
        ' When there is no history, a centered label replaces the list, so the list is never added
        ' to the form.
        If list.Items.Count = 0 Then
            Dim empty As New Label() With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter, .ForeColor = Theme.Muted, .Text = "No songs have been played yet."}
            Controls.Add(empty)
        Else
            Controls.Add(list)
        End If
        ' Added last, the bottom panel docks first at the bottom edge, and the list or the label
        ' fills the space above it.
        Controls.Add(bottom)
    End Sub

    Public Shared Sub ShowHistory(owner As IWin32Window, db As LibraryDatabase)
        Using dialog As New HistoryDialog(db)
            dialog.ShowDialog(owner)
        End Using
    End Sub
End Class

Public Class LibraryFileDialog
    Inherits Form

    ''' <summary>
    ''' Directory is the artist folder to create. IndexedPath is the file shown in the preview and
    ''' indexed after the transfer. Pairs maps each source file to its destination.
    ''' </summary>
    Private Class TransferPlan
        Public Property Directory As String
        Public Property IndexedPath As String
        Public ReadOnly Pairs As New List(Of Tuple(Of String, String))()
    End Class

    Private ReadOnly _db As LibraryDatabase
    Private ReadOnly _source As String
    Private ReadOnly _artist As TextBox
    Private ReadOnly _song As TextBox
    Private ReadOnly _folders As ComboBox
    Private ReadOnly _copy As RadioButton
    Private ReadOnly _move As RadioButton
    Private ReadOnly _preview As Label
    Private ReadOnly _error As Label
    ''' <summary>
    ''' Set only after every file has been transferred and the index entry written. Run returns this
    ''' value.
    ''' </summary>
    Private _done As Boolean

    Public Sub New(db As LibraryDatabase, source As String)
        _db = db
        _source = source
        Text = "Copy or move into the library"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(560, 420)
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        Theme.StyleForm(Me)
        ' The artist and song fields start with the values read from the picked file.
        Dim meta = MediaFiles.ReadSong(source)

        Dim root As New Panel() With {.Dock = DockStyle.Fill, .Padding = New Padding(16)}
        _error = New Label() With {.Dock = DockStyle.Bottom, .Height = 36, .ForeColor = Theme.Danger}
        _preview = New Label() With {.Dock = DockStyle.Bottom, .Height = 48, .ForeColor = Theme.Muted}
        Dim buttons As New FlowLayoutPanel() With {.Dock = DockStyle.Bottom, .Height = 56, .FlowDirection = FlowDirection.RightToLeft}
        Dim ok = VenueKit.ActionButton("Save into library", True)
        ok.Width = 180
        Dim cancel = VenueKit.ActionButton("Cancel", False)
        cancel.Width = 110
        ' With this DialogResult the Cancel button closes the modal form without a handler. It is
        ' also the form's CancelButton, so Esc does the same.
        cancel.DialogResult = DialogResult.Cancel
        AddHandler ok.Click, AddressOf Commit
        buttons.Controls.Add(ok)
        buttons.Controls.Add(cancel)

        _move = New RadioButton() With {.Text = "Move the file", .ForeColor = Theme.Text, .Dock = DockStyle.Top, .Height = 24}
        _copy = New RadioButton() With {.Text = "Copy the file", .ForeColor = Theme.Text, .Dock = DockStyle.Top, .Height = 24, .Checked = True}
        _folders = New ComboBox() With {.Dock = DockStyle.Top, .DropDownStyle = ComboBoxStyle.DropDownList, .BackColor = Theme.App, .ForeColor = Theme.Text, .FlatStyle = FlatStyle.Flat}
        Dim choose = VenueKit.ActionButton("Choose folder", False)
        choose.Dock = DockStyle.Top
        choose.Height = 34
        AddHandler choose.Click, AddressOf ChooseFolder

        _song = VenueKit.Field()
        _song.Text = meta.Title
        _artist = VenueKit.Field()
        _artist.Text = meta.Artist
        Dim fileLabel As New Label() With {.Text = Path.GetFileName(source), .Dock = DockStyle.Top, .Height = 24, .ForeColor = Theme.Gold}

        ' Docked controls added later claim the edge first, so each group here is added in reverse
        ' of its on-screen order. The file name is at the top, and each caption appears above its
        ' field.
        root.Controls.Add(_error)
        root.Controls.Add(_preview)
        root.Controls.Add(_move)
        root.Controls.Add(_copy)
        root.Controls.Add(_folders)
        root.Controls.Add(CaptionDock("Library folder"))
        root.Controls.Add(choose)
        root.Controls.Add(_song)
        root.Controls.Add(CaptionDock("Song name"))
        root.Controls.Add(_artist)
        root.Controls.Add(CaptionDock("Artist"))
        root.Controls.Add(fileLabel)
        Controls.Add(root)
        ' The buttons are added after root, so they take the bottom edge and root fills the rest
        ' of the form.
        Controls.Add(buttons)
        CancelButton = cancel

        For Each folder In _db.GetFolders()
            _folders.Items.Add(folder)
        Next
        ' The first folder is preselected so a usable preview appears straight away when any
        ' folder exists.
        If _folders.Items.Count > 0 Then _folders.SelectedIndex = 0
        AddHandler _artist.TextChanged, Sub() UpdatePreview()
        AddHandler _song.TextChanged, Sub() UpdatePreview()
        AddHandler _folders.SelectedIndexChanged, Sub() UpdatePreview()
        UpdatePreview()
    End Sub

    Private Shared Function CaptionDock(text As String) As Label
        Dim label = VenueKit.Caption(text, False)
        label.Dock = DockStyle.Top
        label.Padding = New Padding(0, 8, 0, 0)
        label.Height = 22
        label.AutoSize = False
        Return label
    End Function

    ''' <summary>
    ''' The picked folder is saved to the database right away, even if this dialog is canceled
    ''' later. The normalized path is used for the duplicate check, and selecting it triggers
    ''' SelectedIndexChanged, which refreshes the preview.
    ''' </summary>
    Private Sub ChooseFolder(sender As Object, e As EventArgs)
        Using dialog As New FolderBrowserDialog()
            dialog.Description = "Choose the library folder that should hold this artist"
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            _db.AddFolder(dialog.SelectedPath)
            Dim folder = MediaFiles.NormalizeFolder(dialog.SelectedPath)
            If Not _folders.Items.Contains(folder) Then _folders.Items.Add(folder)
            _folders.SelectedItem = folder
        End Using
    End Sub

    Private Sub UpdatePreview()
        Dim plan = DestinationPlan()
        If plan Is Nothing Then
            _preview.Text = "Choose a library folder. The file will be renamed Artist - Song."
            Return
        End If
        _preview.Text = plan.IndexedPath
    End Sub

    ''' <summary>
    ''' Returns Nothing when no folder is selected or when the cleaned artist or song name is empty.
    ''' Example: with artist ABBA, song Waterloo and a source x.mp3 that has a paired x.cdg, the
    ''' plan is Root\ABBA with x.cdg going to "ABBA - Waterloo.cdg" (the indexed path) and x.mp3
    ''' going to "ABBA - Waterloo.mp3".
    ''' </summary>
    Private Function DestinationPlan() As TransferPlan
        If _folders.SelectedItem Is Nothing Then Return Nothing
        Dim artist = MediaFiles.CleanFileName(_artist.Text)
        Dim song = MediaFiles.CleanFileName(_song.Text)
        If artist.Length = 0 OrElse song.Length = 0 Then Return Nothing
        Dim root = CStr(_folders.SelectedItem)
        Dim artistFolder = Path.Combine(root, artist)
        Dim plan As New TransferPlan() With {.Directory = artistFolder}
        Dim cdg = If(_source.EndsWith(".cdg", StringComparison.OrdinalIgnoreCase), _source, MediaFiles.FindPairedCdg(_source))
        ' The CDG pairing applies only to indexable audio or a .cdg source. Any other file, such
        ' as a video, falls through to the single-file branch even if a matching .cdg exists.
        If cdg IsNot Nothing AndAlso (MediaFiles.IsIndexableAudio(_source) OrElse _source.EndsWith(".cdg", StringComparison.OrdinalIgnoreCase)) Then
            Dim audio = If(_source.EndsWith(".cdg", StringComparison.OrdinalIgnoreCase), MediaFiles.FindPairedAudio(_source), _source)
            plan.IndexedPath = Path.Combine(artistFolder, artist & " - " & song & ".cdg")
            plan.Pairs.Add(Tuple.Create(cdg, plan.IndexedPath))
            ' A .cdg with no audio found beside it is planned alone, but it is still the indexed
            ' path.
            If audio IsNot Nothing Then
                plan.Pairs.Add(Tuple.Create(audio, Path.Combine(artistFolder, artist & " - " & song & Path.GetExtension(audio))))
            End If
        Else
            ' A single file keeps its own extension under the new Artist - Song name.
            plan.IndexedPath = Path.Combine(artistFolder, artist & " - " & song & Path.GetExtension(_source))
            plan.Pairs.Add(Tuple.Create(_source, plan.IndexedPath))
        End If
        Return plan
    End Function

    ''' <summary>
    ''' Every destination is checked before any file is touched, so a name clash stops the commit
    ''' with nothing moved. A destination equal to its own source is allowed, which lets a file
    ''' already in place be saved again. An exception partway through leaves the earlier pairs
    ''' transferred, and the dialog stays open to show the message.
    ''' </summary>
    Private Sub Commit(sender As Object, e As EventArgs)
        Dim plan = DestinationPlan()
        If plan Is Nothing Then
            _error.Text = "Artist, song name, and a library folder are required."
            Return
        End If
        For Each pair In plan.Pairs
            If File.Exists(pair.Item2) AndAlso
               Not String.Equals(Path.GetFullPath(pair.Item1), Path.GetFullPath(pair.Item2), StringComparison.OrdinalIgnoreCase) Then
                _error.Text = "A file with that name is already in the library."
                Return
            End If
        Next
        Try
            Directory.CreateDirectory(plan.Directory)
            For Each pair In plan.Pairs
                Transfer(pair.Item1, pair.Item2, _move.Checked)
                ' On a move, the old path is removed from the index so the song is not listed
                ' twice.
                If _move.Checked Then _db.DeleteSongByPath(pair.Item1)
            Next
            ' The new index entry is built by reading the file at its new path, not straight from
            ' the text boxes.
            _db.UpsertSong(MediaFiles.ReadSong(plan.IndexedPath))
            _done = True
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            _error.Text = ex.Message
            AppLog.Write("Library file transfer failed: " & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Moving to the same full path, compared case-insensitively, does nothing. A move that throws
    ''' IOException is retried as a copy followed by deleting the source. The copy never overwrites,
    ''' so an existing destination makes it throw.
    ''' </summary>
    Private Shared Sub Transfer(source As String, dest As String, move As Boolean)
        If String.Equals(Path.GetFullPath(source), Path.GetFullPath(dest), StringComparison.OrdinalIgnoreCase) Then Return
        Directory.CreateDirectory(Path.GetDirectoryName(dest))
        If move Then
            Try
                File.Move(source, dest)
                Return
            Catch ex As IOException
                AppLog.Write("Move fell back to copy: " & ex.Message)
            End Try
        End If
        File.Copy(source, dest, False)
        If move Then File.Delete(source)
    End Sub

    ''' <summary>
    ''' The file filter limits what is offered, but a name typed into the box can bypass it, so
    ''' IsSupported is checked again. The return value is true only when the library dialog
    ''' completed a transfer.
    ''' </summary>
    Public Shared Function Run(owner As IWin32Window, db As LibraryDatabase) As Boolean
        Using open As New OpenFileDialog()
            open.Title = "Choose a file already on this PC"
            open.Filter = "Karaoke media|*.mp3;*.wav;*.mp4;*.mpg;*.mpeg;*.dat;*.mkv;*.mov;*.avi;*.cdg"
            If open.ShowDialog(owner) <> DialogResult.OK Then Return False
            If Not MediaFiles.IsSupported(open.FileName) Then
                VenueDialog.Alert(owner, "Library", "That file is not one of the supported formats.")
                Return False
            End If
            Using dialog As New LibraryFileDialog(db, open.FileName)
                dialog.ShowDialog(owner)
                Return dialog._done
            End Using
        End Using
    End Function
End Class

Public Class RemoveSongDialog
    Inherits Form

    ''' <summary>
    ''' Starts as Cancel, so closing with the title-bar button, with Esc or with Cancel all report
    ''' Cancel. Only the two action buttons change it.
    ''' </summary>
    Private _choice As RemoveSongChoice = RemoveSongChoice.Cancel

    Public Sub New(title As String, artist As String)
        Text = "Remove song"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(460, 248)
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        Theme.StyleForm(Me)

        Dim head As New Label() With {.Text = title & vbCrLf & artist, .Dock = DockStyle.Top, .Height = 52, .ForeColor = Theme.Gold, .Font = Theme.UiBold}
        Dim note As New Label() With {.Text = "The file stays on disk unless you choose to delete that one file.", .Dock = DockStyle.Top, .Height = 40, .ForeColor = Theme.Muted, .Font = Theme.Ui}
        Dim buttons As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .Padding = New Padding(0, 8, 0, 0)}

        Dim libraryOnly As New GoldButton() With {.Text = "Remove from library only", .Width = 436, .Height = 36, .Margin = New Padding(0, 0, 0, 8), .Primary = True}
        Dim deleteFile As New GoldButton() With {.Text = "Also delete the file on disk", .Width = 436, .Height = 36, .Margin = New Padding(0, 0, 0, 8), .Primary = False}
        Dim cancel As New GoldButton() With {.Text = "Cancel", .Width = 436, .Height = 36, .Margin = New Padding(0), .DialogResult = DialogResult.Cancel}
        AddHandler libraryOnly.Click, Sub()
                                          _choice = RemoveSongChoice.LibraryOnly
                                          DialogResult = DialogResult.OK
                                          Close()
                                      End Sub
        AddHandler deleteFile.Click, Sub()
                                         _choice = RemoveSongChoice.DeleteFile
                                         DialogResult = DialogResult.OK
                                         Close()
                                     End Sub
        buttons.Controls.Add(libraryOnly)
        buttons.Controls.Add(deleteFile)
        buttons.Controls.Add(cancel)
        ' Added in reverse so that, after docking, the heading is at the top, the note is below
        ' it, and the buttons fill the rest.
        Controls.Add(buttons)
        Controls.Add(note)
        Controls.Add(head)
        CancelButton = cancel
        ' Enter chooses the non-destructive option. Deleting the file always needs an explicit
        ' click.
        AcceptButton = libraryOnly
    End Sub

    ''' <summary>
    ''' The choice is read before the form is disposed. The caller decides what removing or deleting
    ''' actually does.
    ''' </summary>
    Public Shared Function Ask(owner As IWin32Window, title As String, artist As String) As RemoveSongChoice
        Using dialog As New RemoveSongDialog(title, artist)
            dialog.ShowDialog(owner)
            Return dialog._choice
        End Using
    End Function
End Class
