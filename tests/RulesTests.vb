Imports Microsoft.Data.Sqlite

''' <summary>
''' The rules under the jobs: how a file name or its tags become artist and title, how a song's
''' name becomes a file name, which songs a removed folder takes along, and how an old saved copy
''' comes back.
''' </summary>
Public Class RulesTests

    ''' <summary>
    ''' Leading all-number parts such as "0034" and "12" are skipped, then the name splits at its
    ''' first " - ": "A - B - C" gives A and "B - C". Without a spaced dash, as in "AC-DC", the
    ''' artist is unknown. If every part is a number, the whole name is the title.
    ''' </summary>
    <Theory>
    <InlineData("0034 - 12 - Queen - Bohemian Rhapsody.mp3", "Queen", "Bohemian Rhapsody")>
    <InlineData("A - B - C.mp3", "A", "B - C")>
    <InlineData("AC-DC.mp3", "Unknown artist", "AC-DC")>
    <InlineData("0034 - 12.mp3", "Unknown artist", "0034 - 12")>
    Public Sub NamesFromFileSkipCatalogNumbersAndSplitOnSpacedDashes(file As String, artist As String, title As String)
        Assert.Equal(Tuple.Create(artist, title), MediaFiles.NamesFromFile(file))
    End Sub

    <Fact>
    Public Sub TagsComeFirstUnlessTheArtistTagIsACatalogNumber()
        Dim folder = MediaFolder()
        Dim tagged = Path.Combine(folder, "track01.wav")
        Dim numbered = Path.Combine(folder, "0034 - Toto - Africa.wav")
        ' The first file gets a real artist tag; the second gets "0034", which looks like a
        ' catalogue number.
        For Each pair In {Tuple.Create(tagged, "Queen"), Tuple.Create(numbered, "0034")}
            WriteTone(pair.Item1, 1)
            Using tags = TagLib.File.Create(pair.Item1)
                tags.Tag.Title = "Tagged title"
                tags.Tag.Performers = {pair.Item2}
                tags.Save()
            End Using
        Next
        Dim fromTags = MediaFiles.ReadSong(tagged)
        Assert.Equal({"Queen", "Tagged title"}, {fromTags.Artist, fromTags.Title})
        ' The "0034" artist tag is passed over, so artist and title come from the file name, with
        ' its leading number skipped.
        Dim fromName = MediaFiles.ReadSong(numbered)
        Assert.Equal({"Toto", "Africa"}, {fromName.Artist, fromName.Title})
    End Sub

    <Fact>
    Public Sub CleanFileNameTurnsForbiddenCharactersIntoSingleDashesAndTrimsTheEnds()
        ' The slash becomes a dash, giving AC-DC; the opening quote becomes the dash before Live;
        ' the trailing quote, dot and spaces are trimmed off.
        Assert.Equal("AC-DC -Live", MediaFiles.CleanFileName(" AC/DC ""Live"". "))
        Assert.Equal("", MediaFiles.CleanFileName(Nothing))
    End Sub

    <Fact>
    Public Sub RemovingAFolderKeepsSongsOfAFolderWhoseNameStartsTheSame()
        FreshData()
        Dim root = MediaFolder()
        Using db As New LibraryDatabase(AppPaths.DatabaseFile())
            db.AddFolder(Path.Combine(root, "Songs"))
            db.UpsertSong(New Song With {.Title = "A", .Artist = "X", .Format = "WAV", .FilePath = Path.Combine(root, "Songs", "a.wav")})
            db.UpsertSong(New Song With {.Title = "B", .Artist = "X", .Format = "WAV", .FilePath = Path.Combine(root, "Songs2", "b.wav")})
            ' "Songs2" starts with the same text as "Songs", so a plain prefix match on the path
            ' would remove b.wav too.
            db.RemoveFolder(Path.Combine(root, "Songs") & Path.DirectorySeparatorChar)
            Assert.Equal({"B"}, db.LoadSongs().Select(Function(s) s.Title).ToArray())
            ' The folder was added without a trailing separator and removed with one, yet it is
            ' gone, so both forms name the same folder.
            Assert.Empty(db.GetFolders())
        End Using
    End Sub

    <Fact>
    Public Sub ASavedCopyFromBeforePlayCountsRestoresWithCountsAtZero()
        FreshData()
        Dim saved = Path.Combine(MediaFolder(), "old.db")
        ' This copy has a songs table with no play count column, as an old saved copy would.
        Using conn As New SqliteConnection("Data Source=" & saved)
            conn.Open()
            Using cmd = conn.CreateCommand()
                cmd.CommandText = "CREATE TABLE songs (id INTEGER PRIMARY KEY, title TEXT NOT NULL, artist TEXT NOT NULL," &
                                  " file_path TEXT NOT NULL, duration_ms INTEGER NULL, format TEXT NOT NULL, file_mtime_utc TEXT NULL);" &
                                  "INSERT INTO songs VALUES (7, 'Waterloo', 'ABBA', '/songs/waterloo.wav', NULL, 'WAV', NULL)"
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Using db As New LibraryDatabase(AppPaths.DatabaseFile())
            Assert.Equal(1, db.RestoreCatalog(saved))
            Dim song = db.LoadSongs().Single()
            ' The stored id 7 survives the restore, and the missing play count becomes 0.
            Assert.Equal({7L, 0L}, {song.Id, CLng(song.PlayCount)})
        End Using
    End Sub

    <Fact>
    Public Sub ClockShowsHoursOnlyFromAnHourUp()
        ' 3725000 ms is 1 h 2 min 5 s, so hours show; 65000 ms is under an hour and shows as 1:05;
        ' a negative time shows as 0:00.
        Assert.Equal("1:02:05", Theme.FormatClock(3725000))
        Assert.Equal("1:05", Theme.FormatClock(65000))
        Assert.Equal("0:00", Theme.FormatClock(-1))
        ' A zero duration gives an empty text, not "0:00".
        Assert.Equal("", Theme.FormatDuration(0))
    End Sub

End Class
