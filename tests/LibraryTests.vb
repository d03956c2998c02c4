Imports System.Threading

''' <summary>
''' The song library: scanning folders (job 2), search (3), sort (4), copy or move into the
''' library (9), remove song (11), clean, save and load song data and the database backup (12).
''' </summary>
Public Class LibraryTests

    ''' <summary>
    ''' Writes a one-second tone under each name in the folder MediaFolder returns and indexes it
    ''' directly through LibraryDatabase, bypassing the scanner. It returns the full paths in the
    ''' order given, which is the order tests later use to pick files such as paths(0).
    ''' </summary>
    Private Shared Function Seed(ParamArray names As String()) As List(Of String)
        Dim folder = MediaFolder()
        Dim paths As New List(Of String)
        ' The database is disposed before the console opens its own connection to the same file.
        Using db As New LibraryDatabase(AppPaths.DatabaseFile())
            For Each name In names
                Dim songPath = Path.Combine(folder, name)
                WriteTone(songPath, 1)
                ' The names follow an "Artist - Title" pattern. Later checks rely on this: for
                ' "ABBA - Waterloo.wav", the artist column is expected to read ABBA and the title
                ' Waterloo.
                db.UpsertSong(MediaFiles.ReadSong(songPath))
                paths.Add(songPath)
            Next
        End Using
        Return paths
    End Function

    ''' <summary>
    ''' Reads one column of every visible library row in display order, so assertions see the list
    ''' as it is currently filtered and sorted. Other tests show index 1 is the title, 2 the artist,
    ''' 3 the play count and 5 the format.
    ''' </summary>
    Private Shared Function Column(console As OperatorForm, index As Integer) As String()
        Return Rows(Field(Of VenueList)(console, "_library")).Select(Function(r) r(index)).ToArray()
    End Function

    ''' <summary>Runs one scan dialog from the menu and hands back its closing status.</summary>
    Private Shared Function ScanFromMenu(console As OperatorForm, item As String) As String
        Dim said = ""
        ' The handler is registered before the menu opens the dialog. Only "Scan folders..." needs
        ' the Scan button clicked; for "Rescan folders" nothing is clicked, so that item has to
        ' start the scan by itself.
        Answer("Scan library folders", Sub(dialog)
                                           Dim status = Field(Of Label)(dialog, "_status")
                                           If item = "Scan folders..." Then Click(dialog, "Scan")
                                           ' Polls for up to ten seconds for the status to begin
                                           ' with "Updated". The result of WaitUntil is ignored,
                                           ' so a timeout shows up as a wrong string in the
                                           ' caller's assertion.
                                           WaitUntil(10000, Function() status.Text.StartsWith("Updated"))
                                           said = status.Text
                                           Click(dialog, "Close")
                                       End Sub)
        Menu(console, "Library", item)
        ' said is only filled in by the handler, so it stays empty if the dialog never appeared.
        Return said
    End Function

    <Fact>
    Public Sub ScanIndexesNewChangedUnchangedAndRemovedFilesAndRemovingTheFolderForgetsThem()
        FreshData()
        Dim folder = MediaFolder()
        Dim waterloo = Path.Combine(folder, "ABBA - Waterloo.wav")
        Dim rhapsody = Path.Combine(folder, "Queen - Bohemian Rhapsody.wav")
        ' The Disc 1 subfolder checks that the scan descends into nested folders.
        Directory.CreateDirectory(Path.Combine(folder, "Disc 1"))
        WriteTone(waterloo, 1)
        WriteTone(rhapsody, 1)
        WriteTone(Path.Combine(folder, "Disc 1", "Toto - Africa.wav"), 1)
        ' This .cdg shares its base name with the Africa .wav, so Africa is expected as a single
        ' CD+G song rather than a WAV.
        WriteCdg(Path.Combine(folder, "Disc 1", "Toto - Africa.cdg"), 2)
        Using db As New LibraryDatabase(AppPaths.DatabaseFile())
            ' The folder is registered before the console starts, so the scan dialog already lists
            ' it.
            db.AddFolder(folder)
        End Using
        RunUi(Sub()
                  Dim console = OpenConsole()
                  ' Three songs are updated: the two loose .wav files plus the CD+G pair, which
                  ' counts once.
                  Assert.Equal("Updated 3, unchanged 0, removed 0.", ScanFromMenu(console, "Scan folders..."))
                  Assert.Equal("Library scan finished. 3 songs indexed.", Status(console))
                  ' The .wav beside the .cdg is indexed through the .cdg, never on its own.
                  Assert.Equal({"Waterloo", "Bohemian Rhapsody", "Africa"}, Column(console, 1))
                  Assert.Equal({"WAV", "WAV", "CD+G"}, Column(console, 5))

                  ' Moving the write time five minutes ahead makes Waterloo look changed without
                  ' touching its contents. Africa stays unchanged and the deleted Rhapsody counts
                  ' as removed, which gives 1, 1, 1.
                  File.SetLastWriteTimeUtc(waterloo, DateTime.UtcNow.AddMinutes(5))
                  File.Delete(rhapsody)
                  Assert.Equal("Updated 1, unchanged 1, removed 1.", ScanFromMenu(console, "Rescan folders"))
                  Assert.Equal({"Waterloo", "Africa"}, Column(console, 1))

                  Answer("Scan library folders", Sub(dialog)
                                                     ' Index 0 is the only registered folder. The
                                                     ' confirmation handler is registered before Remove
                                                     ' is clicked, because that click opens the
                                                     ' confirmation.
                                                     All(Of ListBox)(dialog).Single().SelectedIndex = 0
                                                     Answer("Remove folder", Sub(confirm) Click(confirm, "Yes"))
                                                     Click(dialog, "Remove")
                                                     Click(dialog, "Close")
                                                 End Sub)
                  Menu(console, "Library", "Scan folders...")
                  ' Removing the folder drops its songs from the view, and after the console
                  ' closes the database holds no folders either.
                  Assert.Empty(Column(console, 1))
                  CloseConsole(console)
              End Sub)
        Using db As New LibraryDatabase(AppPaths.DatabaseFile())
            Assert.Empty(db.GetFolders())
        End Using
    End Sub

    <Fact>
    Public Sub ACanceledScanStopsBeforeIndexingAnythingAndAFolderItCannotListLosesNoSongs()
        FreshData()
        Dim folder = MediaFolder()
        WriteTone(Path.Combine(folder, "ABBA - Waterloo.wav"), 1)
        Using db As New LibraryDatabase(AppPaths.DatabaseFile())
            ' A token that is already canceled makes the scan report Canceled without indexing a
            ' single file.
            Dim result = New LibraryScanner(db).Scan({folder}, Nothing, New CancellationToken(True))
            Assert.True(result.Canceled)
            Assert.Empty(db.LoadSongs())

            ' A normal scan then indexes the one file, giving the later canceled and interrupted
            ' scans a song they must not lose.
            Assert.Equal(1, New LibraryScanner(db).Scan({folder}, Nothing, CancellationToken.None).Updated)
            ' Canceled while the files are listed.
            Using cancel As New CancellationTokenSource()
                ' The callback runs while files are being listed. Canceling from inside it stops
                ' the scan partway, and the already indexed song must survive.
                result = New LibraryScanner(db).Scan({folder}, Sub(p) cancel.Cancel(), cancel.Token)
            End Using
            Assert.True(result.Canceled)
            Assert.Single(db.LoadSongs())
            ' The folder is gone while it is listed, as an unplugged drive would be, and comes back.
            result = New LibraryScanner(db).Scan({folder}, Sub(p) Directory.Move(folder, folder & ".away"), CancellationToken.None)
            Directory.Move(folder & ".away", folder)
            Assert.Equal(0, result.Removed)
            Assert.Single(db.LoadSongs())
        End Using
    End Sub

    <Fact>
    Public Sub SearchMatchesTitleArtistOrFileName()
        FreshData()
        ' "0042" appears only in the third file name, so searching for it shows the search
        ' reaching file names as well as titles and artists.
        Seed("ABBA - Waterloo.wav", "Queen - Bohemian Rhapsody.wav", "0042 - Toto - Africa.wav")
        RunUi(Sub()
                  Dim console = OpenConsole()
                  Dim search = All(Of TextBox)(console).Single()
                  ' The view is checked immediately after Text is set, so filtering runs on the
                  ' text change itself.
                  search.Text = "waterloo"
                  Assert.Equal({"Waterloo"}, Column(console, 1))
                  ' While filtered, the count reads "shown of total"; with an empty search it
                  ' reads the total followed by "songs".
                  Assert.Equal("1 of 3", Field(Of Label)(console, "_count").Text)
                  ' The upper-case query still matches Queen, so matching ignores case.
                  search.Text = "QUEEN"
                  Assert.Equal({"Bohemian Rhapsody"}, Column(console, 1))
                  search.Text = "0042"
                  Assert.Equal({"Africa"}, Column(console, 1))
                  ' Queen is an artist in the library, yet "Dancing Queen" matches nothing, so one
                  ' matching word of the query is not enough for a match.
                  search.Text = "Dancing Queen"
                  Assert.Empty(Column(console, 1))
                  ' An empty result makes the _empty label visible.
                  Assert.True(Field(Of Label)(console, "_empty").Visible)
                  search.Text = ""
                  Assert.Equal("3 songs", Field(Of Label)(console, "_count").Text)
                  CloseConsole(console)
              End Sub)
    End Sub

    <Fact>
    Public Sub SortByMostPlayedAToZOrZToAIsKeptAcrossStarts()
        FreshData()
        Seed("ABBA - Waterloo.wav", "Queen - Bohemian Rhapsody.wav", "Toto - Africa.wav")
        ' Play counts are set directly: Queen, the second seeded song, gets two plays, Toto one
        ' and ABBA none. Most-played order is therefore Queen, Toto, ABBA.
        Using db As New LibraryDatabase(AppPaths.DatabaseFile())
            Dim songs = db.LoadSongs()
            db.IncrementPlayCount(songs(1).Id)
            db.IncrementPlayCount(songs(1).Id)
            db.IncrementPlayCount(songs(2).Id)
        End Using
        RunUi(Sub()
                  Dim console = OpenConsole()
                  ' With no sort chosen, the library lists artists A to Z.
                  Assert.Equal({"ABBA", "Queen", "Toto"}, Column(console, 2))
                  Menu(console, "Library", "Sort by most played")
                  Assert.Equal({"Queen", "Toto", "ABBA"}, Column(console, 2))
                  ' The menu text uses an en dash, so the item is only found if the same character
                  ' is used here.
                  Menu(console, "Library", "Sort Z–A")
                  Assert.Equal({"Toto", "Queen", "ABBA"}, Column(console, 2))
                  CloseConsole(console)
                  ' After a restart the Z–A order and its checked menu item come back, so the sort
                  ' choice is kept across starts.
                  console = OpenConsole()
                  Assert.Equal({"Toto", "Queen", "ABBA"}, Column(console, 2))
                  Assert.True(Field(Of ToolStripMenuItem)(console, "_sortZa").Checked)
                  CloseConsole(console)
              End Sub)
    End Sub

    <Fact>
    Public Sub CopyOrMoveIntoLibraryRenamesTakesTheCdgAlongAndRefusesANameClash()
        FreshData()
        ' The incoming files sit outside the library. A second folder, registered in the database,
        ' is the destination.
        Dim incoming = MediaFolder()
        Dim audio = Path.Combine(incoming, "track01.wav")
        Dim graphics = Path.Combine(incoming, "track01.cdg")
        Dim other = Path.Combine(incoming, "other.wav")
        WriteTone(audio, 1)
        WriteCdg(graphics, 2)
        WriteTone(other, 1)
        Dim library = MediaFolder()
        Using db As New LibraryDatabase(AppPaths.DatabaseFile())
            db.AddFolder(library)
        End Using
        ' The expected path without its extension is an artist folder containing "Artist - Title".
        ' Both the .wav and the .cdg must arrive there.
        Dim target = Path.Combine(library, "Toto", "Toto - Africa")
        RunUi(Sub()
                  Dim console = OpenConsole()
                  ' Only the audio file is chosen in the open dialog; the paired .cdg is never
                  ' picked, yet it must travel with the audio.
                  AnswerFile("Choose a file already on this PC", audio, "Open")
                  Answer("Copy or move into the library", Sub(dialog)
                                                              Type(dialog, "Toto", "Africa")
                                                              ' Choosing Move means both source files must be gone
                                                              ' afterwards, which the test checks for the audio
                                                              ' and the graphics.
                                                              All(Of RadioButton)(dialog).Single(Function(r) r.Text = "Move the file").Checked = True
                                                              Click(dialog, "Save into library")
                                                          End Sub)
                  Menu(console, "File", "Copy or move into library...")
                  Assert.Equal("Library updated from a file already on this PC.", Status(console))
                  Assert.True(File.Exists(target & ".cdg") AndAlso File.Exists(target & ".wav"))
                  Assert.False(File.Exists(audio) OrElse File.Exists(graphics))
                  ' The single row is the moved song, indexed as CD+G with a length of 0:01 taken
                  ' from the one-second tone.
                  Assert.Equal({"1", "Africa", "Toto", "0", "0:01", "CD+G"}, Rows(Field(Of VenueList)(console, "_library")).Single())

                  Dim refused = ""
                  ' A different file given the same artist and title would land on the same path.
                  ' The dialog must refuse it and leave the file where it was.
                  AnswerFile("Choose a file already on this PC", other, "Open")
                  Answer("Copy or move into the library", Sub(dialog)
                                                              Type(dialog, "Toto", "Africa")
                                                              Click(dialog, "Save into library")
                                                              ' The error text is read while the dialog still
                                                              ' shows it, before Cancel closes the dialog.
                                                              refused = Field(Of Label)(dialog, "_error").Text
                                                              Click(dialog, "Cancel")
                                                          End Sub)
                  Menu(console, "File", "Copy or move into library...")
                  Assert.Equal("A file with that name is already in the library.", refused)
                  Assert.True(File.Exists(other))
                  CloseConsole(console)
              End Sub)
    End Sub

    <Fact>
    Public Sub RemoveSongLeavesTheFileUnlessAskedToDeleteIt()
        FreshData()
        Dim paths = Seed("ABBA - Waterloo.wav", "Queen - Bohemian Rhapsody.wav")
        RunUi(Sub()
                  Dim console = OpenConsole()
                  Dim library = Field(Of VenueList)(console, "_library")
                  ' Row 0 is Waterloo, first in A–Z order, and paths(0) is its file.
                  library.SelectedIndices.Add(0)
                  Answer("Remove song", Sub(dialog) Click(dialog, "Remove from library only"))
                  Menu(console, "Library", "Remove song...")
                  Assert.Equal("Removed the song from the library. The file was left on disk.", Status(console))
                  Assert.True(File.Exists(paths(0)))
                  Assert.Equal({"Bohemian Rhapsody"}, Column(console, 1))

                  library.SelectedIndices.Add(0)
                  Answer("Remove song", Sub(dialog)
                                            ' Deleting the file asks for a second confirmation. It
                                            ' is answered Yes and registered before the click that
                                            ' opens it.
                                            Answer("Delete file", Sub(confirm) Click(confirm, "Yes"))
                                            Click(dialog, "Also delete the file on disk")
                                        End Sub)
                  Menu(console, "Library", "Remove song...")
                  Assert.Equal("Deleted the file and removed the song from the library.", Status(console))
                  Assert.False(File.Exists(paths(1)))
                  Assert.Empty(Column(console, 1))
                  CloseConsole(console)
              End Sub)
    End Sub

    <Fact>
    Public Sub CleanThenLoadSavedSongDataBringsPlayCountsBackAndBackupCopiesTheDatabase()
        FreshData()
        Dim paths = Seed("ABBA - Waterloo.wav", "Queen - Bohemian Rhapsody.wav")
        Using db As New LibraryDatabase(AppPaths.DatabaseFile())
            ' Queen, the second seeded song, gets one play, so after the clean and reload the play
            ' counts must read 0 and 1.
            db.IncrementPlayCount(db.LoadSongs()(1).Id)
        End Using
        Dim backup = Path.Combine(MediaFolder(), "backup.db")
        RunUi(Sub()
                  Dim console = OpenConsole()
                  ' Saved twice in one run: the second copy replaces the first.
                  For Each time In {1, 2}
                      Dim said = ""
                      Answer("Save song data", Sub(dialog)
                                                   said = All(Of Label)(dialog).First().Text
                                                   Click(dialog, "OK")
                                               End Sub)
                      Menu(console, "Library", "Save song data")
                      Assert.StartsWith("Song data saved.", said)
                  Next
                  ' The status names the exact path from AppPaths.SongDataFile.
                  Assert.Equal("Song data saved to " & AppPaths.SongDataFile(), Status(console))

                  Answer("Clean the song library", Sub(dialog) Click(dialog, "Yes"))
                  Menu(console, "Library", "Clean the song library...")
                  ' Cleaning empties the catalog of both songs while every file stays on disk.
                  Assert.Equal("Cleared 2 songs from the catalog. Files on disk were not deleted.", Status(console))
                  Assert.Empty(Column(console, 1))
                  Assert.True(paths.All(Function(p) File.Exists(p)))

                  Answer("Load saved song data", Sub(dialog) Click(dialog, "Yes"))
                  Menu(console, "Library", "Load saved song data...")
                  Assert.Equal("Loaded 2 songs from the saved copy. Files on disk were not changed.", Status(console))
                  ' In A–Z order ABBA shows 0 plays and Queen 1, so play counts came back from the
                  ' saved copy.
                  Assert.Equal({"0", "1"}, Column(console, 3))

                  For Each time In {1, 2}
                      ' Both backups go to the same path, so the second run has to overwrite the
                      ' first.
                      AnswerFile("Backup the song database", backup, "Save")
                      ' Mono's file dialog asks, under its button's name, before it overwrites.
                      If time = 2 Then Answer("Save", Sub(box) Click(box, "OK"))
                      Menu(console, "File", "Backup database...")
                      Assert.Equal("Database backed up.", Status(console))
                  Next
                  CloseConsole(console)
              End Sub)
        ' After the console has closed, the backup file opens as a LibraryDatabase and holds both
        ' songs.
        Assert.Equal(2, New LibraryDatabase(backup).LoadSongs().Count)
    End Sub

    <Fact>
    Public Sub SongDataRefusesTheLiveDatabaseAndSaysWhenNothingWasSaved()
        FreshData()
        Using db As New LibraryDatabase(AppPaths.DatabaseFile())
            ' Passing the live database file to either RestoreCatalog or BackupTo must throw an
            ' IOException.
            Assert.Throws(Of IOException)(Sub() db.RestoreCatalog(db.DatabaseFile))
            Assert.Throws(Of IOException)(Sub() db.BackupTo(db.DatabaseFile))
        End Using
        RunUi(Sub()
                  Dim console = OpenConsole()
                  Dim said = ""
                  Answer("Load saved song data", Sub(dialog)
                                                     said = All(Of Label)(dialog).First().Text
                                                     Click(dialog, "OK")
                                                 End Sub)
                  Menu(console, "Library", "Load saved song data...")
                  ' With no saved copy yet, the load explains that there is nothing to load.
                  Assert.StartsWith("No saved song data yet.", said)
                  CloseConsole(console)
              End Sub)
    End Sub

End Class
