''' <summary>
''' Playback through ShowEngine (job 7) and the two self-test modes (job 14).
''' </summary>
Public Class PlaybackTests

    <Fact>
    Public Sub EnginePlaysAudioVideoAndCdgWithItsPairedAudio()
        FreshData()
        Dim folder = MediaFolder()
        ' The tone lasts four seconds, long enough to seek to 2.5 s. The .cdg and its .wav share
        ' the base name "lyrics" and last three seconds.
        Dim tone = Path.Combine(folder, "tone.wav")
        Dim video = Path.Combine(folder, "color.avi")
        WriteTone(tone, 4)
        WriteVideo(video)
        WriteCdg(Path.Combine(folder, "lyrics.cdg"), 3)
        WriteTone(Path.Combine(folder, "lyrics.wav"), 3)
        RunUi(Sub()
                  Dim stage As New StageState()
                  Using engine As New ShowEngine(stage)
                      Assert.True(engine.TryPlay(tone, "Tone", "Verify").Ok)
                      ' Audio alone puts the stage on its title card rather than on video.
                      Assert.Equal(StageVisual.TitleCard, stage.Visual)
                      ' Playback starts asynchronously, so the test polls until more than 300 ms
                      ' of playing time has passed.
                      Assert.True(WaitUntil(5000, Function() engine.TimeMs > 300))
                      ' Seeks to 2500 ms of the 4000 ms tone, then waits up to three seconds for
                      ' the clock to reach at least that point.
                      engine.SeekMs(2500)
                      Assert.True(WaitUntil(3000, Function() engine.TimeMs >= 2500))

                      Assert.True(engine.TryPlay(video, "Color", "Verify").Ok)
                      ' Video only counts as shown once frames have arrived and the stage has
                      ' switched to Video.
                      Assert.True(WaitUntil(5000, Function() engine.VideoFrameCount > 0 AndAlso stage.Visual = StageVisual.Video))

                      ' Asking for the audio plays the .cdg beside it, with the audio attached.
                      Dim result = engine.TryPlay(Path.Combine(folder, "lyrics.wav"), "Lyrics", "Verify")
                      Assert.True(result.Ok)
                      Assert.Equal("", result.Warning)
                      Assert.True(WaitUntil(5000, Function() engine.VideoFrameCount > 0 AndAlso engine.TimeMs > 200))
                      ' CurrentPath stays the audio path that was asked for, even though the .cdg
                      ' is what plays.
                      Assert.Equal(Path.Combine(folder, "lyrics.wav"), engine.CurrentPath)

                      engine.StopToIdle()
                      Assert.False(engine.IsActive)
                      ' Stopping leaves the engine inactive and returns the stage to the wordmark.
                      Assert.Equal(StageVisual.Wordmark, stage.Visual)
                  End Using
              End Sub)
    End Sub

    <Fact>
    Public Sub EngineRefusesAMissingFileWarnsOfAnUnpairedCdgAndClampsTheVolume()
        FreshData()
        Dim folder = MediaFolder()
        Dim lonely = Path.Combine(folder, "lonely.cdg")
        WriteCdg(lonely, 1)
        RunUi(Sub()
                  Using engine As New ShowEngine(New StageState())
                      Dim missing = engine.TryPlay(Path.Combine(folder, "gone.mp3"), "Gone", "Verify")
                      Assert.False(missing.Ok)
                      ' A missing file is refused with a warning, and CurrentPath remains Nothing.
                      Assert.Equal("That file is not on this PC.", missing.Warning)
                      Assert.Null(engine.CurrentPath)

                      Dim unpaired = engine.TryPlay(lonely, "Lonely", "Verify")
                      ' A CD+G with no paired audio still plays (Ok is True) but carries a
                      ' warning.
                      Assert.True(unpaired.Ok)
                      Assert.Equal("This CD+G file has no paired audio beside it.", unpaired.Warning)
                      engine.StopToIdle()

                      ' Volume is clamped to the range 0 to 100: 130 reads back as 100 and -5 as
                      ' 0.
                      engine.Volume = 130
                      Assert.Equal(100, engine.Volume)
                      engine.Volume = -5
                      Assert.Equal(0, engine.Volume)
                  End Using
              End Sub)
    End Sub

    <Fact>
    Public Sub KeyChangeReachesTheAudioOutputOfASongThatIsPlaying()
        FreshData()
        Dim tone = Path.Combine(MediaFolder(), "tone.wav")
        WriteTone(tone, 4)
        RunUi(Sub()
                  Using engine As New ShowEngine(New StageState())
                      Assert.True(engine.TryPlay(tone, "Tone", "Verify").Ok)
                      ' The pitch is applied only once playback is running.
                      Assert.True(WaitUntil(5000, Function() engine.TimeMs > 300))
                      ' Playing, the player has more than one native child: the input and the output.
                      Dim player = Field(Of LibVLCSharp.Shared.MediaPlayer)(engine, "_player")
                      ' Applies a shift of 3 to the private _player and reads back the audio
                      ' filter, which must be scaletempo_pitch on the audio output.
                      Assert.True(VlcPitch.Apply(player, 3))
                      Assert.Equal("aout:scaletempo_pitch", VlcPitch.ReadAudioFilter(player))
                  End Using
              End Sub)
    End Sub

    <Theory>
    <InlineData("--verify-playback", "PASS WAV|PASS AVI|PASS CD+G|PASS MP3|PASS MP4|PASS UI")>
    <InlineData("--verify-pitch", "APPLY=True|AOUT_HZ=")>
    Public Sub VerifyModesExitZeroWithTheirReport(mode As String, expected As String)
        ' Runs the built program under mono as a separate process with the mode flag. The path is
        ' quoted so spaces in it survive.
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SelroRia.exe") & """ " & mode) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        ' The child's data folder is pointed at a fresh folder, so its database and log do not
        ' land in the user's real data.
        start.EnvironmentVariables("XDG_DATA_HOME") = FreshData()
        Using run = Process.Start(start)
            ' Standard output is read to the end before WaitForExit, so a full output pipe cannot
            ' stall the child while the test waits.
            Dim output = run.StandardOutput.ReadToEnd()
            run.WaitForExit()
            Assert.Equal(0, run.ExitCode)
            ' Each "|"-separated piece only has to appear somewhere in the output. "AOUT_HZ=" is
            ' checked as a prefix, so its value is not pinned.
            For Each part As String In expected.Split("|"c)
                Assert.Contains(part, output)
            Next
        End Using
    End Sub

End Class
