''' <summary>RequestDialog: every way a song joins tonight's queue asks who wants it, and where.</summary>
Public Class RequestDialogTests

    <Fact>
    Public Sub ASongAddedThroughTheDialogReachesTheQueueAndTheDatabase()
        FreshData()
        Dim song = Path.Combine(MediaFolder(), "Queen - Bohemian Rhapsody.wav")
        ' The one-second song is stored in the library before the console opens, so the library
        ' holds exactly one row to select.
        WriteTone(song, 1)
        Using db As New LibraryDatabase(AppPaths.DatabaseFile())
            db.UpsertSong(MediaFiles.ReadSong(song))
        End Using
        RunUi(Sub()
                  Dim console = OpenConsole()
                  Field(Of VenueList)(console, "_library").SelectedIndices.Add(0)
                  ' Answer must be set before the click, because the Request dialog is modal and
                  ' the click only returns once it closes.
                  Answer("Request", Sub(dialog)
                                        ' Type fills boxes from top to bottom, so the first value
                                        ' is the requester and the second the table.
                                        Type(dialog, "Maria", "7")
                                        Click(dialog, "OK")
                                    End Sub)
                  Click(console, "Add to tonight")
                  ' A queue row reads position, title, artist, requester, table and status.
                  Assert.Equal({"1", "Bohemian Rhapsody", "Queen", "Maria", "7", "Queued"}, Rows(Field(Of VenueList)(console, "_queueView")).Single())
                  Assert.Equal("Added Bohemian Rhapsody for Maria, table 7.", Status(console))
                  CloseConsole(console)
              End Sub)
        Dim stored = New LibraryDatabase(AppPaths.DatabaseFile()).LoadQueue().Single()
        Assert.Equal({"Maria", "7", "Queued"}, {stored.Requester, stored.TableName, stored.Status})
        ' SongId is set because the song was added from the library.
        Assert.NotNull(stored.SongId)
    End Sub

    <Fact>
    Public Sub FilesFromDiskJoinTheQueueOrPlayAtOnceAndCancelAddsNothing()
        FreshData()
        Dim folder = MediaFolder()
        Dim first = Path.Combine(folder, "ABBA - Waterloo.wav")
        Dim second = Path.Combine(folder, "Queen - Bohemian Rhapsody.wav")
        ' Neither file is in the library; they only reach the queue through the File menu.
        WriteTone(first, 3)
        WriteTone(second, 3)
        RunUi(Sub()
                  Dim console = OpenConsole()
                  Dim queue = Field(Of VenueList)(console, "_queueView")

                  ' Both answers are set before the menu command: the file dialog is answered
                  ' first, then Cancel on the Request dialog leaves the queue empty.
                  AnswerFile("Open a file already on this PC", first, "Open")
                  Answer("Request", Sub(dialog) Click(dialog, "Cancel"))
                  Menu(console, "File", "Open into queue...")
                  Assert.Empty(Rows(queue))

                  AnswerFile("Open a file already on this PC", first, "Open")
                  Answer("Request", Sub(dialog)
                                        Type(dialog, "Jonas", "12")
                                        Click(dialog, "OK")
                                    End Sub)
                  Menu(console, "File", "Open into queue...")
                  Assert.Equal({"1", "Waterloo", "ABBA", "Jonas", "12", "Queued"}, Rows(queue).Single())

                  AnswerFile("Open a file already on this PC", second, "Open")
                  Answer("Request", Sub(dialog)
                                        Type(dialog, "Ann", "3")
                                        Click(dialog, "OK")
                                    End Sub)
                  Menu(console, "File", "Play file now...")
                  ' Play file now adds the song as row 2 with status Now and starts it at once.
                  Assert.Equal({"2", "Bohemian Rhapsody", "Queen", "Ann", "3", "Now"}, Rows(queue)(1))
                  Assert.Equal("Playing Bohemian Rhapsody", Status(console))
                  CloseConsole(console)
              End Sub)
    End Sub

End Class
