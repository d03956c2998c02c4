''' <summary>Job 1, the console's start, and job 13, what closing it keeps.</summary>
Public Class ConsoleStartTests

    <Fact>
    Public Sub OperatorWindowLoadsOnAFreshDatabase()
        ' The console starts on a fresh data folder, so the library database must be created from
        ' nothing. The test then checks that the file exists at AppPaths.DatabaseFile.
        FreshData()
        RunUi(Sub()
                  Dim console = OpenConsole()
                  Assert.Equal("Ready. 0 songs in the local library.", Status(console))
                  Assert.True(File.Exists(AppPaths.DatabaseFile()))
                  CloseConsole(console)
              End Sub)
    End Sub

    <Fact>
    Public Sub WindowAndVolumeSavedOnCloseComeBackOnTheNextStart()
        FreshData()
        RunUi(Sub()
                  Dim console = OpenConsole()
                  ' Non-default bounds and a volume of 35 make it possible to tell restored values
                  ' apart from start-up defaults.
                  console.Bounds = New Rectangle(40, 30, 1200, 760)
                  Field(Of GoldSlider)(console, "_volume").Value = 35
                  ' Closing the console is what is expected to save the bounds and volume; the
                  ' second OpenConsole must read them back.
                  CloseConsole(console)

                  console = OpenConsole()
                  Assert.Equal(New Rectangle(40, 30, 1200, 760), console.Bounds)
                  Assert.Equal("35", Field(Of Label)(console, "_volumeLabel").Text)
                  ' The saved volume has to reach both the label and ShowEngine.Volume, not just
                  ' the slider.
                  Assert.Equal(35, Field(Of ShowEngine)(console, "_engine").Volume)
                  CloseConsole(console)
              End Sub)
    End Sub

    <Fact>
    Public Sub StartRepairsCatalogNumberArtistsAndRequeuesASongLeftPlaying()
        FreshData()
        ' State left by an earlier run is written straight through LibraryDatabase before any UI
        ' starts.
        Using db As New LibraryDatabase(AppPaths.DatabaseFile())
            ' The artist field holds "0034", which looks like a catalog number, while the file
            ' name carries the real artist and title. Start-up is expected to correct the row to
            ' Queen and Bohemian Rhapsody and report one correction.
            db.UpsertSong(New Song With {.Title = "Track 1", .Artist = "0034", .Format = "MP3",
                                         .FilePath = "/songs/0034 - Queen - Bohemian Rhapsody.mp3"})
            ' A queue entry left in the "Playing" state stands for a song that was still playing
            ' when the program stopped.
            db.AddQueue(New QueueEntry With {.Title = "Waterloo", .Artist = "ABBA", .FilePath = "/songs/waterloo.mp3",
                                             .Requester = "Ann", .TableName = "3", .Status = "Playing", .SortOrder = 10})
        End Using
        RunUi(Sub()
                  Dim console = OpenConsole()
                  Assert.Equal("Ready. 1 songs in the local library. Corrected 1 songs whose artist was a catalog number.", Status(console))
                  ' A library row reads number, title, artist, play count, length and format; the
                  ' length is empty here because the seeded song has none.
                  Assert.Equal({"1", "Bohemian Rhapsody", "Queen", "0", "", "MP3"}, Rows(Field(Of VenueList)(console, "_library")).Single())
                  ' Column 5 of a queue row is its status, which start-up changes from Playing
                  ' back to Queued.
                  Assert.Equal("Queued", Rows(Field(Of VenueList)(console, "_queueView")).Single()(5))
                  CloseConsole(console)
              End Sub)
        ' A new LibraryDatabase reads the queue after the console has closed, which shows the
        ' requeue was stored and not only displayed.
        Assert.Equal("Queued", New LibraryDatabase(AppPaths.DatabaseFile()).LoadQueue().Single().Status)
    End Sub

End Class
