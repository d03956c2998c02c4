' The operator's main window, where songs are found in the local library, queued with a singer and
' table, played, and sent to the audience screen. The constructor builds every control through
' BuildUi, and OnLoad then opens the database, restores the saved window, volume and sort
' settings, loads the songs and tonight's queue, and starts a 200 ms clock that keeps the seek bar
' current. Queue entries move from Queued to Playing to Played. StartEntry, MarkPlayed, FindStatus
' and NextQueued drive those moves, and each change is written to the database before the list is
' redrawn by RefreshQueue. One StageState object is handed to the engine, the small preview and
' the broadcast form. Most handlers return early while the database or engine is still Nothing, so
' they do nothing if startup failed.
Imports System.IO

''' <summary>The operator console. Songs are found, picked, and requested here. The song
''' still plays on this screen; pressing Broadcast sends it to the TV.</summary>
Public Class OperatorForm
    Inherits Form

    ' Fixed width of the index column. The text stays centred inside it.
    Private Const RowNumberColumnWidth As Integer = 64

    ''' <summary>
    ''' The same StageState instance is passed to ShowEngine, the StageView preview and every
    ''' BroadcastForm created here. ToggleBlackout changes only this object's Blackout flag.
    ''' </summary>
    Private ReadOnly _stage As New StageState()
    ''' <summary>
    ''' A single ToolTip serves the key-change controls. UpdatePitchUi swaps its texts whenever
    ''' pitch availability changes.
    ''' </summary>
    Private ReadOnly _tips As New ToolTip()

    ''' <summary>
    ''' Stays Nothing if OnLoad fails before creating it. Every menu action that needs the catalog
    ''' checks for Nothing first.
    ''' </summary>
    Private _db As LibraryDatabase
    ''' <summary>
    ''' Created in OnLoad after the database. Transport, pitch and clock handlers test it for
    ''' Nothing, so they stay inert until it exists.
    ''' </summary>
    Private _engine As ShowEngine
    ''' <summary>
    ''' Created lazily by SendToScreen and reused until it is disposed. A disposed instance is
    ''' replaced on the next broadcast.
    ''' </summary>
    Private _broadcast As BroadcastForm

    ''' <summary>
    ''' The whole catalog as loaded by LoadLibrary. SortLibrary reorders it in place.
    ''' </summary>
    Private _songs As New List(Of Song)()
    ''' <summary>
    ''' Backs the virtual library list by index. When there is no search term it is the very same
    ''' list object as _songs, not a copy.
    ''' </summary>
    Private _filtered As New List(Of Song)()
    ''' <summary>
    ''' The in-memory copy of tonight's queue. RefreshQueue sorts it by SortOrder, and status and
    ''' order changes are written to the database as well.
    ''' </summary>
    Private _queue As New List(Of QueueEntry)()
    Private _clock As Timer
    ''' <summary>
    ''' True from the seek slider's MouseDown until DragFinished. While it is set, OnClock leaves
    ''' the slider alone so the position being dragged is not overwritten.
    ''' </summary>
    Private _seeking As Boolean

    ' The library search, the two song lists, and their notes.
    Private _search As SearchBox
    Private _library As VenueList
    Private _queueView As VenueList
    Private _empty As Label
    Private _count As Label

    ' Now playing, and the transport.
    Private _nowTitle As Label
    Private _nowArtist As Label
    Private _nowWho As Label
    Private _timeLabel As Label
    Private _volumeLabel As Label
    Private _pitchValue As Label
    Private _seek As GoldSlider
    Private _volume As GoldSlider
    Private _pitchMinus As GoldButton
    Private _pitchPlus As GoldButton
    Private _pitchReset As GoldButton
    Private _broadcastButton As GoldButton
    Private _blackoutButton As GoldButton

    ' Whether anything is going out, and the status strip at the bottom.
    Private _air As Label
    Private _status As Label

    ' The small live preview of what the audience sees, at the top of Now playing.
    Private _preview As StageView

    ' What order the library is shown in: most played, A-Z, or Z-A.
    Private _librarySort As String = "az"
    ''' <summary>
    ''' Kept so UpdateSortChecks can tick the item that matches the current sort.
    ''' </summary>
    Private _sortPlayed As ToolStripMenuItem
    Private _sortAz As ToolStripMenuItem
    Private _sortZa As ToolStripMenuItem

    Public Sub New()
        Text = "selroRia"
        Theme.StyleForm(Me)
        ' Failing to read the executable's icon is ignored, and the form keeps its default icon.
        Try
            Dim appIcon As Icon = System.Drawing.Icon.ExtractAssociatedIcon(System.Windows.Forms.Application.ExecutablePath)
            If appIcon IsNot Nothing Then Icon = appIcon
        Catch
        End Try
        MinimumSize = New Size(1180, 720)
        Size = New Size(1440, 900)
        StartPosition = FormStartPosition.CenterScreen
        KeyPreview = True
        AllowDrop = True
        ' BuildUi has to run here, before OnLoad, because OnLoad writes straight into the volume
        ' slider, the labels and the lists it creates.
        BuildUi()
        AddHandler DragEnter, AddressOf OnFileDragEnter
        AddHandler DragDrop, AddressOf OnFileDragDrop
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        Try
            ' The database comes first because RestoreWindow, the volume and sort settings, the
            ' library and the queue all read from it.
            _db = New LibraryDatabase(AppPaths.DatabaseFile())
            RestoreWindow()

            ' The engine's NaturalEnd, Failed and PitchChanged events are wired at once, so the
            ' queue advances and the key buttons follow the engine from the first song on.
            _engine = New ShowEngine(_stage)
            AddHandler _engine.NaturalEnd, AddressOf OnNaturalEnd
            AddHandler _engine.Failed, AddressOf OnPlaybackFailed
            AddHandler _engine.PitchChanged, Sub() UpdatePitchUi()

            Dim savedVolume As Integer = 80
            ' A missing setting falls back to "80". If the stored text is not a number, TryParse
            ' leaves savedVolume at 0, so the slider starts at 0.
            Integer.TryParse(_db.GetSetting("volume", "80"), savedVolume)
            ' The value is clamped to 0..100, so a stored "150" becomes 100. The engine volume and
            ' the label are then set directly on the next two lines instead of through the
            ' slider's ValueChanged handler.
            _volume.SetValueSilent(Math.Max(0, Math.Min(100, savedVolume)))
            _engine.Volume = _volume.Value
            _volumeLabel.Text = _volume.Value.ToString()

            _librarySort = _db.GetSetting("library-sort", "az")
            ' Any unrecognised stored sort, including an empty one, is treated as A–Z.
            If _librarySort <> "played" AndAlso _librarySort <> "za" Then _librarySort = "az"
            UpdateSortChecks()

            ' Correct songs whose artist is stored as a catalog number.
            Dim repaired As Integer = _db.RepairCatalogArtists()

            ' The library loads before the queue, so ApplyFilter has songs to show by the time the
            ' first status message reports the count.
            LoadLibrary()
            _queue = _db.LoadQueue()

            ' A song never becomes "now playing" by itself. If the app last closed in
            ' the middle of one, that song did not carry on playing; drop it back to
            ' the queue so Play picks it up again.
            Dim leftPlaying = FindStatus(QueueStatus.Playing)
            If leftPlaying IsNot Nothing Then
                leftPlaying.Status = QueueStatus.Queued
                _db.UpdateQueueStatus(leftPlaying.Id, leftPlaying.Status)
            End If
            ' The queue, the Now playing card, the key buttons and the on-air note are all drawn
            ' from the restored state before the clock starts.
            RefreshQueue()
            ShowNow(Nothing)
            UpdatePitchUi()
            UpdateAir()

            ' Every 200 ms OnClock copies the engine's length and position into the seek bar and
            ' time label, five times a second.
            _clock = New Timer With {.Interval = 200}
            AddHandler _clock.Tick, AddressOf OnClock
            _clock.Start()
            Dim ready As String = "Ready. " & _songs.Count.ToString() & " songs in the local library."
            If repaired > 0 Then
                ready &= " Corrected " & repaired.ToString() & " songs whose artist was a catalog number."
            End If
            SetStatus(ready)
        Catch ex As Exception
            ' The full exception goes to the log and only its message to the operator. The
            ' broadcast and key buttons are then disabled, while _db or _engine may be left
            ' Nothing.
            AppLog.Write("Startup failed: " & ex.ToString())
            VenueDialog.Alert(Me, "selroRia", ex.Message)
            SetPlaybackEnabled(False)
        End Try
    End Sub

    ' Everything on screen, built once.
    Private Sub BuildUi()
        ' Menu items are built with Command. A key other than Keys.None becomes the item's
        ' shortcut.
        Dim menu = New MenuStrip() With {.Dock = DockStyle.Top, .BackColor = Theme.Panel, .ForeColor = Theme.Text}
        menu.Renderer = New ToolStripProfessionalRenderer(New VenueColorTable())
        Dim file = New ToolStripMenuItem("File") With {.ForeColor = Theme.Text}
        file.DropDownItems.Add(Command("Open into queue...", AddressOf OpenIntoQueue, Keys.Control Or Keys.O))
        file.DropDownItems.Add(Command("Play file now...", AddressOf PlayFileNow, Keys.None))
        file.DropDownItems.Add(Command("Copy or move into library...", AddressOf ImportFile, Keys.None))
        file.DropDownItems.Add(New ToolStripSeparator())
        file.DropDownItems.Add(Command("Backup database...", AddressOf BackupDatabase, Keys.None))
        file.DropDownItems.Add(Command("Exit", Sub() Close(), Keys.None))

        Dim library = New ToolStripMenuItem("Library") With {.ForeColor = Theme.Text}
        library.DropDownItems.Add(Command("Scan folders...", Sub() Scan(False), Keys.None))
        library.DropDownItems.Add(Command("Rescan folders", Sub() Scan(True), Keys.None))
        library.DropDownItems.Add(Command("Request history...", AddressOf ShowHistory, Keys.None))
        library.DropDownItems.Add(New ToolStripSeparator())
        ' These three items are kept in fields so that UpdateSortChecks can tick the active sort.
        _sortPlayed = Command("Sort by most played", Sub() SetLibrarySort("played"), Keys.None)
        _sortAz = Command("Sort A–Z", Sub() SetLibrarySort("az"), Keys.None)
        _sortZa = Command("Sort Z–A", Sub() SetLibrarySort("za"), Keys.None)
        library.DropDownItems.Add(_sortPlayed)
        library.DropDownItems.Add(_sortAz)
        library.DropDownItems.Add(_sortZa)
        library.DropDownItems.Add(New ToolStripSeparator())
        library.DropDownItems.Add(Command("Remove song...", AddressOf RemoveLibrarySong, Keys.None))
        library.DropDownItems.Add(Command("Clean the song library...", AddressOf CleanSongLibrary, Keys.None))
        library.DropDownItems.Add(Command("Save song data", AddressOf SaveSongData, Keys.None))
        library.DropDownItems.Add(Command("Load saved song data...", AddressOf LoadSongData, Keys.None))

        Dim broadcast = New ToolStripMenuItem("Broadcast") With {.ForeColor = Theme.Text}
        ' F11 is also caught in ProcessCmdKey, which calls SendToScreen and reports the key as
        ' handled.
        broadcast.DropDownItems.Add(Command("Send to screen", AddressOf SendToScreen, Keys.F11))
        broadcast.DropDownItems.Add(Command("Stop broadcast", AddressOf StopBroadcast, Keys.None))
        broadcast.DropDownItems.Add(Command("Blackout", AddressOf ToggleBlackout, Keys.None))

        Dim queueMenu = New ToolStripMenuItem("Queue") With {.ForeColor = Theme.Text}
        queueMenu.DropDownItems.Add(Command("Clear tonight's queue", AddressOf ClearQueue, Keys.None))

        Dim help = New ToolStripMenuItem("Help") With {.ForeColor = Theme.Text}
        help.DropDownItems.Add(Command("About...", AddressOf ShowAbout, Keys.None))
        menu.Items.AddRange(New ToolStripItem() {file, library, broadcast, queueMenu, help})

        ' Broadcast, blackout, and the on-air note run under the menu, not in it.
        Dim actions = New Panel() With {
            .Dock = DockStyle.Top,
            .Height = 72,
            .BackColor = Theme.App,
            .Padding = New Padding(8, 8, 16, 8)}

        Dim brandArea = New Panel() With {.Dock = DockStyle.Left, .Width = 250, .BackColor = Theme.App}
        brandArea.Controls.Add(New Label() With {
            .Text = "KARAOKE", .Dock = DockStyle.Fill, .ForeColor = Theme.Muted,
            .Font = Theme.BrandSmall, .TextAlign = ContentAlignment.MiddleLeft})
        brandArea.Controls.Add(New Label() With {
            .Text = "lordetro", .Dock = DockStyle.Left, .Width = 148, .ForeColor = Theme.Gold,
            .Font = Theme.Brand, .TextAlign = ContentAlignment.MiddleLeft,
            .Padding = New Padding(8, 0, 0, 0)})

        _air = New Label() With {
            .Dock = DockStyle.Right, .Width = 280, .ForeColor = Theme.Gold,
            .TextAlign = ContentAlignment.MiddleRight, .Text = "Off air"}

        Dim buttons = New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False, .BackColor = Theme.App}
        ' The first argument appears to mark the primary button. Broadcast is the only true one in
        ' this strip, and UpdateAir later rewrites its text.
        _broadcastButton = VenueKit.ActionButton("Broadcast", True)
        _broadcastButton.Width = 160
        _blackoutButton = VenueKit.ActionButton("Blackout", False)
        _blackoutButton.Width = 130
        Dim openFileButton = VenueKit.ActionButton("Open file", False)
        openFileButton.Width = 120
        AddHandler _broadcastButton.Click, AddressOf ToggleBroadcast
        AddHandler _blackoutButton.Click, AddressOf ToggleBlackout
        AddHandler openFileButton.Click, AddressOf OpenIntoQueue
        buttons.Controls.AddRange(New Control() {_broadcastButton, _blackoutButton, openFileButton})
        ' The Fill panel is added first so that the Right and Left panels added after it take
        ' their edges, and the buttons get the space left between them.
        actions.Controls.Add(buttons)
        actions.Controls.Add(_air)
        actions.Controls.Add(brandArea)

        ' The library wants the room; the now-playing card narrows for the queue.
        Dim split = New TableLayoutPanel() With {
            .Dock = DockStyle.Fill, .ColumnCount = 3, .RowCount = 1, .BackColor = Theme.App,
            .Padding = New Padding(8)}
        split.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 52.0F))
        split.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 328.0F))
        split.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 48.0F))
        split.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        split.Controls.Add(BuildLibrary(), 0, 0)
        split.Controls.Add(BuildNowPlaying(), 1, 0)
        split.Controls.Add(BuildQueue(), 2, 0)

        _status = New Label() With {
            .Dock = DockStyle.Bottom, .Height = 28, .ForeColor = Theme.Muted,
            .BackColor = Theme.Panel, .TextAlign = ContentAlignment.MiddleLeft,
            .Padding = New Padding(16, 0, 12, 0), .Text = "Starting"}

        ' Added in this order, the menu (added last) docks at the very top with the action strip
        ' under it. The status strip takes the bottom edge, and the three-column split fills the
        ' middle.
        Controls.Add(split)
        Controls.Add(_status)
        Controls.Add(actions)
        Controls.Add(menu)
        MainMenuStrip = menu
    End Sub

    ' ── Song library ──────────────────────────────────────────────────────────────

    Private Function BuildLibrary() As Control
        ' The library card: a search box, a count, the virtual song list with an empty-state
        ' overlay, and Scan, Add and Remove buttons.
        Dim card = New Card("Song library")
        _search = New SearchBox() With {.Dock = DockStyle.Top}
        AddHandler _search.SearchChanged, Sub() ApplyFilter()
        _count = New Label() With {
            .Dock = DockStyle.Top, .Height = 24, .ForeColor = Theme.Muted,
            .TextAlign = ContentAlignment.MiddleLeft, .Text = "0 songs"}

        Dim buttons = ButtonRow(44,
            Named(VenueKit.ActionButton("Scan folders", False), "scan"),
            Named(VenueKit.ActionButton("Add to tonight", True), "add"),
            Named(VenueKit.ActionButton("Remove", False), "remove"))
        buttons.Dock = DockStyle.Bottom
        ' The buttons are reached by position, in the order given to ButtonRow: 0 Scan, 1 Add to
        ' tonight, 2 Remove.
        AddHandler buttons.Controls(0).Click, Sub() Scan(False)
        AddHandler buttons.Controls(1).Click, AddressOf AddSelectedToQueue
        AddHandler buttons.Controls(2).Click, AddressOf RemoveLibrarySong

        ' In virtual mode the list stores no rows. It asks RetrieveSong for each visible index,
        ' and ApplyFilter sets how many rows there are.
        _library = New VenueList() With {.Dock = DockStyle.Fill, .VirtualMode = True}
        _library.Columns.Add("#", RowNumberColumnWidth)
        _library.Columns.Add("Title", 220)
        _library.Columns.Add("Artist", 140)
        _library.Columns.Add("Plays", 56)
        _library.Columns.Add("Time", 56)
        _library.Columns.Add("Format", 68)
        AddHandler _library.RetrieveVirtualItem, AddressOf RetrieveSong
        AddHandler _library.DoubleClick, AddressOf AddSelectedToQueue
        ' The preferred widths repeat the column widths above, with Title and Artist as the
        ' flexible columns. SizeColumns does nothing if these arrays and the column count differ.
        AddHandler _library.Resize, Sub() SizeColumns(_library,
            {RowNumberColumnWidth, 220, 140, 56, 56, 68}, {False, True, True, False, False, False})
        ' An overlay on top of the list. ApplyFilter sets its text and visibility and brings it to
        ' the front when there is nothing to show.
        _empty = New Label() With {
            .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter,
            .ForeColor = Theme.Muted, .BackColor = Theme.Panel, .Visible = False,
            .Text = "No songs yet. Scan a folder on this PC."}

        Dim listArea = New Panel() With {.Dock = DockStyle.Fill, .BackColor = Theme.Panel}
        listArea.Controls.Add(_library)
        listArea.Controls.Add(_empty)

        ' The Fill area is added first. The bottom buttons come next, and the search box, added
        ' last, docks above the count at the top.
        card.Body.Controls.Add(listArea)
        card.Body.Controls.Add(buttons)
        card.Body.Controls.Add(_count)
        card.Body.Controls.Add(_search)
        Return card
    End Function

    ' ── Now playing ───────────────────────────────────────────────────────────────

    Private Function BuildNowPlaying() As Control
        ' The Now playing card: live preview, title/artist/singer labels, transport buttons, seek
        ' bar, volume and key controls.
        Dim card = New Card("Now playing")

        ' What the audience is watching, small and live, holding the top of the card.
        _preview = New StageView(_stage) With {.Dock = DockStyle.Fill, .Margin = New Padding(0)}
        ' Fixed height regardless of width, so the controls below never move.
        Dim previewHost = New Panel() With {
            .Dock = DockStyle.Top, .Height = 88, .BackColor = Theme.Panel,
            .Padding = New Padding(4, 6, 4, 2)}
        ' The song title is the loudest thing on the card; the artist below it;
        ' the singer and table at the bottom.
        _nowWho = New Label() With {
            .Dock = DockStyle.Bottom, .Height = 22, .ForeColor = Theme.Gold,
            .AutoEllipsis = True, .Text = ""}
        _nowArtist = New Label() With {
            .Dock = DockStyle.Bottom, .Height = 24, .ForeColor = Theme.Muted,
            .Font = Theme.NowArtist, .AutoEllipsis = True,
            .Text = "The audience sees the lordetro wordmark."}
        _nowTitle = New Label() With {
            .Dock = DockStyle.Fill, .ForeColor = Theme.Text, .Font = Theme.NowTitle,
            .AutoEllipsis = True, .Text = "Nothing playing"}
        ' The title fills whatever the two bottom-docked labels leave. _nowWho, added last, sits
        ' at the very bottom with the artist just above it.
        previewHost.Controls.Add(_nowTitle)
        previewHost.Controls.Add(_nowArtist)
        previewHost.Controls.Add(_nowWho)

        ' Transport buttons by position: 0 Play, 1 Pause, 2 Stop, 3 Next.
        Dim transport = ButtonRow(40, VenueKit.ActionButton("Play", True),
                                  VenueKit.ActionButton("Pause", False),
                                  VenueKit.ActionButton("Stop", False),
                                  VenueKit.ActionButton("Next", False))
        transport.Dock = DockStyle.Top
        AddHandler transport.Controls(0).Click, AddressOf PlayTransport
        ' The null-conditional call makes Pause a no-op until the engine exists.
        AddHandler transport.Controls(1).Click, Sub() _engine?.PausePlay()
        AddHandler transport.Controls(2).Click, AddressOf StopShow
        AddHandler transport.Controls(3).Click, AddressOf PlayNext

        ' Maximum stays 0 until OnClock sets it from the song length in milliseconds.
        _seek = New GoldSlider() With {.Dock = DockStyle.Fill, .Maximum = 0}
        _timeLabel = New Label() With {
            .Dock = DockStyle.Right, .Width = 96, .ForeColor = Theme.Muted,
            .TextAlign = ContentAlignment.MiddleRight, .Text = "0:00 / 0:00"}
        Dim seekRow = New Panel() With {
            .Dock = DockStyle.Top, .Height = 32, .Padding = New Padding(0, 2, 0, 0)}
        seekRow.Controls.Add(_seek)
        seekRow.Controls.Add(_timeLabel)
        ' The slider value is in milliseconds, so it goes straight to SeekMs once the drag ends.
        ' The flag is cleared first so the clock resumes updating.
        AddHandler _seek.DragFinished, Sub()
                                           _seeking = False
                                           _engine?.SeekMs(_seek.Value)
                                       End Sub
        AddHandler _seek.MouseDown, Sub() _seeking = True

        ' The initial 80 matches the volume default used in OnLoad when no setting is stored.
        _volume = New GoldSlider() With {.Dock = DockStyle.Fill, .Maximum = 100, .Value = 80}
        _volumeLabel = New Label() With {
            .Dock = DockStyle.Right, .Width = 36, .ForeColor = Theme.Gold,
            .TextAlign = ContentAlignment.MiddleRight, .Text = "80"}
        Dim volumeLabel = New Label() With {
            .Dock = DockStyle.Left, .Width = 58, .ForeColor = Theme.Muted,
            .TextAlign = ContentAlignment.MiddleLeft, .Text = "Volume"}
        Dim volumeRow = New Panel() With {
            .Dock = DockStyle.Top, .Height = 32, .Padding = New Padding(0, 0, 0, 0)}
        volumeRow.Controls.Add(_volume)
        volumeRow.Controls.Add(_volumeLabel)
        volumeRow.Controls.Add(volumeLabel)
        ' Drags and clicks on the slider update both the label and the engine volume. Before
        ' OnLoad the engine is Nothing, and only the label changes.
        AddHandler _volume.ValueChanged, Sub()
                                             _volumeLabel.Text = _volume.Value.ToString()
                                             If _engine IsNot Nothing Then _engine.Volume = _volume.Value
                                         End Sub
        ' Key change, one semitone at a time. The tooltips say why it is off
        ' when it is.
        _pitchMinus = VenueKit.ActionButton("-", False)
        _pitchPlus = VenueKit.ActionButton("+", False)
        _pitchReset = VenueKit.ActionButton("Reset", False)
        _pitchMinus.Width = 40
        _pitchPlus.Width = 40
        _pitchReset.Width = 72
        _pitchMinus.Margin = New Padding(2, 2, 2, 0)
        _pitchPlus.Margin = New Padding(2, 2, 2, 0)
        _pitchReset.Margin = New Padding(2, 2, 2, 0)
        ' All three start disabled. UpdatePitchUi enables them only when the engine reports that
        ' pitch is available.
        _pitchMinus.Enabled = False
        _pitchPlus.Enabled = False
        _pitchReset.Enabled = False
        _pitchValue = New Label() With {
            .Width = 52, .Height = 36, .AutoSize = False,
            .Margin = New Padding(2, 2, 2, 0),
            .ForeColor = Theme.Gold, .TextAlign = ContentAlignment.MiddleCenter,
            .Font = Theme.UiBold, .Text = "Off"}
        Dim pitchLabel = New Label() With {
            .Width = 40, .Height = 36, .AutoSize = False,
            .Margin = New Padding(2, 2, 2, 0),
            .ForeColor = Theme.Muted, .TextAlign = ContentAlignment.MiddleLeft,
            .Text = "Key"}
        ' A row of its own, with the key buttons laid out in a line from the left.
        Dim pitchRow = New FlowLayoutPanel() With {
            .Dock = DockStyle.Top, .Height = 42, .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False, .Padding = New Padding(0, 2, 0, 0)}
        pitchRow.Controls.Add(pitchLabel)
        pitchRow.Controls.Add(_pitchMinus)
        pitchRow.Controls.Add(_pitchValue)
        pitchRow.Controls.Add(_pitchPlus)
        pitchRow.Controls.Add(_pitchReset)
        ' ChangePitch takes a relative step, so these buttons move one semitone down or up.
        AddHandler _pitchMinus.Click, Sub()
                                             If _engine IsNot Nothing Then _engine.ChangePitch(-1)
                                         End Sub
        AddHandler _pitchPlus.Click, Sub()
                                             If _engine IsNot Nothing Then _engine.ChangePitch(+1)
                                         End Sub
        AddHandler _pitchReset.Click, Sub()
                                             If _engine Is Nothing Then Return
                                             ' Reset sends the negated current pitch as a single
                                             ' step. At +3 it calls ChangePitch(-3). At 0 nothing
                                             ' is sent.
                                             Dim reset = -_engine.Pitch
                                             If reset <> 0 Then _engine.ChangePitch(reset)
                                         End Sub

        ' The preview keeps a 16:9 picture plus its padding, between 128 and
        ' 160 pixels tall, at the width the card gives it.
        Dim preview = New Panel() With {
            .Dock = DockStyle.Top, .Height = 152, .BackColor = Color.Black,
            .Padding = New Padding(0, 0, 0, 8)}
        ' Height is width*9\16 plus the vertical padding (8), clamped to 128..160. A 240 px width
        ' gives 135+8 = 143, 320 px gives 188 and is capped at 160, and 100 px gives 64 and is
        ' raised to 128.
        AddHandler preview.SizeChanged, Sub()
                                            Dim panelWidth As Integer = Math.Max(0, preview.ClientSize.Width)
                                            Dim wanted As Integer =
                                                Math.Max(128, Math.Min(160, (panelWidth * 9) \ 16 + preview.Padding.Vertical))
                                            ' Setting Height raises SizeChanged again. The
                                            ' inequality check stops that from repeating once the
                                            ' height is right.
                                            If preview.Height <> wanted Then preview.Height = wanted
                                        End Sub
        preview.Controls.Add(_preview)

        ' Each is docked Top, and the one added last sits highest. From the top down the card
        ' reads preview, title labels, transport, seek, volume, key.
        card.Body.Controls.Add(pitchRow)
        card.Body.Controls.Add(volumeRow)
        card.Body.Controls.Add(seekRow)
        card.Body.Controls.Add(transport)
        card.Body.Controls.Add(previewHost)
        card.Body.Controls.Add(preview)
        Return card
    End Function

    ' ── Tonight's queue ───────────────────────────────────────────────────────────

    Private Function BuildQueue() As Control
        ' Not virtual: RefreshQueue rebuilds every row and stores its QueueEntry in the row's Tag,
        ' which SelectedQueue reads back.
        Dim card = New Card("Tonight's queue")
        _queueView = New VenueList() With {.Dock = DockStyle.Fill}
        _queueView.Columns.Add("#", RowNumberColumnWidth)
        _queueView.Columns.Add("Song", 160)
        _queueView.Columns.Add("Artist", 100)
        _queueView.Columns.Add("Requester", 120)
        _queueView.Columns.Add("Table", RowNumberColumnWidth)
        _queueView.Columns.Add("Status", 76)
        ' A double-click starts the selected entry at once, even if another song is playing.
        ' StartEntry then marks that other song played.
        AddHandler _queueView.DoubleClick, Sub()
                                               Dim selected = SelectedQueue()
                                               If selected IsNot Nothing Then StartEntry(selected)
                                           End Sub
        AddHandler _queueView.Resize,
            Sub() SizeColumns(_queueView, {RowNumberColumnWidth, 160, 100, 120, RowNumberColumnWidth, 76},
                              {False, True, True, True, False, False})

        ' Play, Up and Down by position. Up and Down swap the selected entry's SortOrder with its
        ' neighbour's.
        Dim order = ButtonRow(44, VenueKit.ActionButton("Play", True),
                              VenueKit.ActionButton("Up", False),
                              VenueKit.ActionButton("Down", False))
        order.Dock = DockStyle.Bottom
        AddHandler order.Controls(0).Click, Sub()
                                                Dim selected = SelectedQueue()
                                                If selected IsNot Nothing Then StartEntry(selected)
                                            End Sub
        AddHandler order.Controls(1).Click, Sub() MoveSelected(-1)
        AddHandler order.Controls(2).Click, Sub() MoveSelected(+1)

        Dim removal = ButtonRow(44, VenueKit.ActionButton("Remove", False),
                                VenueKit.ActionButton("Clear", False))
        removal.Dock = DockStyle.Bottom
        AddHandler removal.Controls(0).Click, AddressOf RemoveSelected
        AddHandler removal.Controls(1).Click, AddressOf ClearQueue

        ' The list fills first. The order row and then the removal row dock at the bottom, with
        ' Remove/Clear at the very bottom.
        card.Body.Controls.Add(_queueView)
        card.Body.Controls.Add(order)
        card.Body.Controls.Add(removal)
        Return card
    End Function

    ''' <summary>A row of equal-width buttons stacked across one line. Each takes its
    ''' own share of the width so they line up, while the margins keep a small gap
    ''' so every button reads as its own and not one elongated block.</summary>
    Private Shared Function ButtonRow(height As Integer, ParamArray buttons As Button()) As TableLayoutPanel
        Dim row = New TableLayoutPanel() With {
            .Height = height, .ColumnCount = buttons.Length, .RowCount = 1,
            .Margin = New Padding(0), .BackColor = Theme.Panel}
        row.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        For i As Integer = 0 To buttons.Length - 1
            ' Each column takes 100/n percent, so three buttons get 33.33% each.
            row.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F / buttons.Length))
            buttons(i).Dock = DockStyle.Fill
            buttons(i).Margin = New Padding(3)
            row.Controls.Add(buttons(i), i, 0)
        Next
        Return row
    End Function

    ''' <summary>
    ''' Returns the same button so it can be named inside a ButtonRow call. The names given here are
    ''' "scan", "add" and "remove".
    ''' </summary>
    Private Shared Function Named(button As GoldButton, name As String) As GoldButton
        button.Name = name
        Return button
    End Function

    ''' <summary>
    ''' Builds a themed menu item with its click handler. Keys.None leaves it without a shortcut.
    ''' </summary>
    Private Shared Function Command(text As String, click As EventHandler, keys As Keys) As ToolStripMenuItem
        Dim item = New ToolStripMenuItem(text, Nothing, click) _
            With {.ForeColor = Theme.Text, .BackColor = Theme.Panel}
        If keys <> Keys.None Then item.ShortcutKeys = keys
        Return item
    End Function

    ' ── Library filtering ─────────────────────────────────────────────────────────

    Private Sub LoadLibrary()
        ' Reloads the whole catalog from the database and re-sorts and re-filters it. Every
        ' operation that changes the catalog calls this afterwards.
        _songs = _db.LoadSongs()
        ApplyFilter()
    End Sub

    ' Orders the catalog: most played, A–Z, or Z–A.
    Private Sub SetLibrarySort(mode As String)
        ' The choice is saved only once the database exists. The list is re-sorted at once through
        ' ApplyFilter.
        _librarySort = mode
        If _db IsNot Nothing Then _db.SetSetting("library-sort", mode)
        UpdateSortChecks()
        ApplyFilter()
    End Sub

    Private Sub UpdateSortChecks()
        ' Exactly one of the three items is ticked for the three known values.
        If _sortPlayed IsNot Nothing Then _sortPlayed.Checked = (_librarySort = "played")
        If _sortAz IsNot Nothing Then _sortAz.Checked = (_librarySort = "az")
        If _sortZa IsNot Nothing Then _sortZa.Checked = (_librarySort = "za")
    End Sub

    Private Sub SortLibrary()
        ' Sorts _songs in place with case-insensitive ordinal comparisons. Because _filtered can
        ' be the same list, the visible order changes too.
        Select Case _librarySort
            Case "played"
                _songs.Sort(Function(a, b)
                                ' b is compared with a, so higher play counts come first. Songs
                                ' played 5 times come before songs played 2 times, and ties fall
                                ' to artist, then title, A to Z.
                                Dim byPlays = b.PlayCount.CompareTo(a.PlayCount)
                                If byPlays <> 0 Then Return byPlays
                                Dim byArtist = String.Compare(a.Artist, b.Artist, StringComparison.OrdinalIgnoreCase)
                                If byArtist <> 0 Then Return byArtist
                                Return String.Compare(a.Title, b.Title, StringComparison.OrdinalIgnoreCase)
                            End Function)
            Case "za"
                ' Z–A reverses both keys, so artist and title both run backwards.
                _songs.Sort(Function(a, b)
                                Dim byArtist = String.Compare(b.Artist, a.Artist, StringComparison.OrdinalIgnoreCase)
                                If byArtist <> 0 Then Return byArtist
                                Return String.Compare(b.Title, a.Title, StringComparison.OrdinalIgnoreCase)
                            End Function)
            Case Else
                _songs.Sort(Function(a, b)
                                Dim byArtist = String.Compare(a.Artist, b.Artist, StringComparison.OrdinalIgnoreCase)
                                If byArtist <> 0 Then Return byArtist
                                Return String.Compare(a.Title, b.Title, StringComparison.OrdinalIgnoreCase)
                            End Function)
        End Select
    End Sub

    Private Sub ApplyFilter()
        ' Sorting happens before filtering, so the filtered subset keeps the chosen order.
        SortLibrary()
        ' _search can be Nothing only before BuildLibrary runs. The term is trimmed, so a search
        ' of spaces counts as no search.
        Dim term = If(_search Is Nothing, "", _search.Value.Trim())
        If term.Length = 0 Then
            _filtered = _songs
        Else
            _filtered = New List(Of Song)()
            For Each song In _songs
                ' A case-insensitive substring match on title, artist or just the file name (not
                ' the folder). "love" finds a file named Lovely.mp3 even if the title differs.
                If song.Title.IndexOf(term, StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                    song.Artist.IndexOf(term, StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                    Path.GetFileName(song.FilePath).IndexOf(term, StringComparison.OrdinalIgnoreCase) >= 0 Then
                    _filtered.Add(song)
                End If
            Next
        End If
        ' The virtual list asks RetrieveSong for indices below this count, and Invalidate redraws
        ' the rows that are already showing.
        _library.VirtualListSize = _filtered.Count
        _library.Invalidate()
        ' Without a term the count reads "120 songs". With one it reads "3 of 120", and the
        ' overlay explains that the song is not in the library.
        If term.Length = 0 Then
            _count.Text = _songs.Count.ToString() & " songs"
            _empty.Text = "No songs yet. Scan a folder on this PC."
            _empty.Visible = _songs.Count = 0
        Else
            _count.Text = _filtered.Count.ToString() & " of " & _songs.Count.ToString()
            _empty.Text = "Not in the local library." & vbCrLf &
                          "Open a file you already have on disk."
            _empty.Visible = _filtered.Count = 0
        End If
        If _empty.Visible Then _empty.BringToFront()
    End Sub

    Private Sub RetrieveSong(sender As Object, e As RetrieveVirtualItemEventArgs)
        ' The list is virtual, so ItemIndex can land outside the filtered set
        ' during a resize or a refresh. Hand back an empty row rather than
        ' crashing the app with "index was outside the bounds of the array".
        If e.ItemIndex < 0 OrElse e.ItemIndex >= _filtered.Count Then
            e.Item = New ListViewItem("")
            Return
        End If
        Dim song = _filtered(e.ItemIndex)
        ' The # column is the 1-based position in the current filtered view, not a database id. It
        ' changes with sort and search.
        Dim item = New ListViewItem((e.ItemIndex + 1).ToString())
        item.SubItems.Add(song.Title)
        item.SubItems.Add(song.Artist)
        item.SubItems.Add(song.PlayCount.ToString())
        item.SubItems.Add(Theme.FormatDuration(song.DurationMs))
        item.SubItems.Add(song.Format)
        item.Tag = song
        e.Item = item
    End Sub

    Private Function SelectedSong() As Song
        If _library.SelectedIndices.Count = 0 Then Return Nothing
        ' In virtual mode the selected index points into _filtered. Only the first selection is
        ' used.
        Dim index = _library.SelectedIndices(0)
        Return If(index >= 0 AndAlso index < _filtered.Count, _filtered(index), Nothing)
    End Function

    Private Function SelectedQueue() As QueueEntry
        If _queueView.SelectedItems.Count = 0 Then Return Nothing
        ' The row's Tag holds the QueueEntry set by RefreshQueue. With no selection this returns
        ' Nothing.
        Return TryCast(_queueView.SelectedItems(0).Tag, QueueEntry)
    End Function

    ' ── Queueing ──────────────────────────────────────────────────────────────────

    ' Adds the selected library song to tonight's queue, from the button or a
    ' double-click, once the request is filled in.
    Private Sub AddSelectedToQueue(sender As Object, e As EventArgs)
        Dim song = SelectedSong()
        If song Is Nothing Then
            SetStatus("Select a song in the library.")
            Return
        End If
        ' A Nothing result means the operator cancelled, and nothing is added.
        Dim info = RequestDialog.Ask(Me, song.Title, song.Artist)
        If info Is Nothing Then Return
        ' SongId is carried over so that NoteLibraryPlay can count the play against this library
        ' row.
        AddEntry(New QueueEntry With {
            .SongId = song.Id, .Title = song.Title, .Artist = song.Artist,
            .FilePath = song.FilePath, .Requester = info.Requester,
            .TableName = info.TableName})
    End Sub

    Private Sub AddEntry(entry As QueueEntry)
        ' The new entry goes after every existing one. With orders 10, 20, 30 the loop climbs
        ' 10→20→30→40. An empty queue gives 10. Any entry at or above the running value pushes it
        ' 10 past that entry, so the result exceeds every existing SortOrder in any iteration
        ' order.
        Dim lastOrder = 10
        For Each existing In _queue
            If existing.SortOrder >= lastOrder Then lastOrder = existing.SortOrder + 10
        Next
        entry.SortOrder = lastOrder
        entry.Status = QueueStatus.Queued
        ' The database row is written first so the entry has its Id before it is listed and
        ' selected.
        entry.Id = _db.AddQueue(entry)
        _queue.Add(entry)
        RefreshQueue()
        SelectQueue(entry.Id)
        SetStatus("Added " & entry.Title & " for " & entry.Requester & ", table " & entry.TableName & ".")
    End Sub

    Private Sub RefreshQueue()
        ' The selection is remembered by Id because the rows are about to be rebuilt. -1 stands
        ' for no selection.
        Dim selectedId = If(SelectedQueue() Is Nothing, -1L, SelectedQueue().Id)
        ' Sorting the backing list here is what makes list position match SortOrder for
        ' MoveSelected and AddEntry.
        _queue.Sort(Function(a, b) a.SortOrder.CompareTo(b.SortOrder))
        _queueView.BeginUpdate()
        _queueView.Items.Clear()
        ' The # column is the 1-based position in the sorted queue, recomputed on every refresh.
        Dim n = 1
        For Each entry In _queue
            Dim item = New ListViewItem(n.ToString())
            n += 1
            item.SubItems.Add(entry.Title)
            item.SubItems.Add(entry.Artist)
            item.SubItems.Add(entry.Requester)
            item.SubItems.Add(entry.TableName)
            item.SubItems.Add(StatusText(entry.Status))
            item.Tag = entry
            _queueView.Items.Add(item)
            If entry.Id = selectedId Then item.Selected = True
        Next
        _queueView.EndUpdate()
    End Sub

    Private Sub SelectQueue(id As Long)
        ' Selects and scrolls to the first row whose entry has this Id. With no match the
        ' selection is left as it is.
        For Each item As ListViewItem In _queueView.Items
            Dim entry = TryCast(item.Tag, QueueEntry)
            If entry IsNot Nothing AndAlso entry.Id = id Then
                item.Selected = True
                item.EnsureVisible()
                Exit For
            End If
        Next
    End Sub

    ' ── Playback control ──────────────────────────────────────────────────────────

    Private Sub StartEntry(entry As QueueEntry)
        ' Nothing happens until the engine exists.
        If _engine Is Nothing OrElse entry Is Nothing Then Return
        ' A missing file is refused before any status changes, so the queue is left untouched.
        If Not File.Exists(entry.FilePath) Then
            SetStatus("That file is not on this PC.")
            Return
        End If

        ' An operator starting another song ends the current one.
        Dim current = FindStatus(QueueStatus.Playing)
        ' Starting a different entry finishes the current one and logs it to history. Starting the
        ' same entry again does not count it as played.
        If current IsNot Nothing AndAlso current.Id <> entry.Id Then MarkPlayed(current)

        ' The entry is recorded as Playing before playback is tried, and the key is reset through
        ' the engine so every song starts from the engine's reset pitch.
        entry.Status = QueueStatus.Playing
        _db.UpdateQueueStatus(entry.Id, entry.Status)
        _engine.ResetPitch()
        UpdatePitchUi()

        ' TryPlay either reports playing, or says why it could not.
        Dim result = _engine.TryPlay(entry.FilePath, entry.Title, entry.Artist, -1L)
        ' On failure the entry goes back to Queued, and the card shows nothing playing. A song
        ' that was playing before has already been marked Played above and stays that way.
        If Not result.Ok Then
            entry.Status = QueueStatus.Queued
            _db.UpdateQueueStatus(entry.Id, entry.Status)
            RefreshQueue()
            ShowNow(Nothing)
            ' The two-argument If shows the engine's warning, or the fallback text when the
            ' warning is Nothing.
            SetStatus(If(result.Warning, "Playback did not start."))
            Return
        End If

        ShowNow(entry)
        ' The play is counted only after playback started, so a failed start never adds to the
        ' play count.
        NoteLibraryPlay(entry)
        RefreshQueue()
        SelectQueue(entry.Id)
        ' A warning from a successful start replaces the plain "Playing" message.
        SetStatus(If(String.IsNullOrEmpty(result.Warning), "Playing " & entry.Title, result.Warning))
    End Sub

    ''' <summary>
    ''' Maps a stored status to column text. Any value other than Playing or Played shows as
    ''' "Queued".
    ''' </summary>
    Private Shared Function StatusText(status As String) As String
        Select Case status
            Case QueueStatus.Playing : Return "Now"
            Case QueueStatus.Played : Return "Played"
            Case Else : Return "Queued"
        End Select
    End Function

    ' Counts a play on the song's library row too. The count is stored in the
    ' library, and the visible row is updated so the count changes at once.
    Private Sub NoteLibraryPlay(entry As QueueEntry)
        ' Does nothing until the database exists or when there is no entry.
        If _db Is Nothing OrElse entry Is Nothing Then Return

        ' Entries opened from disk may have no SongId. A library row with the same path supplies
        ' one, which is kept on this in-memory entry only. Without a match the play is not
        ' counted.
        If Not entry.SongId.HasValue Then
            Dim fallback = _db.FindByPath(entry.FilePath)
            If fallback Is Nothing Then Return
            entry.SongId = fallback.Id
        End If
        Dim songId = entry.SongId.Value

        Dim newCount = _db.IncrementPlayCount(songId)
        ' A negative result means no count was stored, so the visible rows are left alone.
        If newCount < 0 Then Return

        For Each song In _songs
            If song.Id = songId Then
                song.PlayCount = newCount
                Exit For
            End If
        Next
        ' Re-running the filter refreshes the Plays column and, under "most played", moves the
        ' song to its new place.
        ApplyFilter()
    End Sub

    Private Sub MarkPlayed(entry As QueueEntry)
        ' Acts only on an entry that is currently Playing, so callers may pass a FindStatus result
        ' that is Nothing or an entry that is already played.
        If entry Is Nothing OrElse entry.Status <> QueueStatus.Playing Then Return
        entry.Status = QueueStatus.Played
        _db.UpdateQueueStatus(entry.Id, entry.Status)
        ' History gets one row for each Playing-to-Played move made here.
        _db.AddHistory(entry)
    End Sub

    ''' <summary>
    ''' Returns the first entry with that status in the current list order, or Nothing.
    ''' </summary>
    Private Function FindStatus(status As String) As QueueEntry
        For Each entry In _queue
            If entry.Status = status Then Return entry
        Next
        Return Nothing
    End Function

    ' The next thing to play: first in line among the songs still queued.
    Private Function NextQueued(after As QueueEntry) As QueueEntry
        ' Picks the lowest SortOrder among Queued entries that lie strictly after the given one.
        ' With 10 Played, 20 Playing, 30 and 40 Queued, after=20 gives 30. With no reference the
        ' lowest Queued entry wins, and a Queued entry ordered before the reference is passed
        ' over.
        Dim candidate As QueueEntry = Nothing
        For Each entry In _queue
            If entry.Status <> QueueStatus.Queued Then Continue For
            If after IsNot Nothing AndAlso entry.SortOrder <= after.SortOrder Then Continue For
            If candidate Is Nothing OrElse entry.SortOrder < candidate.SortOrder Then candidate = entry
        Next
        Return candidate
    End Function

    Private Sub PlayTransport(sender As Object, e As EventArgs)
        If _engine Is Nothing Then Return
        ' Three cases: a paused song resumes, an idle engine starts something, and a song that is
        ' already playing is left alone.
        If _engine.IsPaused Then
            _engine.ResumePlay()
            SetStatus("Playing")
        ElseIf Not _engine.IsActive Then
            Dim selected = SelectedQueue()
            ' A selected entry is started only if it has not been played. Otherwise the first
            ' queued entry is used.
            If selected IsNot Nothing AndAlso selected.Status <> QueueStatus.Played Then
                StartEntry(selected)
            Else
                Dim nextEntry = NextQueued(Nothing)
                If nextEntry IsNot Nothing Then
                    StartEntry(nextEntry)
                Else
                    SetStatus("Nothing is queued.")
                End If
            End If
        End If
    End Sub

    Private Sub StopShow(sender As Object, e As EventArgs)
        If _engine Is Nothing Then Return
        ' The playing entry is marked played before the engine stops, so a stopped song still
        ' counts in history.
        MarkPlayed(FindStatus(QueueStatus.Playing))
        _engine.StopToIdle()
        ShowNow(Nothing)
        RefreshQueue()
        SetStatus("Stopped")
    End Sub

    Private Sub PlayNext(sender As Object, e As EventArgs)
        If _engine Is Nothing Then Return
        Dim current = FindStatus(QueueStatus.Playing)
        ' With nothing playing, current is Nothing and the first queued entry is chosen.
        Dim nextEntry = NextQueued(current)
        If nextEntry Is Nothing Then
            ' With nothing after the current song, the engine is stopped here. StartEntry
            ' would otherwise have replaced the song, and marked it played.
            MarkPlayed(current)
            _engine.StopToIdle()
            ShowNow(Nothing)
            RefreshQueue()
            SetStatus("Nothing queued after this.")
        Else
            StartEntry(nextEntry)
        End If
    End Sub

    Private Sub OnNaturalEnd(sender As Object, e As EventArgs)
        ' Raised by the engine when a song finishes on its own. The finished entry is marked
        ' played and the next one after it starts, so the queue advances without the operator.
        Dim current = FindStatus(QueueStatus.Playing)
        MarkPlayed(current)
        Dim nextEntry = NextQueued(current)
        If nextEntry Is Nothing Then
            ShowNow(Nothing)
            RefreshQueue()
            SetStatus("Ready")
        Else
            StartEntry(nextEntry)
        End If
    End Sub

    Private Sub OnPlaybackFailed(sender As Object, e As EventArgs)
        ' Only the status strip changes here. Queue statuses and the Now playing card stay as they
        ' were.
        SetStatus("Playback failed. The file may be damaged, or this player cannot read that codec.")
    End Sub

    Private Sub ShowNow(entry As QueueEntry)
        ' Nothing restores the idle text shown when no song is on.
        If entry Is Nothing Then
            _nowTitle.Text = "Nothing playing"
            _nowArtist.Text = "The audience sees the lordetro wordmark."
            _nowWho.Text = ""
        Else
            _nowTitle.Text = entry.Title
            _nowArtist.Text = entry.Artist
            ' Singer and table share the bottom label, separated by three spaces.
            _nowWho.Text = entry.Requester & "   " & entry.TableName
        End If
    End Sub

    Private Sub MoveSelected(direction As Integer)
        Dim entry = SelectedQueue()
        If entry Is Nothing Then Return
        ' The list is kept in SortOrder order by RefreshQueue, so the neighbour by index is the
        ' neighbour in play order.
        Dim index = _queue.FindIndex(Function(item) item.Id = entry.Id)
        Dim newIndex = index + direction
        ' The first entry cannot go up and the last cannot go down. Status is not checked, so
        ' played entries can be moved too.
        If index < 0 OrElse newIndex < 0 OrElse newIndex >= _queue.Count Then Return
        Dim other = _queue(newIndex)
        ' The two SortOrder values are swapped and both are saved. With B at 10 and A at 20,
        ' moving A up gives A 10 and B 20.
        Dim tmp = entry.SortOrder
        entry.SortOrder = other.SortOrder
        other.SortOrder = tmp
        _db.UpdateQueueOrder(entry.Id, entry.SortOrder)
        _db.UpdateQueueOrder(other.Id, other.SortOrder)
        RefreshQueue()
        SelectQueue(entry.Id)
    End Sub

    Private Sub RemoveSelected(sender As Object, e As EventArgs)
        Dim entry = SelectedQueue()
        If entry Is Nothing Then Return
        ' Removing the song on air first logs it as played and stops the engine, then deletes the
        ' row.
        If entry.Status = QueueStatus.Playing Then
            MarkPlayed(entry)
            If _engine IsNot Nothing Then _engine.StopToIdle()
            ShowNow(Nothing)
        End If
        _db.RemoveQueue(entry.Id)
        _queue.RemoveAll(Function(item) item.Id = entry.Id)
        RefreshQueue()
        SetStatus("Removed " & entry.Title & ".")
    End Sub

    Private Sub ClearQueue(sender As Object, e As EventArgs)
        ' An empty queue returns before any prompt.
        If _queue.Count = 0 Then Return
        If Not VenueDialog.Confirm(Me, "Clear queue", "Clear tonight's queue and stop the current song?") Then Return
        ' The engine stops before the database and list are wiped, so nothing is left playing from
        ' a cleared queue.
        If _engine IsNot Nothing Then _engine.StopToIdle()
        _db.ClearQueue()
        _queue.Clear()
        RefreshQueue()
        ShowNow(Nothing)
        SetStatus("Queue cleared.")
    End Sub

    ' ── Playing a file already on the machine ─────────────────────────────────────

    Private Sub OpenIntoQueue(sender As Object, e As EventArgs)
        OpenFile(False)
    End Sub

    Private Sub PlayFileNow(sender As Object, e As EventArgs)
        OpenFile(True)
    End Sub

    ''' <summary>
    ''' Shared by "Open into queue" and "Play file now". The only difference is whether the new
    ''' entry starts at once.
    ''' </summary>
    Private Sub OpenFile(playNow As Boolean)
        Using picker As New OpenFileDialog()
            picker.Title = "Open a file already on this PC"
            picker.Filter = "Karaoke media|*.mp3;*.wav;*.mp4;*.mpg;*.mpeg;*.dat;*.mkv;*.mov;*.avi;*.cdg"
            If picker.ShowDialog(Me) <> DialogResult.OK Then Return
            OpenPath(picker.FileName, playNow)
        End Using
    End Sub

    ' Takes a file from anywhere on the machine - the Open dialog, or a drop
    ' from Explorer - and puts it into the queue.
    Private Sub OpenPath(path As String, playNow As Boolean)
        ' The format check comes before ReadSong, so unsupported files never reach the reader.
        If Not MediaFiles.IsSupported(path) Then
            VenueDialog.Alert(Me, "Open file", "That file is not one of the supported formats.")
            Return
        End If
        Dim scanned = MediaFiles.ReadSong(path)
        Dim info = RequestDialog.Ask(Me, scanned.Title, scanned.Artist)
        If info Is Nothing Then Return
        ' A file that is already in the library reuses its id, so its plays are counted. An
        ' unknown file gets a Nothing SongId.
        Dim existing = _db.FindByPath(path)
        Dim entry = New QueueEntry With {
            .SongId = If(existing Is Nothing, CType(Nothing, Long?), existing.Id),
            .Title = scanned.Title, .Artist = scanned.Artist,
            .FilePath = path, .Requester = info.Requester, .TableName = info.TableName}
        ' The entry always goes to the end of the queue first. Play now then starts it from there.
        AddEntry(entry)
        If playNow Then StartEntry(entry)
    End Sub

    ' The drop target. A file from Explorer lands in the queue.
    Private Sub OnFileDragEnter(sender As Object, e As DragEventArgs)
        ' Only file drops show the copy cursor. Anything else is refused.
        e.Effect = If(e.Data.GetDataPresent(DataFormats.FileDrop), DragDropEffects.Copy, DragDropEffects.None)
    End Sub

    Private Sub OnFileDragDrop(sender As Object, e As DragEventArgs)
        Dim files = TryCast(e.Data.GetData(DataFormats.FileDrop), String())
        If files Is Nothing OrElse files.Length = 0 Then Return
        ' Only the first dropped file is used. The rest are ignored.
        OpenPath(files(0), False)
    End Sub

    Private Sub ImportFile(sender As Object, e As EventArgs)
        If _db Is Nothing Then Return
        ' The library is reloaded only when the dialog reports that it changed something.
        If LibraryFileDialog.Run(Me, _db) Then
            LoadLibrary()
            SetStatus("Library updated from a file already on this PC.")
        End If
    End Sub

    Private Sub Scan(autoStart As Boolean)
        If _db Is Nothing Then Return
        ' autoStart is False from "Scan folders..." and True from "Rescan folders". The library
        ' reloads only when the dialog returns True.
        If ScanDialog.Run(Me, _db, autoStart) Then
            LoadLibrary()
            SetStatus("Library scan finished. " & _songs.Count.ToString() & " songs indexed.")
        End If
    End Sub

    Private Sub ShowHistory(sender As Object, e As EventArgs)
        If _db Is Nothing Then Return
        HistoryDialog.ShowHistory(Me, _db)
    End Sub

    ' Lets the operator remove a song from the library, and delete its file too.
    Private Sub RemoveLibrarySong(sender As Object, e As EventArgs)
        ' Needs the database and a selected song. The dialog then offers cancel, remove from the
        ' library only, or also delete the file.
        If _db Is Nothing Then Return
        Dim song = SelectedSong()
        If song Is Nothing Then
            SetStatus("Select a song in the library.")
            Return
        End If
        Dim choice = RemoveSongDialog.Ask(Me, song.Title, song.Artist)
        If choice = RemoveSongChoice.Cancel Then Return

        Dim fileAlreadyMissing As Boolean = False

        If choice = RemoveSongChoice.DeleteFile Then
            ' A path that is a folder and not a file is never deleted, and nothing else changes.
            If Directory.Exists(song.FilePath) AndAlso Not File.Exists(song.FilePath) Then
                VenueDialog.Alert(Me, "Remove song", "That path is a folder. No folder was deleted.")
                Return
            End If

            Dim fileMessage As String = "Delete this one file from disk? The folder is not removed." & vbCrLf & vbCrLf & song.FilePath
            If Not VenueDialog.Confirm(Me, "Delete file", fileMessage) Then Return
            ' Whether the file is already missing is taken before any change, so the final message
            ' can say so and Delete is skipped.
            fileAlreadyMissing = Not File.Exists(song.FilePath)
        End If

        ' Playback of this song is stopped before File.Delete runs, so the engine no longer has it
        ' on when the file goes.
        StopIfThisSong(song)
        If choice = RemoveSongChoice.DeleteFile AndAlso Not fileAlreadyMissing Then
            Try
                File.Delete(song.FilePath)
            Catch ex As Exception
                ' If the delete fails, the alert shows the reason and the library row is kept.
                VenueDialog.Alert(Me, "Remove song", ex.Message)
                Return
            End Try
        End If
        ' The catalog row goes by path, then the whole library reloads.
        _db.DeleteSongByPath(song.FilePath)
        LoadLibrary()
        If choice = RemoveSongChoice.DeleteFile Then
            If fileAlreadyMissing Then
                SetStatus("The file was already gone. Removed the song from the library.")
            Else
                SetStatus("Deleted the file and removed the song from the library.")
            End If
        Else
            SetStatus("Removed the song from the library. The file was left on disk.")
        End If
    End Sub

    ' If the song being removed is playing, stop it.
    Private Sub StopIfThisSong(song As Song)
        ' With no song or no engine there is nothing to stop.
        If song Is Nothing OrElse _engine Is Nothing Then Return
        Dim current = FindStatus(QueueStatus.Playing)
        ' AndAlso binds tighter than OrElse. The show stops when a Playing entry matches by path
        ' or by SongId, or when the engine's current path matches even with no Playing entry.
        ' StopShow also marks that entry played.
        If current IsNot Nothing AndAlso
            (SamePath(current.FilePath, song.FilePath) OrElse
             (current.SongId.HasValue AndAlso current.SongId.Value = song.Id)) OrElse
            SamePath(_engine.CurrentPath, song.FilePath) Then
            StopShow(Me, EventArgs.Empty)
        End If
    End Sub

    ' Compares two file paths for equality. File paths are case-insensitive
    ' on Windows, and may differ in shape (relative vs. absolute). This
    ' compares the full path each resolves to.
    Private Shared Function SamePath(left As String, right As String) As Boolean
        ' Blank input never matches, even when both sides are blank.
        If String.IsNullOrWhiteSpace(left) OrElse String.IsNullOrWhiteSpace(right) Then Return False
        Try
            ' GetFullPath resolves each side against the current folder first, so C:\Songs\a.mp3
            ' and c:\songs\.\A.MP3 are equal. Paths it rejects fall back to a plain
            ' case-insensitive compare.
            Return String.Equals(Path.GetFullPath(left), Path.GetFullPath(right), StringComparison.OrdinalIgnoreCase)
        Catch
            Return String.Equals(left, right, StringComparison.OrdinalIgnoreCase)
        End Try
    End Function

    Private Sub CleanSongLibrary(sender As Object, e As EventArgs)
        If _db Is Nothing Then Return
        Dim message As String = "Clear the song catalog in the database?" & vbCrLf & vbCrLf &
            "Audio and video files on disk stay where they are. This does not delete any files."
        If Not VenueDialog.Confirm(Me, "Clean the song library", message) Then Return
        ' Only catalog rows are cleared, and the returned count goes into the status message. The
        ' queue is not touched here.
        Dim removed As Integer = _db.ClearCatalog()
        LoadLibrary()
        SetStatus("Cleared " & removed.ToString() & " songs from the catalog. Files on disk were not deleted.")
    End Sub

    Private Sub SaveSongData(sender As Object, e As EventArgs)
        If _db Is Nothing Then Return
        ' Saves to the fixed path from AppPaths.SongDataFile, through the same BackupTo used by a
        ' full database backup.
        Dim path As String = AppPaths.SongDataFile()
        Try
            _db.BackupTo(path)
        Catch ex As Exception
            ' On failure only the alert shows, and the status strip keeps its old text.
            VenueDialog.Alert(Me, "Save song data", ex.Message)
            Return
        End Try
        SetStatus("Song data saved to " & path)
        VenueDialog.Alert(Me, "Save song data", "Song data saved." & vbCrLf & vbCrLf & path)
    End Sub

    Private Sub LoadSongData(sender As Object, e As EventArgs)
        If _db Is Nothing Then Return
        Dim path As String = AppPaths.SongDataFile()
        ' Without a saved file nothing is changed and the expected path is shown.
        If Not File.Exists(path) Then
            VenueDialog.Alert(Me, "Load saved song data",
                "No saved song data yet. Use Library, Save song data first. Nothing was changed." & vbCrLf & vbCrLf & path)
            Return
        End If
        Dim message As String = "Replace the song catalog with the saved copy?" & vbCrLf & vbCrLf &
            "Files on disk stay. Play counts from the saved copy come back." & vbCrLf & vbCrLf & path
        If Not VenueDialog.Confirm(Me, "Load saved song data", message) Then Return
        Try
            ' The library reloads only after a successful restore. On error the alert shows and
            ' the current list stays as it was.
            Dim imported As Integer = _db.RestoreCatalog(path)
            LoadLibrary()
            SetStatus("Loaded " & imported.ToString() & " songs from the saved copy. Files on disk were not changed.")
        Catch ex As Exception
            VenueDialog.Alert(Me, "Load saved song data", ex.Message)
        End Try
    End Sub

    Private Sub BackupDatabase(sender As Object, e As EventArgs)
        If _db Is Nothing Then Return
        ' The operator picks the target. A cancelled dialog backs up nothing.
        Using picker As New SaveFileDialog()
            picker.Title = "Backup the song database"
            picker.Filter = "SQLite database|*.db"
            picker.FileName = "karaoke-library-backup.db"
            If picker.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                _db.BackupTo(picker.FileName)
                SetStatus("Database backed up.")
            Catch ex As Exception
                VenueDialog.Alert(Me, "Backup", ex.Message)
            End Try
        End Using
    End Sub

    ' ── Broadcast ─────────────────────────────────────────────────────────────────

    ' The toolbar Broadcast button goes to the TV or stops it, depending on what
    ' is already out the door.
    Private Sub ToggleBroadcast(sender As Object, e As EventArgs)
        ' Uses the same live test as UpdateAir, so the button's action always matches its label.
        If _broadcast IsNot Nothing AndAlso Not _broadcast.IsDisposed AndAlso _broadcast.Visible Then
            StopBroadcast(sender, e)
        Else
            SendToScreen(sender, e)
        End If
    End Sub

    Private Sub SendToScreen(sender As Object, e As EventArgs)
        ' A broadcast form is created once and reused until disposed. Its FormClosed handler keeps
        ' the on-air note right however the form closes.
        If _broadcast Is Nothing OrElse _broadcast.IsDisposed Then
            _broadcast = New BroadcastForm(_stage)
            AddHandler _broadcast.FormClosed, Sub() UpdateAir()
        End If
        ' Always re-choose the screen. An operator may move the audience monitor
        ' and broadcast again, or the display arrangement may have changed since
        ' the last broadcast.
        _broadcast.Place(ScreenPicker.AudienceScreen(Me), Me)
        ' Show is called only when the form is hidden. A form that is already visible is just
        ' moved by Place.
        If Not _broadcast.Visible Then _broadcast.Show()
        UpdateAir()
    End Sub

    Private Sub StopBroadcast(sender As Object, e As EventArgs)
        If _broadcast Is Nothing OrElse _broadcast.IsDisposed Then
            UpdateAir()
            Return
        End If
        ' After the close request the note is updated at once, and again by the FormClosed handler
        ' once the form actually closes.
        _broadcast.RequestClose()
        UpdateAir()
    End Sub

    Private Sub ToggleBlackout(sender As Object, e As EventArgs)
        ' Flips the shared stage flag. The button text then names what the next click will do.
        _stage.Blackout = Not _stage.Blackout
        _blackoutButton.Text = If(_stage.Blackout, "Show picture", "Blackout")
        SetStatus(If(_stage.Blackout, "Blackout is on.", "Picture is live."))
    End Sub

    ' The on-air note says plainly whether anything is actually going out.
    Private Sub UpdateAir()
        ' Live means a broadcast form exists, is not disposed and is visible. The note then adds
        ' the form's ScreenNote.
        Dim live As Boolean = _broadcast IsNot Nothing AndAlso Not _broadcast.IsDisposed AndAlso _broadcast.Visible
        _broadcastButton.Text = If(live, "Stop broadcast", "Broadcast")
        _air.Text = If(live, "On air   " & _broadcast.ScreenNote, "Off air")
    End Sub

    ' ── Pitch and clock ───────────────────────────────────────────────────────────

    Private Sub UpdatePitchUi()
        ' The three key buttons are enabled only when the engine exists and reports pitch as
        ' available.
        Dim live As Boolean = _engine IsNot Nothing AndAlso _engine.PitchAvailable
        _pitchMinus.Enabled = live
        _pitchPlus.Enabled = live
        _pitchReset.Enabled = live
        ' While off, the value reads "Off" and all four key controls carry the same tooltip
        ' explaining why.
        If Not live Then
            _pitchValue.Text = "Off"
            _tips.SetToolTip(_pitchMinus, "Key change is off. LibVLC 3.0.24 includes scaletempo_pitch, but that filter never joins the audio output, so the pitch would not change.")
            _tips.SetToolTip(_pitchPlus, "Key change is off. LibVLC 3.0.24 includes scaletempo_pitch, but that filter never joins the audio output, so the pitch would not change.")
            _tips.SetToolTip(_pitchReset, "Key change is off. LibVLC 3.0.24 includes scaletempo_pitch, but that filter never joins the audio output, so the pitch would not change.")
            _tips.SetToolTip(_pitchValue, "Key change is off. LibVLC 3.0.24 includes scaletempo_pitch, but that filter never joins the audio output, so the pitch would not change.")
        Else
            Dim pitch As Integer = _engine.Pitch
            ' Positive values get a sign: 3 shows "+3", -2 shows "-2", 0 shows "0".
            If pitch > 0 Then
                _pitchValue.Text = "+" & pitch.ToString()
            Else
                _pitchValue.Text = pitch.ToString()
            End If
            _tips.SetToolTip(_pitchMinus, "Lower the key by one semitone. Range is -12 to +12.")
            _tips.SetToolTip(_pitchPlus, "Raise the key by one semitone. Range is -12 to +12.")
            _tips.SetToolTip(_pitchReset, "Return this song to its original key.")
        End If
    End Sub

    Private Sub OnClock(sender As Object, e As EventArgs)
        ' The clock does nothing before the engine exists or while the operator drags the seek
        ' bar.
        If _engine Is Nothing OrElse _seeking Then Return
        Dim length = _engine.LengthMs
        Dim now = _engine.TimeMs
        ' The Long length is clamped into Integer range for the slider. A negative length becomes
        ' 0, and the position is clamped to 0..length. A 215000 ms song at 60000 ms gives maximum
        ' 215000 and value 60000.
        Dim slot = CInt(Math.Min(Integer.MaxValue, Math.Max(0L, length)))
        _seek.Maximum = slot
        _seek.SetValueSilent(CInt(Math.Min(slot, Math.Max(0L, now))))
        ' The time label uses the raw engine values, not the clamped ones.
        _timeLabel.Text = Theme.FormatClock(now) & " / " & Theme.FormatClock(length)
    End Sub

    Private Sub ShowAbout(sender As Object, e As EventArgs)
        Using about As New AboutForm()
            about.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Touches only the broadcast and key buttons. Transport buttons stay enabled but do nothing
    ''' without an engine, and UpdatePitchUi can later turn the key buttons back on.
    ''' </summary>
    Private Sub SetPlaybackEnabled(enabled As Boolean)
        _broadcastButton.Enabled = enabled
        _pitchMinus.Enabled = enabled
        _pitchPlus.Enabled = enabled
        _pitchReset.Enabled = enabled
    End Sub

    ' The bottom strip doubles as the log: every notice goes to it and the log file.
    Private Sub SetStatus(message As String)
        _status.Text = message
        AppLog.Write(message)
    End Sub

    ' ── Window state and keys ─────────────────────────────────────────────────────

    ' Shares the list's width among its columns. The fixed-width columns keep
    ' their preferred width and the flexible ones (Title, Artist, Requester)
    ' share what is left in proportion. When the window is too narrow for
    ' everything, the flexible columns close and the fixed ones shrink in
    ' proportion instead.
    Private Shared Sub SizeColumns(list As ListView, preferred As Integer(), flexible As Boolean())
        ' Mismatched arrays, or a usable width under 80 px, leave the columns unchanged. 4 px is
        ' kept back from the client width.
        If list.Columns.Count <> preferred.Length OrElse flexible.Length <> preferred.Length Then Return
        Dim usable As Integer = list.ClientSize.Width - 4
        If usable < 80 Then Return

        Dim n As Integer = preferred.Length
        Dim widths(n - 1) As Integer

        ' Take every column's preferred width first.
        Dim fixedTotal As Integer = 0, flexibleWeight As Integer = 0
        For i As Integer = 0 To n - 1
            If flexible(i) Then
                flexibleWeight += Math.Max(1, preferred(i))
            Else
                fixedTotal += preferred(i)
            End If
        Next
        ' For the library, the fixed columns total 64+56+56+68 = 244 and the flexible weight is
        ' 220+140 = 360. A usable width of 700 leaves 456 for Title and Artist.
        Dim spareForFlex As Integer = usable - fixedTotal

        ' Below 48 spare pixels the narrow rule applies. Column 0 keeps its width, the flexible
        ' columns get 0, and the other columns scale by preferred/(fixedTotal − preferred(0)). At
        ' 250 px that gives 64, 0, 0, 57, 57, 70, with the last raised to 72 to fill the width.
        If spareForFlex < 48 Then
            ' The window is too narrow. The flexible columns close and the
            ' fixed ones shrink with their share.
            widths(0) = Math.Min(preferred(0), usable)
            Dim remaining As Integer = Math.Max(0, usable - widths(0))
            ' This divisor treats column 0 as fixed, as it is in both lists here.
            Dim scaleTotal As Integer = Math.Max(1, fixedTotal - preferred(0))
            Dim sum As Integer = widths(0)
            For i As Integer = 1 To n - 1
                widths(i) = If(flexible(i), 0, remaining * preferred(i) \ scaleTotal)
                sum += widths(i)
            Next
            widths(n - 1) = Math.Max(0, widths(n - 1) + usable - sum)
        Else
            ' Widen the flexible columns proportionally to their preferred weight.
            Dim sum As Integer = 0
            Dim lastFlex As Integer = n - 1
            For i As Integer = 0 To n - 1
                If flexible(i) Then
                    ' Integer division rounds down. At 456 spare, Title gets 456*220\360 = 278 and
                    ' Artist 177, one short of the total.
                    widths(i) = spareForFlex * Math.Max(1, preferred(i)) \ flexibleWeight
                    lastFlex = i
                Else
                    widths(i) = preferred(i)
                End If
                sum += widths(i)
            Next
            ' Hand integer-rounding leftovers to the last flexible column so
            ' the list fits exactly; with no flexible column they go to the
            ' last column.
            widths(lastFlex) = Math.Max(0, widths(lastFlex) + usable - sum)
        End If

        ' In the 700 px example the one leftover pixel goes to Artist, giving 64, 278, 178, 56,
        ' 56, 68.
        For i As Integer = 0 To n - 1
            list.Columns(i).Width = widths(i)
        Next
    End Sub

    Private Sub RestoreWindow()
        ' The setting is "left,top,width,height". Anything else, including a missing value, keeps
        ' the centred default.
        Dim saved As String = _db.GetSetting("window", "")
        Dim parts = saved.Split(","c)
        If parts.Length <> 4 Then Return
        Dim left, top, width, height As Integer
        If Not (Integer.TryParse(parts(0), left) AndAlso Integer.TryParse(parts(1), top) AndAlso
                Integer.TryParse(parts(2), width) AndAlso Integer.TryParse(parts(3), height)) Then Return
        ' The size is raised to the form's minimum, so "100,50,1000,600" becomes a 1180x720 window
        ' at 100,50.
        Dim rect = New Rectangle(left, top, Math.Max(1180, width), Math.Max(720, height))
        For Each display In Screen.AllScreens
            ' The saved bounds are used only if they overlap some screen's working area, so a
            ' position on a monitor that is gone is ignored.
            If display.WorkingArea.IntersectsWith(rect) Then
                StartPosition = FormStartPosition.Manual
                Bounds = rect
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Handles the console's shortcuts before controls see them. Keys not handled here, and Space
    ''' while typing, go to the base handler.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Select Case keyData
            Case Keys.F11
                SendToScreen(Me, EventArgs.Empty)
                Return True
            Case Keys.Control Or Keys.F
                _search.FocusSearch()
                Return True
            ' Space pauses a song that is running, and otherwise acts as Play, which resumes a
            ' paused song or starts the next one.
            Case Keys.Space
                ' Space pauses and resumes the song from anywhere, as long as no
                ' text box has the keyboard.
                If Not Typing() Then
                    If _engine IsNot Nothing AndAlso _engine.IsActive AndAlso Not _engine.IsPaused Then
                        _engine.PausePlay()
                    Else
                        PlayTransport(Me, EventArgs.Empty)
                    End If
                    Return True
                End If
            ' Delete acts on whichever list has focus, the queue first. Elsewhere the key passes
            ' on.
            Case Keys.Delete
                If QueueHasFocus() Then
                    RemoveSelected(Me, EventArgs.Empty)
                    Return True
                End If
                If LibraryHasFocus() Then
                    RemoveLibrarySong(Me, EventArgs.Empty)
                    Return True
                End If
        End Select
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Private Function Typing() As Boolean
        ' Only a focused TextBox counts as typing, so Space still types a space in the search box.
        Return TypeOf FindFocused(Me) Is TextBox
    End Function

    Private Function QueueHasFocus() As Boolean
        Dim focused = FindFocused(Me)
        ' Also true when the focused control is a direct child of the list.
        Return focused Is _queueView OrElse (focused IsNot Nothing AndAlso focused.Parent Is _queueView)
    End Function

    Private Function LibraryHasFocus() As Boolean
        Dim focused = FindFocused(Me)
        Return focused Is _library OrElse (focused IsNot Nothing AndAlso focused.Parent Is _library)
    End Function

    ''' <summary>
    ''' A depth-first search for the control whose Focused is true. Nothing means no control in this
    ''' form has focus.
    ''' </summary>
    Private Function FindFocused(parent As Control) As Control
        If parent.Focused Then Return parent
        For Each child As Control In parent.Controls
            Dim found = FindFocused(child)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' The prompt appears only for a user close while a song is active. Other close reasons
        ' skip it. Cancelling returns before anything is saved or disposed.
        If _engine IsNot Nothing AndAlso _engine.IsActive AndAlso
            e.CloseReason = CloseReason.UserClosing AndAlso
            Not VenueDialog.Confirm(Me, "Exit", "A song is playing. Close the console and stop the show?") Then
            e.Cancel = True
            Return
        End If
        ' The clock stops first, so no tick reaches the engine after it is disposed below.
        If _clock IsNot Nothing Then _clock.Stop()
        If _db IsNot Nothing Then
            ' Window bounds and volume are saved while the database is still open. RestoreWindow
            ' and OnLoad read them on the next start.
            _db.SetSetting("window", Left.ToString() & "," & Top.ToString() & "," & Width.ToString() & "," & Height.ToString())
            If _volume IsNot Nothing Then _db.SetSetting("volume", _volume.Value.ToString())
        End If
        If _broadcast IsNot Nothing AndAlso Not _broadcast.IsDisposed Then _broadcast.RequestClose()
        ' The broadcast form is asked to close before the engine and then the database are
        ' disposed.
        If _engine IsNot Nothing Then _engine.Dispose()
        If _db IsNot Nothing Then _db.Dispose()
        MyBase.OnFormClosing(e)
    End Sub

End Class
