''' <summary>
''' Tonight's queue: playing from it (job 5), reordering, removing and clearing it (job 6), the key
''' change on a playing song (job 8) and the request history (job 10).
''' </summary>
Public Class QueueTests

    ''' <summary>Library songs of the given lengths, queued in that order for Ann at table 3.</summary>
    Private Shared Sub SeedQueue(ParamArray songs As Tuple(Of String, Double)())
        Dim folder = MediaFolder()
        Using db As New LibraryDatabase(AppPaths.DatabaseFile())
            ' Sort orders go 10, 20, 30 for three songs, so the queue shows them in the order they
            ' were passed.
            Dim order = 10
            For Each song In songs
                Dim songPath = Path.Combine(folder, song.Item1 & ".wav")
                WriteTone(songPath, song.Item2)
                ' The song is stored first and then looked up by path to get its Id; artist and
                ' title come from the "Artist - Title" file name, so "ABBA - Waterloo" gives ABBA
                ' and Waterloo.
                db.UpsertSong(MediaFiles.ReadSong(songPath))
                Dim stored = db.FindByPath(songPath)
                db.AddQueue(New QueueEntry With {.SongId = stored.Id, .Title = stored.Title, .Artist = stored.Artist, .FilePath = songPath,
                                                 .Requester = "Ann", .TableName = "3", .Status = "Queued", .SortOrder = order})
                order += 10
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Cell 5 of a queue row is its status text, such as "Queued", "Now" or "Played".
    ''' </summary>
    Private Shared Function Statuses(console As OperatorForm) As String()
        Return Rows(Field(Of VenueList)(console, "_queueView")).Select(Function(r) r(5)).ToArray()
    End Function

    <Fact>
    Public Sub PlayPauseNextStopAndANaturalEndMoveThroughTheQueueAndCountEachPlayOnce()
        ' FreshData points the app's data folder at a new empty folder, so the database opened by
        ' SeedQueue and the console starts with no songs, queue or history.
        FreshData()
        ' Waterloo lasts only one second so its natural end arrives quickly near the end of the
        ' test, while the two five-second songs are still playing when Next and Stop are clicked.
        SeedQueue(Tuple.Create("ABBA - Waterloo", 1.0), Tuple.Create("Queen - Bohemian Rhapsody", 5.0), Tuple.Create("Toto - Africa", 5.0))
        RunUi(Sub()
                  Dim console = OpenConsole()
                  Dim engine = Field(Of ShowEngine)(console, "_engine")
                  Dim queue = Field(Of VenueList)(console, "_queueView")

                  ' With row 1 selected, Play starts Bohemian Rhapsody instead of the first queued
                  ' song.
                  queue.Items(1).Selected = True
                  Click(console, "Play")
                  Assert.Equal("Playing Bohemian Rhapsody", Status(console))
                  Assert.Equal({"Queued", "Now", "Queued"}, Statuses(console))
                  ' Pause is only clicked once the engine has played more than 300 ms, so it acts
                  ' on a song that is really running.
                  Assert.True(WaitUntil(5000, Function() engine.TimeMs > 300))
                  Click(console, "Pause")
                  Assert.True(WaitUntil(3000, Function() engine.IsPaused))
                  Click(console, "Play")
                  Assert.True(WaitUntil(3000, Function() Not engine.IsPaused AndAlso engine.IsActive))

                  ' Next marks the current row Played and starts the row after it, so Africa
                  ' becomes Now while Waterloo above stays Queued.
                  Click(console, "Next")
                  Assert.Equal({"Queued", "Played", "Now"}, Statuses(console))
                  ' Stop also marks the playing song Played, not back to Queued.
                  Click(console, "Stop")
                  Assert.Equal("Stopped", Status(console))
                  Assert.Equal({"Queued", "Played", "Played"}, Statuses(console))

                  ' Nothing selectable to play, so Play takes the first song still queued; its
                  ' natural end leaves nothing after it.
                  Click(console, "Play")
                  Assert.Equal("Playing Waterloo", Status(console))
                  ' The one-second song ends well inside ten seconds; the result is not checked
                  ' here, because the next assert reports the status itself if it never became
                  ' Ready.
                  WaitUntil(10000, Function() Status(console) = "Ready")
                  Assert.Equal("Ready", Status(console))
                  Assert.Equal({"Played", "Played", "Played"}, Statuses(console))
                  ' Cell 3 of each library row must read "1": pausing and resuming Bohemian
                  ' Rhapsody did not count it twice.
                  Assert.Equal({"1", "1", "1"}, Rows(Field(Of VenueList)(console, "_library")).Select(Function(r) r(3)).ToArray())
                  CloseConsole(console)
              End Sub)
        ' History is read after the UI has closed and is expected newest first: Waterloo played
        ' last, then Africa, then Bohemian Rhapsody.
        Dim history = New LibraryDatabase(AppPaths.DatabaseFile()).LoadHistory(10)
        Assert.Equal({"Waterloo", "Africa", "Bohemian Rhapsody"}, history.Select(Function(h) h.Title).ToArray())
    End Sub

    <Fact>
    Public Sub UpDownRemoveAndClearKeepTheQueueAndDatabaseInStep()
        FreshData()
        SeedQueue(Tuple.Create("ABBA - Waterloo", 5.0), Tuple.Create("Queen - Bohemian Rhapsody", 5.0), Tuple.Create("Toto - Africa", 5.0))
        RunUi(Sub()
                  Dim console = OpenConsole()
                  Dim queue = Field(Of VenueList)(console, "_queueView")
                  ' The queue's parent holds its own Play, Up, Down, Remove and Clear buttons;
                  ' searching only below it keeps Click from finding the console's button with the
                  ' same text.
                  Dim card = queue.Parent
                  Dim titles = Function() Rows(queue).Select(Function(r) r(1)).ToArray()

                  ' Africa, at index 2, is selected and moved by the Up and Down clicks below.
                  queue.Items(2).Selected = True
                  Click(card, "Up")
                  Assert.Equal({"Waterloo", "Africa", "Bohemian Rhapsody"}, titles())
                  ' The first Up takes Africa to the top; the second then changes nothing, which
                  ' shows Up on the first row is a no-op and the selection follows the moved song.
                  Click(card, "Up")
                  Click(card, "Up")
                  Assert.Equal({"Africa", "Waterloo", "Bohemian Rhapsody"}, titles())
                  Click(card, "Down")
                  Assert.Equal({"Waterloo", "Africa", "Bohemian Rhapsody"}, titles())
                  ' The database queue must list the same titles in the same order, so each move
                  ' is saved as well as shown.
                  Assert.Equal(titles(), New LibraryDatabase(AppPaths.DatabaseFile()).LoadQueue().Select(Function(q) q.Title).ToArray())

                  ' Removing the playing song stops it and counts it as sung.
                  Click(card, "Play")
                  Assert.Equal("Playing Africa", Status(console))
                  ' Africa is both selected and playing, so Remove acts on the song now playing.
                  Click(card, "Remove")
                  Assert.Equal("Removed Africa.", Status(console))
                  Assert.False(Field(Of ShowEngine)(console, "_engine").IsActive)
                  Assert.Equal({"Waterloo", "Bohemian Rhapsody"}, titles())

                  ' Next to a song whose file is gone leaves the current song playing, not sung.
                  File.Delete(New LibraryDatabase(AppPaths.DatabaseFile()).LoadQueue()(1).FilePath)
                  queue.Items(0).Selected = True
                  Click(card, "Play")
                  Click(console, "Next")
                  Assert.Equal("That file is not on this PC.", Status(console))
                  ' The stored status stays "Playing", so the failed Next neither ended nor
                  ' counted Waterloo.
                  Assert.Equal("Playing", New LibraryDatabase(AppPaths.DatabaseFile()).LoadQueue()(0).Status)

                  ' Answer is set before Clear because the confirmation is modal: Click does not
                  ' return until it closes, and the polling timer answers it from the dialog's own
                  ' message loop.
                  Answer("Clear queue", Sub(dialog) Click(dialog, "Yes"))
                  Click(card, "Clear")
                  Assert.Equal("Queue cleared.", Status(console))
                  Assert.Empty(Rows(queue))
                  CloseConsole(console)
              End Sub)
        Using db As New LibraryDatabase(AppPaths.DatabaseFile())
            Assert.Empty(db.LoadQueue())
            ' Only Africa reaches history: removing it while it played counted it, but clearing
            ' the queue did not count Waterloo, which was still playing.
            Assert.Equal({"Africa"}, db.LoadHistory(10).Select(Function(h) h.Title).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub KeyChangeStepsAndClampsAndRestartsTheSongWhereItWas()
        FreshData()
        ' An eight-second song leaves room to play past 1.5 s and then another second after the
        ' key change.
        SeedQueue(Tuple.Create("Queen - Bohemian Rhapsody", 8.0))
        RunUi(Sub()
                  Dim console = OpenConsole()
                  Dim engine = Field(Of ShowEngine)(console, "_engine")
                  Dim key = Field(Of Label)(console, "_pitchValue")
                  Click(console, "Play")
                  ' The song must be more than 1500 ms in before the key change, so a restart from
                  ' zero could be told apart.
                  Assert.True(WaitUntil(5000, Function() engine.TimeMs > 1500))

                  Dim before = engine.TimeMs
                  Click(console, "+")
                  Assert.Equal("+1", key.Text)
                  ' Started again from the same place: a second on, it is past where it was.
                  WaitUntil(1000, Function() False)
                  ' A restart from zero would be near 1000 ms after that second, below before,
                  ' which is over 1500; a larger time shows it went on from where it was.
                  Assert.True(engine.IsActive AndAlso engine.TimeMs > before, engine.TimeMs & " after " & before)

                  Click(console, "-")
                  Click(console, "-")
                  Assert.Equal("-1", key.Text)
                  ' Fourteen steps up from -1 would reach +13, but the key stops at +12, and the
                  ' engine's Pitch is 12 too.
                  For i = 1 To 14
                      Click(console, "+")
                  Next
                  Assert.Equal("+12", key.Text)
                  Assert.Equal(12, engine.Pitch)
                  Click(console, "Reset")
                  Assert.Equal("0", key.Text)
                  ' After Reset the key reads 0 and pitch change is still reported as available.
                  Assert.True(engine.PitchAvailable)
                  CloseConsole(console)
              End Sub)
    End Sub

    <Fact>
    Public Sub RequestHistoryListsPlayedSongsOrSaysNoneWerePlayed()
        FreshData()
        RunUi(Sub()
                  Dim console = OpenConsole()
                  Dim shown As String() = Nothing
                  ' The history dialog is modal, so it is answered by a timer set before the menu
                  ' command; all its label texts are collected.
                  Answer("Request history", Sub(dialog)
                                                shown = All(Of Label)(dialog).Select(Function(l) l.Text).ToArray()
                                                Click(dialog, "Close")
                                            End Sub)
                  Menu(console, "Library", "Request history...")
                  Assert.Contains("No songs have been played yet.", shown)

                  Using db As New LibraryDatabase(AppPaths.DatabaseFile())
                      ' History is written straight to the database while the console is open;
                      ' opening the dialog again shows the new row.
                      db.AddHistory(New QueueEntry With {.Title = "Waterloo", .Artist = "ABBA", .FilePath = "/songs/waterloo.wav", .Requester = "Ann", .TableName = "3"})
                  End Using
                  Dim listed As List(Of String()) = Nothing
                  Answer("Request history", Sub(dialog)
                                                listed = Rows(All(Of VenueList)(dialog).Single())
                                                Click(dialog, "Close")
                                            End Sub)
                  Menu(console, "Library", "Request history...")
                  ' The first cell is skipped; the rest must be title, artist, requester and table
                  ' of the one history row.
                  Assert.Equal({"Waterloo", "ABBA", "Ann", "3"}, listed.Single().Skip(1).ToArray())
                  CloseConsole(console)
              End Sub)
    End Sub

End Class
