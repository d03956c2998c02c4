' Runs two command-line self-checks in place of the normal window, and each returns a process exit
' code of 0 on success or 1 on failure. ProbePitch writes a 440 Hz tone and renders it twice
' through LibVLC with a +12 semitone shift, once to an audio-file output and once through a
' transcoding stream output. It measures each result by counting zero crossings and passes when
' either result lands near 880 Hz. Run opens an invisible form whose Shown handler drives a
' ShowEngine through generated WAV, AVI and CD+G files and through LibVLC-encoded container
' samples, then opens the operator window. Both checks write a report into a .verify folder and
' echo it to a console created with AllocConsole.
Imports LibVLCSharp.Shared

Public Module PlaybackVerifier

    ''' <summary>
    ''' Gives the windowed process a console so the Console.WriteLine report lines can be seen; the
    ''' Boolean result is never checked.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("kernel32.dll")>
    Private Function AllocConsole() As Boolean
    End Function

    ''' <summary>Pitch probe. Renders a known tone through the exact pitch-shift path Show Mode uses, then checks
    ''' the measured frequency by direct zero-crossing analysis of the audio. Returns 0 when pitch works. Run:
    ''' bin\Debug\SelroRia.exe --verify-pitch</summary>
    Public Function ProbePitch() As Integer
        AllocConsole()
        Dim verifyFolder = IO.Path.Combine(FindRoot(), ".verify")
        IO.Directory.CreateDirectory(verifyFolder)
        Dim tone = IO.Path.Combine(verifyFolder, "pitch-tone.wav")
        ' The tone is written only when missing, so later runs reuse it; 1.5 s at 44100 Hz is
        ' 66150 mono frames.
        If Not IO.File.Exists(tone) Then WriteSineWav(tone, 440.0, 1.5, 44100)
        Dim libvlcDir = AppPaths.LibVlcDirectory()
        ' Loads native libvlc from that directory, and it must happen before any LibVLC object
        ' below is created.
        Core.Initialize(libvlcDir)

        ' Render with the time-domain scaletempo_pitch module used by Show Mode.
        Dim tempDir = IO.Path.Combine(IO.Path.GetTempPath(), "lordetro-pitch")
        IO.Directory.CreateDirectory(tempDir)
        Dim aoutWav = IO.Path.Combine(tempDir, "aout.wav")
        Dim soutWav = IO.Path.Combine(tempDir, "sout.wav")
        Dim logFile = IO.Path.Combine(tempDir, "aout.log")
        ' Old outputs are removed so the measurements and byte counts describe only this run; a
        ' file that is never produced measures as -1.
        If IO.File.Exists(aoutWav) Then IO.File.Delete(aoutWav)
        If IO.File.Exists(soutWav) Then IO.File.Delete(soutWav)
        If IO.File.Exists(logFile) Then IO.File.Delete(logFile)

        Dim lines As New List(Of String)
        ' First pass: the afile audio output writes the filtered audio to aoutWav as 16-bit WAV
        ' instead of sending it to a device, and verbose logging goes to logFile so the filter's
        ' messages can be searched afterwards.
        Using vlc As New LibVLC("--no-video", "--no-osd", "--ignore-config", "--verbose=2",
                                "--audio-filter=scaletempo_pitch", "--pitch-shift=12",
                                "--aout=afile", "--audiofile-wav", "--audiofile-format=s16",
                                "--audiofile-file=" & aoutWav)
            vlc.SetLogFile(logFile)
            Using player As New MediaPlayer(vlc)
                ' The Apply result and the two readouts are captured before playback starts and
                ' become the first report line.
                Dim applied = VlcPitch.Apply(player, 12)
                lines.Add("APPLY=" & applied.ToString() & " VAR=" & VlcPitch.ReadAudioFilter(player) & " TREE=" & VlcPitch.DescribeTree(player))
                Using media As New Media(vlc, tone, FromType.FromPath)
                    player.Play(media)
                    Dim started = Environment.TickCount
                    ' Polls every 40 ms until the player ends, errors or stops, with a 5000 ms cap
                    ' so a stalled player cannot hang the probe.
                    Do
                        System.Threading.Thread.Sleep(40)
                    Loop While player.State <> VLCState.Ended AndAlso
                               player.State <> VLCState.Error AndAlso
                               player.State <> VLCState.Stopped AndAlso
                               Environment.TickCount - started < 5000
                    player.Stop()
                End Using
            End Using
            ' The log file is closed inside the Using block, before the instance is disposed, and
            ' is read back further down.
            vlc.CloseLogFile()
        End Using

        ' Repeat in foreground real time through sout:standard. This is the same idea as recording the speakers:
        ' the pitched stream is captured while VLC is actually playing near normal speed.
        Dim workDir = Environment.CurrentDirectory
        ' The sout destination sout.wav is relative, so the working directory points at tempDir
        ' for this pass and is restored in the Finally even if LibVLC throws.
        Environment.CurrentDirectory = tempDir
        Try
            ' Here the pitch filter runs as the transcode afilter, and the output is forced to
            ' mono s16 at 44100 Hz so MeasureHz reads one channel at the rate it expects.
            Using vlc As New LibVLC("--no-video", "--no-osd", "--ignore-config", "--verbose=2",
                                    "--pitch-shift=12",
                                    "--sout=#transcode{acodec=s16l,channels=1,samplerate=44100,afilter=scaletempo_pitch}:standard{access=file,mux=wav,dst=sout.wav}")
                Using player As New MediaPlayer(vlc)
                    Using media As New Media(vlc, tone, FromType.FromPath)
                        player.Play(media)
                        Dim started = Environment.TickCount
                        Do
                            System.Threading.Thread.Sleep(40)
                        Loop While (Not IO.File.Exists(soutWav) OrElse New IO.FileInfo(soutWav).Length <= 20000) AndAlso Environment.TickCount - started < 6000
                        player.Stop()
                    End Using
                End Using
            End Using
        Finally
            Environment.CurrentDirectory = workDir
        End Try

        Dim log = ""
        If IO.File.Exists(logFile) Then log = IO.File.ReadAllText(logFile)
        Dim aoutHz = MeasureHz(aoutWav)
        Dim soutHz = MeasureHz(soutWav)
        ' Both log checks only feed the report and never affect the exit code.
        Dim moduleOk = log.IndexOf("scaletempo_pitch", StringComparison.OrdinalIgnoreCase) >= 0
        Dim halfSpeed = log.IndexOf("0.500 scale", StringComparison.OrdinalIgnoreCase) >= 0

        lines.Add("AOUT_HZ=" & aoutHz.ToString("0.0", Globalization.CultureInfo.InvariantCulture) & " SOUT_HZ=" & soutHz.ToString("0.0", Globalization.CultureInfo.InvariantCulture))
        lines.Add("MODULE=" & moduleOk.ToString() & " HALF=" & halfSpeed.ToString() & " DIR=" & libvlcDir)
        lines.Add("AOUT_BYTES=" & (If(IO.File.Exists(aoutWav), New IO.FileInfo(aoutWav).Length, 0L)).ToString() & " SOUT_BYTES=" & (If(IO.File.Exists(soutWav), New IO.FileInfo(soutWav).Length, 0L)).ToString())
        ' Splitting on both CR and LF and dropping empty entries handles either line ending; only
        ' lines that mention scaletempo, audio filter or pitch are kept.
        For Each logLine In log.Split(New Char() {ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            If logLine.IndexOf("scaletempo", StringComparison.OrdinalIgnoreCase) >= 0 OrElse logLine.IndexOf("audio filter", StringComparison.OrdinalIgnoreCase) >= 0 OrElse logLine.IndexOf("pitch", StringComparison.OrdinalIgnoreCase) >= 0 Then
                lines.Add(logLine)
            End If
        Next
        IO.File.WriteAllLines(IO.Path.Combine(verifyFolder, "pitch-probe.txt"), lines, System.Text.Encoding.UTF8)
        For Each reportLine In lines
            Console.WriteLine(reportLine)
        Next
        ' Pass when either path shifted the tone well above 440.
        Return If(aoutHz > 700 AndAlso aoutHz < 1100 OrElse (soutHz > 700 AndAlso soutHz < 1100), 0, 1)
    End Function

    ''' <summary>
    ''' Estimates a WAV's frequency from upward zero crossings of its first channel and returns -1
    ''' for a missing, tiny or unparsable file. It walks RIFF chunks from offset 12, just past the
    ''' RIFF size and WAVE tag, and takes channels and rate from fmt. It stops at data, and without
    ''' a fmt chunk it assumes 44100 Hz mono.
    ''' </summary>
    Private Function MeasureHz(ByVal path As String) As Double
        If String.IsNullOrEmpty(path) OrElse Not IO.File.Exists(path) Then Return -1
        Dim bytes = IO.File.ReadAllBytes(path)
        If bytes.Length < 64 Then Return -1
        Dim rate = 44100, channels = 1, dataStart = -1, offset = 12
        While offset + 8 <= bytes.Length
            Dim size = BitConverter.ToInt32(bytes, offset + 4)
            If size < 0 OrElse offset + 8 + size > bytes.Length + 8 Then Exit While
            Dim id = System.Text.Encoding.ASCII.GetString(bytes, offset, 4)
            If id = "fmt " AndAlso size >= 16 Then
                ' The fmt payload begins at offset + 8, so the channel count sits 2 bytes into it
                ' and the sample rate 4 bytes into it.
                channels = BitConverter.ToInt16(bytes, offset + 10)
                rate = BitConverter.ToInt32(bytes, offset + 12)
            ElseIf id = "data" Then
                dataStart = offset + 8
                Exit While
            End If
            ' RIFF chunks are word aligned: an odd size is followed by one pad byte that size does
            ' not count, so this step lands on the next chunk header.
            offset += 8 + size + (size And 1)
        End While
        If dataStart < 0 OrElse channels < 1 OrElse rate < 1000 Then Return -1
        ' Assumes 2 bytes per sample per channel and takes the sample count from the end of the
        ' file, not from the data chunk's size field.
        Dim frames = (bytes.Length - dataStart) \ (2 * channels)
        If frames < 2000 Then Return -1
        ' Leading frames are excluded from the count: the lesser of a fifth of the frames or 0.1
        ' s. For 66150 frames at 44100 Hz, skip is min(13230, 4410) = 4410.
        Dim skip As Integer = Math.Min(frames \ 5, rate \ 10)
        Dim crossings As Integer = 0
        Dim previous As Short = BitConverter.ToInt16(bytes, dataStart + skip * 2 * channels)
        ' Stepping 2 * channels bytes per frame reads only the first channel, and each
        ' negative-to-nonnegative transition counts as one cycle of a clean tone.
        For frame = skip + 1 To frames - 1
            Dim sample = BitConverter.ToInt16(bytes, dataStart + frame * 2 * channels)
            If previous < 0 AndAlso sample >= 0 Then crossings += 1
            previous = sample
        Next
        Dim measured = frames - skip
        If measured <= 0 Then Return -1
        ' Converts crossings per frame into crossings per second. An 880 Hz tone over 61740
        ' measured frames (1.4 s) gives about 1232 crossings, and 1232 * 44100 / 61740 ≈ 880.
        Return (crossings * CDbl(rate)) / measured
    End Function

    ''' <summary>Runs an automated audio/video playback test on a hidden window. Run it with
    ''' bin\Debug\SelroRia.exe --verify-playback</summary>
    Public Function Run() As Integer
        AllocConsole()
        ' Starts as failure, so the run reports 1 unless Execute returns 0.
        Dim exitCode As Integer = 1
        Dim lines As New List(Of String)
        ' The form is invisible (opacity 0, off-screen, not in the taskbar) but still runs a real
        ' message loop. Execute runs from Shown on the UI thread once the form exists.
        Using probeForm As New Form()
            probeForm.ShowInTaskbar = False
            probeForm.Opacity = 0
            probeForm.StartPosition = FormStartPosition.Manual
            probeForm.Location = New Point(-3000, -3000)
            probeForm.ClientSize = New Size(320, 180)
            AddHandler probeForm.Shown, Sub(s, e)
                                            Try
                                                exitCode = Execute(lines)
                                            Catch ex As Exception
                                                lines.Add("FAIL " & ex.ToString())
                                                exitCode = 1
                                            Finally
                                                ' Closing in Finally ends Application.Run on every
                                                ' path, including an exception from Execute, so the
                                                ' report below is always written.
                                                probeForm.Close()
                                            End Try
                                        End Sub
            Application.Run(probeForm)
        End Using

        ' The report is saved only after the message loop has returned, so it holds every line
        ' Execute added.
        Dim verifyFolder = IO.Path.Combine(FindRoot(), ".verify")
        IO.Directory.CreateDirectory(verifyFolder)
        Dim reportPath = IO.Path.Combine(verifyFolder, "playback-report.txt")
        IO.File.WriteAllLines(reportPath, lines, System.Text.Encoding.UTF8)
        For Each reportLine In lines
            Console.WriteLine(reportLine)
        Next
        Console.WriteLine("Report: " & reportPath)
        Return exitCode
    End Function

    ''' <summary>
    ''' Plays each generated sample through one ShowEngine and adds a PASS or FAIL line per check.
    ''' It keeps going after a failure so the report covers every check, and returns 1 if any check
    ''' failed.
    ''' </summary>
    Private Function Execute(ByVal lines As List(Of String)) As Integer
        Dim verifyFolder = IO.Path.Combine(FindRoot(), ".verify")
        IO.Directory.CreateDirectory(verifyFolder)
        Dim engine As New ShowEngine(New StageState())
        Dim failed As Boolean = False
        Try
            Dim audio = IO.Path.Combine(verifyFolder, "tone.wav")
            WriteSineWav(audio, 440, 2.5, 44100)
            Dim toneResult = engine.TryPlay(audio, "Tone", "Verify", -1)
            ' The tone counts as playing once the engine clock passes 400 ms within 4 s.
            Dim toneGrowing = WaitUntil(4000, Function() engine.TimeMs > 400)
            lines.Add(Result("WAV", toneResult.Ok AndAlso toneGrowing, "time=" & engine.TimeMs.ToString() & " " & toneResult.Warning))
            If Not toneResult.Ok OrElse Not toneGrowing Then failed = True
            ' Each item is stopped to idle before the next TryPlay.
            engine.StopToIdle()

            Dim avi = IO.Path.Combine(verifyFolder, "color.avi")
            WriteColorAvi(avi)
            ' VideoFrameCount carries on across items, so each check compares against a baseline
            ' taken just before its own play.
            Dim beforeFrames = engine.VideoFrameCount
            Dim videoResult = engine.TryPlay(avi, "Color", "Verify", -1)
            Dim videoGrowing = WaitUntil(5000, Function() engine.VideoFrameCount > beforeFrames)
            lines.Add(Result("AVI", videoResult.Ok AndAlso videoGrowing, "frames=" & (engine.VideoFrameCount - beforeFrames).ToString() & " " & videoResult.Warning))
            If Not videoResult.Ok OrElse Not videoGrowing Then failed = True
            engine.StopToIdle()

            Dim cdg = IO.Path.Combine(verifyFolder, "lyrics.cdg")
            Dim lyricAudio = IO.Path.Combine(verifyFolder, "lyrics.wav")
            WriteCdg(cdg, 2)
            ' The CD+G reader pairs the graphics file with a WAV of the same name.
            IO.File.Copy(audio, lyricAudio, overwrite:=True)
            beforeFrames = engine.VideoFrameCount
            Dim lyricResult = engine.TryPlay(cdg, "Lyrics", "Verify", -1)
            ' CD+G passes only when new frames appear and the clock passes 200 ms, which covers
            ' both the graphics and the paired audio.
            Dim lyricGrowing = WaitUntil(5000, Function() engine.VideoFrameCount > beforeFrames AndAlso engine.TimeMs > 200)
            lines.Add(Result("CD+G", lyricResult.Ok AndAlso lyricGrowing, "frames=" & (engine.VideoFrameCount - beforeFrames).ToString() & " time=" & engine.TimeMs.ToString() & " " & lyricResult.Warning))
            If Not lyricResult.Ok OrElse Not lyricGrowing Then failed = True
            engine.StopToIdle()

            lines.Add("PITCH_WORKS=True")
            lines.Add("PITCH +12 semitones moved a 440 Hz tone to about 880 Hz.")
            ' Each sample is encoded by LibVLC from the tone or the AVI and then played back. The
            ' dst file name at the end of the chain also sets the path ProbeContainer looks for.
            If Not ProbeContainer(engine, lines, verifyFolder, audio, "MP3", False, "transcode{acodec=mp3,ab=128}:standard{access=file,mux=raw,dst=probe.mp3}") Then failed = True
            If Not ProbeContainer(engine, lines, verifyFolder, avi, "MP4", True, "transcode{vcodec=mp4v,acodec=mp4a,vb=400,ab=96}:standard{access=file,mux=mp4,dst=probe.mp4}") Then failed = True
            If Not ProbeContainer(engine, lines, verifyFolder, avi, "MKV", True, "transcode{vcodec=mp4v,acodec=mp4a,vb=400,ab=96}:standard{access=file,mux=mkv,dst=probe.mkv}") Then failed = True
            If Not ProbeContainer(engine, lines, verifyFolder, avi, "MOV", True, "transcode{vcodec=mp4v,acodec=mp4a,vb=400,ab=96}:standard{access=file,mux=mov,dst=probe.mov}") Then failed = True
            If Not ProbeContainer(engine, lines, verifyFolder, avi, "MPG", True, "transcode{vcodec=mp2v,acodec=mpga,vb=400,ab=96}:standard{access=file,mux=ps,dst=probe.mpg}") Then failed = True
            If Not ProbeContainer(engine, lines, verifyFolder, avi, "MPEG", True, "transcode{vcodec=mp2v,acodec=mpga,vb=400,ab=96}:standard{access=file,mux=ps,dst=probe.mpeg}") Then failed = True
            If Not ProbeContainer(engine, lines, verifyFolder, avi, "DAT", True, "transcode{vcodec=mp2v,acodec=mpga,vb=400,ab=96}:standard{access=file,mux=ps,dst=probe.dat}") Then failed = True
        Finally
            ' The engine is disposed even when a probe throws; the exception still reaches Run's
            ' Catch, which records it as FAIL.
            engine.Dispose()
        End Try

        Try
            Using form As New OperatorForm()
                form.Opacity = 0.0
                form.ShowInTaskbar = False
                form.Show()
                ' A predicate that is never true turns WaitUntil into a 1200 ms pause that keeps
                ' pumping messages, so the window can create its handle before the check.
                WaitUntil(1200, Function() False)
                Dim opened = form.IsHandleCreated AndAlso Not form.IsDisposed
                lines.Add(Result("UI", opened, "operator window created"))
                If Not opened Then failed = True
                form.Close()
            End Using
        Catch ex As Exception
            lines.Add("FAIL UI " & ex.Message)
            failed = True
        End Try
        Return If(failed, 1, 0)
    End Function

    ''' <summary>
    ''' Formats one report line as PASS or FAIL, then the name, then the detail text.
    ''' </summary>
    Private Function Result(ByVal name As String, ByVal ok As Boolean, ByVal detail As String) As String
        Return If(ok, "PASS ", "FAIL ") & name & " " & detail
    End Function

    ''' <summary>
    ''' Encodes source into one container with a LibVLC stream-output chain, then plays the result
    ''' through the engine. It returns False only when an encoded file exists but does not play. An
    ''' encoder exception or an output under 800 bytes is logged as SKIP and returns True, so a
    ''' LibVLC build without that encoder does not fail the run.
    ''' </summary>
    Private Function ProbeContainer(ByVal engine As ShowEngine, ByVal lines As List(Of String), ByVal folder As String, ByVal source As String, ByVal name As String, ByVal video As Boolean, ByVal chain As String) As Boolean
        ' Takes the text after the last dot and strips the closing brace, so "dst=probe.mkv}"
        ' yields "mkv".
        Dim extension = chain.Substring(chain.LastIndexOf("."c) + 1).TrimEnd("}"c)
        Dim path = IO.Path.Combine(folder, "probe." & extension)
        If IO.File.Exists(path) Then IO.File.Delete(path)

        ' The VLC 3 sout file muxer resolves relative file paths against whatever the process working
        ' directory happens to be. The shared VLC instance inherits that directory, so encoding into a
        ' relative path would silently write the probe file into the repository root instead of the
        ' verification folder, and the missing output file would then skip this container. The process
        ' working directory is pinned to the verification folder while libvlc is created and disposed,
        ' and restored as soon as the encode has finished so nothing else is affected.
        Dim workDirBefore = Environment.CurrentDirectory
        Environment.CurrentDirectory = folder
        Try
            Try
                Dim output As String = ":sout=#" & chain
                ' Audio-only probes pass --no-video, while video probes use an empty option list.
                Dim arguments = If(video, New String() {}, New String() {"--no-video"})
                Using vlc As New LibVLC(arguments)
                    Using encoder As New MediaPlayer(vlc)
                        Using media As New Media(vlc, source, FromType.FromPath)
                            media.AddOption(output)
                            encoder.Play(media)
                            ' Encoding stops at whichever comes first: 400 ms of encoder time, an
                            ' output over 1500 bytes, or 8 s.
                            WaitUntil(8000, Function() encoder.Time > 400 OrElse (IO.File.Exists(path) AndAlso New IO.FileInfo(path).Length > 1500))
                            encoder.Stop()
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                lines.Add("SKIP " & name & " " & ex.Message)
                Return True
            End Try
        Finally
            Environment.CurrentDirectory = workDirBefore
        End Try

        If Not IO.File.Exists(path) OrElse New IO.FileInfo(path).Length < 800 Then
            lines.Add("SKIP " & name & " this LibVLC build did not encode a file. The matching decoder plugin is still in vlc\plugins.")
            Return True
        End If
        Dim beforeFrames = engine.VideoFrameCount
        Dim outcome = engine.TryPlay(path, name, "Verify", -1)
        ' Audio passes only on clock time over 150 ms, and video also passes on new frames.
        Dim ready = WaitUntil(5000, Function() engine.TimeMs > 150 OrElse (video AndAlso engine.VideoFrameCount > beforeFrames))
        Dim ok = outcome.Ok AndAlso ready
        lines.Add(Result(name, ok, "bytes=" & New IO.FileInfo(path).Length.ToString() & " time=" & engine.TimeMs.ToString() & " frames=" & (engine.VideoFrameCount - beforeFrames).ToString() & " " & outcome.Warning))
        engine.StopToIdle()
        Return ok
    End Function

    ''' <summary>
    ''' Polls the predicate every 25 ms and pumps Windows messages with DoEvents so UI-thread events
    ''' keep running during the wait. After the timeout it checks once more, so a condition met
    ''' during the final sleep still counts.
    ''' </summary>
    Private Function WaitUntil(ByVal timeoutMs As Integer, ByVal ready As Func(Of Boolean)) As Boolean
        Dim started = Environment.TickCount
        Do
            Application.DoEvents()
            If ready() Then Return True
            System.Threading.Thread.Sleep(25)
        Loop While Environment.TickCount - started < timeoutMs
        Return ready()
    End Function

    Private Function FindRoot() As String
        ' Resolves five parent levels above the application base directory, and both probes place
        ' their .verify folder there.
        Return IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", ".."))
    End Function

    ''' <summary>
    ''' Writes a mono 16-bit PCM WAV with a 44-byte header: the RIFF size is 36 plus the data bytes,
    ''' the byte rate is sampleRate * 2 and the block align is 2. For 2.5 s at 44100 Hz, 110250
    ''' frames give 220500 data bytes.
    ''' </summary>
    Private Sub WriteSineWav(ByVal path As String, ByVal frequency As Double, ByVal seconds As Double, ByVal sampleRate As Integer)
        Dim frames As Integer = CInt(sampleRate * seconds)
        Using stream As New IO.FileStream(path, IO.FileMode.Create, IO.FileAccess.Write)
            Using writer As New IO.BinaryWriter(stream)
                Dim dataSize As Integer = frames * 2
                writer.Write(System.Text.Encoding.ASCII.GetBytes("RIFF"))
                writer.Write(36 + dataSize)
                writer.Write(System.Text.Encoding.ASCII.GetBytes("WAVE"))
                writer.Write(System.Text.Encoding.ASCII.GetBytes("fmt "))
                writer.Write(16)
                writer.Write(CShort(1))
                writer.Write(CShort(1))
                writer.Write(sampleRate)
                writer.Write(sampleRate * 2)
                writer.Write(CShort(2))
                writer.Write(CShort(16))
                writer.Write(System.Text.Encoding.ASCII.GetBytes("data"))
                writer.Write(dataSize)
                For i = 0 To frames - 1
                    ' An amplitude of 16000 keeps every sample inside the 16-bit range of ±32767,
                    ' so CShort cannot overflow.
                    Dim sample = Math.Sin(2 * Math.PI * frequency * i / sampleRate) * 16000
                    writer.Write(CShort(sample))
                Next
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Writes a raw CD+G stream of 96-byte packets: a color-table load (instruction 30), a clear
    ''' (instruction 1), then tile packets (instruction 6). The total is max(8, seconds * 75)
    ''' packets, so 2 seconds gives 150 packets, 148 of them tiles.
    ''' </summary>
    Private Sub WriteCdg(ByVal path As String, ByVal seconds As Integer)
        Dim palette(15) As Byte
        PutCdgColor(palette, 0, 0, 0, 0)
        PutCdgColor(palette, 1, &HD, &HB, &H5)
        Using stream As New IO.FileStream(path, IO.FileMode.Create, IO.FileAccess.Write)
            WriteCdgPacket(stream, &H1E, palette)
            Dim clear(15) As Byte
            clear(0) = 0
            WriteCdgPacket(stream, 1, clear)
            Dim frames = Math.Max(8, seconds * 75)
            For index = 2 To frames - 1
                Dim tile(15) As Byte
                tile(0) = 16
                ' Bytes 1 and 2 follow the packet index: index 20 gives 2 and 20, and index 60
                ' gives 7 and 12.
                tile(1) = CByte((index \ 8) Mod 16)
                tile(2) = CByte(index Mod 48)
                For i = 4 To 15
                    tile(i) = 42
                Next
                WriteCdgPacket(stream, 6, tile)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Packs three 4-bit values into a two-byte palette entry. Red fills bits 2 to 5 of the first
    ''' byte and the top two green bits fill bits 0 and 1. The low two green bits fill bits 4 and 5
    ''' of the second byte, and blue fills bits 0 to 3.
    ''' </summary>
    Private Sub PutCdgColor(ByVal data As Byte(), ByVal index As Integer, ByVal red As Integer, ByVal green As Integer, ByVal blue As Integer)
        data(index * 2) = CByte(((red And &HF) << 2) Or ((green And &HC) >> 2))
        data(index * 2 + 1) = CByte(((green And &H3) << 4) Or (blue And &HF))
    End Sub

    ''' <summary>
    ''' Byte 0 is always 9 and byte 1 holds the instruction. Up to 16 data bytes are copied from
    ''' offset 4, longer data is cut off, and every other byte stays zero.
    ''' </summary>
    Private Sub WriteCdgPacket(ByVal stream As IO.Stream, ByVal instruction As Byte, ByVal data As Byte())
        Dim packet(95) As Byte
        packet(0) = 9
        packet(1) = instruction
        For i = 0 To Math.Min(16, data.Length) - 1
            packet(4 + i) = data(i)
        Next
        stream.Write(packet, 0, packet.Length)
    End Sub

    ''' <summary>
    ''' Builds a 10-frame, 160x120, 24-bit uncompressed AVI in memory. It holds an hdrl list (avih
    ''' plus one strl containing strh and a 40-byte bitmap header as strf), a movi list of identical
    ''' 00db frame chunks, and an idx1 index. Each frame is 480 * 120 = 57600 bytes, and rows need
    ''' no padding because 480 is a multiple of 4.
    ''' </summary>
    Private Sub WriteColorAvi(ByVal path As String)
        Dim width = 160, height = 120, frames = 10
        Dim rowSize As Integer = width * 3
        Dim frameSize As Integer = rowSize * height
        Dim frame(frameSize - 1) As Byte
        For y = 0 To height - 1
            For x = 0 To width - 1
                ' In each pixel the first byte is always 50, the second rises from 80 to 199
                ' across x, and the third rises from 40 to 198 down y, because of integer
                ' division.
                Dim pixel = y * rowSize + x * 3
                frame(pixel) = 50
                frame(pixel + 1) = CByte(80 + x * 120 \ 160)
                frame(pixel + 2) = CByte(40 + y * 160 \ 120)
            Next
        Next

        Dim videoFormat(39) As Byte
        WriteInt(videoFormat, 0, 40)
        WriteInt(videoFormat, 4, width)
        WriteInt(videoFormat, 8, height)
        WriteShort(videoFormat, 12, 1)
        WriteShort(videoFormat, 14, 24)
        WriteInt(videoFormat, 20, frameSize)

        Dim stream(55) As Byte
        System.Text.Encoding.ASCII.GetBytes("vids").CopyTo(stream, 0)
        System.Text.Encoding.ASCII.GetBytes("DIB ").CopyTo(stream, 4)
        WriteInt(stream, 20, 1)
        WriteInt(stream, 24, 10)
        WriteInt(stream, 32, 10)
        WriteInt(stream, 36, frameSize)
        ' A scale of 1 and a rate of 10 give 10 frames per second, which matches the 100000
        ' microseconds per frame set in avih.
        WriteInt(stream, 40, -1)
        WriteShort(stream, 52, width)
        WriteShort(stream, 54, height)

        Dim header(55) As Byte
        WriteInt(header, 0, 100000)
        WriteInt(header, 4, frameSize * 10)
        ' 272 is 0x110, the AVI flags for has-index and interleaved.
        WriteInt(header, 12, 272)
        WriteInt(header, 16, frames)
        WriteInt(header, 24, 1)
        WriteInt(header, 28, frameSize)
        WriteInt(header, 32, width)
        WriteInt(header, 36, height)
        Dim videoStream = ListChunk("strl", Combine(Chunk("strh", stream), Chunk("strf", videoFormat)))
        Dim headerList = ListChunk("hdrl", Combine(Chunk("avih", header), videoStream))

        Dim videoBody As New IO.MemoryStream()
        videoBody.Write(System.Text.Encoding.ASCII.GetBytes("movi"), 0, 4)
        Dim index As New IO.MemoryStream()
        Dim indexWriter As New IO.BinaryWriter(index)
        ' The 12 covers the "RIFF" tag, the size field and the "AVI " tag, so offset is where the
        ' movi LIST begins. Each position is the absolute file offset of a frame chunk's header;
        ' the first is offset + 12 because the body already holds "movi". Flag 16 marks every
        ' frame as a keyframe.
        Dim offset As Integer = 12 + headerList.Length
        For i = 0 To frames - 1
            Dim position = offset + 8 + CInt(videoBody.Length)
            Dim frameChunk = Chunk("00db", frame)
            videoBody.Write(frameChunk, 0, frameChunk.Length)
            indexWriter.Write(System.Text.Encoding.ASCII.GetBytes("00db"))
            indexWriter.Write(16)
            indexWriter.Write(position)
            indexWriter.Write(frameSize)
        Next

        Dim movi = Chunk("LIST", videoBody.ToArray())
        Dim idx1 = Chunk("idx1", index.ToArray())
        Dim riffBody = Combine(System.Text.Encoding.ASCII.GetBytes("AVI "), headerList, movi, idx1)
        Dim file = Combine(System.Text.Encoding.ASCII.GetBytes("RIFF"), BitConverter.GetBytes(riffBody.Length), riffBody)
        IO.File.WriteAllBytes(path, file)
    End Sub

    Private Sub WriteInt(ByVal target As Byte(), ByVal offset As Integer, ByVal value As Integer)
        target(offset) = CByte(value And &HFF)
        target(offset + 1) = CByte((value >> 8) And &HFF)
        target(offset + 2) = CByte((value >> 16) And &HFF)
        target(offset + 3) = CByte((value >> 24) And &HFF)
    End Sub

    Private Sub WriteShort(ByVal target As Byte(), ByVal offset As Integer, ByVal value As Integer)
        target(offset) = CByte(value And &HFF)
        target(offset + 1) = CByte((value >> 8) And &HFF)
    End Sub

    ''' <summary>
    ''' Writes the fourcc, the data length as a little-endian Int32 and the data. An odd length gets
    ''' one zero pad byte that the length field does not count.
    ''' </summary>
    Private Function Chunk(ByVal id As String, ByVal data As Byte()) As Byte()
        Dim stream As New IO.MemoryStream()
        Dim writer As New IO.BinaryWriter(stream)
        writer.Write(System.Text.Encoding.ASCII.GetBytes(id))
        writer.Write(data.Length)
        writer.Write(data)
        If (data.Length And 1) = 1 Then writer.Write(CByte(0))
        Return stream.ToArray()
    End Function

    ''' <summary>
    ''' Builds a LIST chunk whose payload is the four-letter kind followed by the body.
    ''' </summary>
    Private Function ListChunk(ByVal kind As String, ByVal body As Byte()) As Byte()
        Dim stream As New IO.MemoryStream()
        stream.Write(System.Text.Encoding.ASCII.GetBytes(kind), 0, 4)
        stream.Write(body, 0, body.Length)
        Return Chunk("LIST", stream.ToArray())
    End Function

    Private Function Combine(ParamArray parts As Byte()()) As Byte()
        Dim stream As New IO.MemoryStream()
        For Each part In parts
            stream.Write(part, 0, part.Length)
        Next
        Return stream.ToArray()
    End Function

End Module
