Imports System.Globalization
Imports System.IO
Imports System.Text

''' <summary>
''' File classification and metadata reading for the library. All of the per-file decisions —
''' "is this playable?", "which file pairs with which?", "who is the artist?" — live here so
''' the catalog, the player and the scanner all agree.
''' </summary>
Module MediaFiles

    ''' <summary>Every extension the library catalogues.</summary>
    Public ReadOnly SupportedExtensions As HashSet(Of String) =
        New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) _
            From {".mp3", ".wav", ".mp4", ".mpg", ".mpeg", ".dat", ".mkv", ".mov", ".avi", ".cdg"}

    ''' <summary>Audio slaves a .cdg graphics file is searched for, in priority order.</summary>
    Private ReadOnly AudioPairExtensions As String() _
        = New String() {".mp3", ".wav", ".m4a", ".aac", ".ogg", ".flac", ".wma", ".mp2"}

    ''' <summary>True if the file is something this player can play.</summary>
    Public Function IsSupported(path As String) As Boolean
        If String.IsNullOrWhiteSpace(path) Then Return False
        ' The set ignores case, so ".MP3" matches as well as ".mp3".
        Return SupportedExtensions.Contains(IO.Path.GetExtension(path))
    End Function

    ''' <summary>An upper-case display name for a file's format, derived from its extension.</summary>
    Public Function FormatName(path As String) As String
        Select Case IO.Path.GetExtension(path).ToLowerInvariant()
            Case ".cdg" : Return "CD+G"
            Case ".mp3" : Return "MP3"
            Case ".wav" : Return "WAV"
            Case ".mp4" : Return "MP4"
            Case ".mpg", ".mpeg" : Return "MPEG"
            Case ".dat" : Return "DAT"
            Case ".mkv" : Return "MKV"
            Case ".mov" : Return "MOV"
            Case ".avi" : Return "AVI"
            ' Unlisted extensions fall back to the bare extension upper-cased, e.g. ".flac"
            ' gives "FLAC".
            Case Else : Return IO.Path.GetExtension(path).TrimStart("."c).ToUpperInvariant()
        End Select
    End Function

    ''' <summary>True if the file is an audio slave that can carry CDG graphics (mp3/wav).</summary>
    Public Function IsIndexableAudio(path As String) As Boolean
        Dim ext As String = IO.Path.GetExtension(path)
        ' Only these two are skipped by the scanner when a .cdg with the same base name sits
        ' beside them.
        Return ext.Equals(".mp3", StringComparison.OrdinalIgnoreCase) OrElse
               ext.Equals(".wav", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>Normalized absolute path — the catalog's identity for a file.</summary>
    Public Function NormalizeFile(path As String) As String
        ' Callers compare these paths ignoring case, since differently cased paths are not
        ' made equal here.
        Return IO.Path.GetFullPath(path)
    End Function

    ''' <summary>Normalized absolute path of a folder, without a trailing separator.</summary>
    Public Function NormalizeFolder(path As String) As String
        ' Trimming makes "C:\Songs" and "C:\Songs\" produce the same prefix.
        Return IO.Path.GetFullPath(path).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
    End Function

    ''' <summary>True if a file lives directly or indirectly inside the given folder.</summary>
    Public Function IsUnderFolder(filePath As String, folder As String) As Boolean
        ' The appended separator stops "C:\Songs" from matching "C:\Songs2\a.mp3".
        Dim prefix As String = NormalizeFolder(folder) & Path.DirectorySeparatorChar
        Dim full As String = Path.GetFullPath(filePath)
        Return full.StartsWith(prefix, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Finds the audio slave for a .cdg — the same folder, same base name, any audio
    ''' extension (priority-ordered). Returns Nothing if there is no partner, meaning the
    ''' .cdg is catalogued as a standalone file.
    ''' </summary>
    Public Function FindPairedAudio(cdgPath As String) As String
        Dim folder As String = Path.GetDirectoryName(cdgPath)
        Dim baseName As String = Path.GetFileNameWithoutExtension(cdgPath)
        ' GetDirectoryName gives Nothing for a root path, where no partner is searched for.
        If folder Is Nothing Then Return Nothing
        ' First match wins, so an .mp3 beats a .wav with the same base name.
        For Each ext As String In AudioPairExtensions
            Dim candidate As String = Path.Combine(folder, baseName & ext)
            If File.Exists(candidate) Then Return candidate
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds the graphics partner of an audio file — the same folder, same base name, the
    ''' matching .cdg. Returns Nothing when the file carries no karaoke graphics.
    ''' </summary>
    Public Function FindPairedCdg(mediaPath As String) As String
        ' ChangeExtension swaps only the last extension, e.g. "a.b.mp3" gives "a.b.cdg".
        Dim candidate As String = Path.ChangeExtension(mediaPath, ".cdg")
        Return If(File.Exists(candidate), candidate, Nothing)
    End Function

    ''' <summary>
    ''' CD+G carries 75 sectors of 96 bytes for every second of audio, so the disc duration
    ''' follows directly from the file size.
    ''' </summary>
    Public Function CdgDurationMs(path As String) As Integer
        Dim length As Long = New FileInfo(path).Length
        If length <= 0 Then Return 0
        Dim sectors As Long = length \ 96&          ' 96 bytes per sector
        ' Multiplying before dividing keeps sub-second precision, e.g. 7,200,000 bytes is
        ' 75,000 sectors, which is 1,000,000 ms.
        Dim ms As Long = sectors * 1000& \ 75&      ' 75 sectors per second
        ' A value too large for Integer reports 0 rather than overflowing CInt.
        If ms <= 0 OrElse ms > Integer.MaxValue Then Return 0
        Return CInt(ms)
    End Function

    ''' <summary>True when the text is a bare catalog/track number such as "0001".</summary>
    Public Function IsCatalogNumber(value As String) As Boolean
        If String.IsNullOrWhiteSpace(value) Then Return False
        Dim s As String = value.Trim()
        For Each c As Char In s
            ' Any other character, including an inner space or a sign, disqualifies the text;
            ' only ASCII digits pass.
            If c < "0"c OrElse c > "9"c Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Splits a file name into an (artist, title) fallback for files with no useful tags.
    ''' Names are usually written "artist - title", de-prefixed by catalog numbers.
    ''' </summary>
    Public Function NamesFromFile(path As String) As Tuple(Of String, String)
        Dim fileName As String = IO.Path.GetFileNameWithoutExtension(path)
        ' Only spaced hyphens split, so "AC-DC" stays one segment.
        Dim parts As String() = fileName.Split(New String() {" - "}, StringSplitOptions.None)

        ' Leading catalog numbers are part of the disc's numbering, not the song.
        Dim segments As New List(Of String)()
        For Each p As String In parts
            Dim s As String = p.Trim()
            ' Empty pieces from doubled separators are dropped before numbers are skipped.
            If s.Length > 0 Then segments.Add(s)
        Next
        Dim firstName As Integer = 0
        ' e.g. "0034 - 12 - Queen - Bohemian Rhapsody" skips two numbers and gives the artist
        ' "Queen".
        While firstName < segments.Count AndAlso IsCatalogNumber(segments(firstName))
            firstName += 1
        End While

        If firstName >= segments.Count Then
            ' Nothing but numbers — there is no real name to go on.
            Return Tuple.Create("Unknown artist", fileName.Trim())
        End If
        If firstName = segments.Count - 1 Then
            ' A single name: title in, artist unknown.
            Return Tuple.Create("Unknown artist", segments(firstName))
        End If

        Dim artist As String = segments(firstName)
        ' Everything after the artist is rejoined as the title, so "A - B - C" gives artist
        ' "A" and title "B - C".
        Dim title As String = String.Join(" - ", segments.GetRange(firstName + 1, segments.Count - firstName - 1).ToArray())
        Return Tuple.Create(artist, title)
    End Function

    ''' <summary>
    ''' Fills in the tag-derived and filename-derived parts of a song: format, file stamp,
    ''' title, artist and duration. Play state is deliberately left untouched so re-scans and
    ''' edits never lose data.
    ''' </summary>
    Public Function ReadSong(path As String) As Song
        Dim fullPath As String = NormalizeFile(path)
        Dim record As New Song() With {
            .FilePath = fullPath,
            .Format = FormatName(fullPath),
            .FileMtimeUtc = File.GetLastWriteTimeUtc(fullPath).ToString("o", CultureInfo.InvariantCulture)
        }

        ' Tags: only the audio slave carries them, and CDG files have none at all.
        Dim tagTitle As String = Nothing, tagArtist As String = Nothing
        Dim durationMs As Integer? = Nothing
        Dim tagFile As String = fullPath
        ' A .cdg's duration comes from its size unless its audio partner's tags give a
        ' positive one below.
        If fullPath.EndsWith(".cdg", StringComparison.OrdinalIgnoreCase) Then
            Dim audio As String = FindPairedAudio(fullPath)
            If audio IsNot Nothing Then tagFile = audio
            durationMs = CdgDurationMs(fullPath)
        End If

        ' A .cdg reaches here unchanged only when it has no audio partner, and then no tags
        ' are read.
        If Not tagFile.EndsWith(".cdg", StringComparison.OrdinalIgnoreCase) Then
            Try
                Using tf As TagLib.File = TagLib.File.Create(tagFile)
                    If tf.Tag IsNot Nothing Then
                        tagTitle = tf.Tag.Title
                        If tf.Tag.Performers IsNot Nothing AndAlso tf.Tag.Performers.Length > 0 Then
                            tagArtist = tf.Tag.Performers(0)
                        End If
                    End If
                    If tf.Properties IsNot Nothing Then
                        Dim ms As Long = CLng(tf.Properties.Duration.TotalMilliseconds)
                        ' Zero or out-of-range durations keep the earlier value, such as the
                        ' CD+G size estimate.
                        If ms > 0 AndAlso ms < Integer.MaxValue Then durationMs = CInt(ms)
                    End If
                End Using
            Catch
                ' Unreadable or non-taggable file — the filename is the best we can do.
            End Try
        End If

        ' Tags come first and the filename split fills in what they lack. An artist that
        ' looks like a catalog number (some rippers leave "0034" in the tag) gives way to
        ' the filename's split when that yields a real name.
        Dim fromName As Tuple(Of String, String) = NamesFromFile(fullPath)
        record.Title = If(String.IsNullOrWhiteSpace(tagTitle), fromName.Item2, tagTitle.Trim())
        record.Artist = If(String.IsNullOrWhiteSpace(tagArtist), fromName.Item1, tagArtist.Trim())
        ' Title and artist are both taken from the filename so the two stay a matching pair.
        If IsCatalogNumber(record.Artist) Then
            If Not IsCatalogNumber(fromName.Item1) Then
                record.Artist = fromName.Item1
                record.Title = fromName.Item2
            Else
                record.Artist = "Unknown artist"
            End If
        End If
        If String.IsNullOrWhiteSpace(record.Title) Then record.Title = IO.Path.GetFileNameWithoutExtension(fullPath)
        If String.IsNullOrWhiteSpace(record.Artist) OrElse IsCatalogNumber(record.Artist) Then
            record.Artist = "Unknown artist"
        End If
        record.DurationMs = durationMs

        Return record
    End Function

    ''' <summary>
    ''' Turns a song's metadata into a safe file-name segment: Windows forbids the reserved
    ''' path characters, which become dashes so titles stay readable ("Greatest Hits - Vol. 1").
    ''' </summary>
    Public Function CleanFileName(value As String) As String
        If value Is Nothing Then Return ""
        Dim forbidden As Char() = Path.GetInvalidFileNameChars()
        Dim sanitized As New StringBuilder()
        For Each c As Char In value.Trim()
            Dim isForbidden As Boolean = False
            For Each bad As Char In forbidden
                If c = bad Then isForbidden = True : Exit For
            Next
            ' The double quote is replaced explicitly, in addition to the platform's invalid
            ' characters.
            If isForbidden OrElse c = """"c Then sanitized.Append("-"c) Else sanitized.Append(c)
        Next
        Dim cleaned As String = sanitized.ToString()
        While cleaned.Contains("--")
            ' Collapses runs left by adjacent replacements, e.g. "Who?/What" becomes
            ' "Who--What", then "Who-What".
            cleaned = cleaned.Replace("--", "-")
        End While
        ' Windows mishandles names ending in a dot or space, so those are stripped along with
        ' stray dashes; null or all-invalid input can yield an empty string.
        Return cleaned.Trim(" "c, "."c, "-"c)
    End Function

    ''' <summary>
    ''' The disc-level operation a playback intent resolves to: one master renderer (video,
    ''' graphics and audio) plus, for CD+G, an audio slave beside it.
    ''' </summary>
    Public Class PlaybackPlan
        Public Property MasterPath() As String
        Public Property AudioSlave() As String
        Public Property IsCdg() As Boolean
    End Class

    ''' <summary>
    ''' Decides what a playback intent means. "Play the .cdg" resolves to a master/slave
    ''' plan; "play the .mp3/.wav" resolves to the audio with its paired graphics playing
    ''' alongside when the disc arrived as an unzipped pair; everything else is a plain
    ''' single file.
    ''' </summary>
    Public Function ResolvePlayback(path As String) As PlaybackPlan
        Dim fullPath As String = NormalizeFile(path)
        Dim ext As String = IO.Path.GetExtension(fullPath)
        If ext.Equals(".cdg", StringComparison.OrdinalIgnoreCase) Then
            ' AudioSlave may be Nothing, leaving a graphics-only plan.
            Return New PlaybackPlan() With {
                .MasterPath = fullPath, .AudioSlave = FindPairedAudio(fullPath), .IsCdg = True}
        End If
        If IsIndexableAudio(fullPath) Then
            Dim cdg As String = FindPairedCdg(fullPath)
            If cdg IsNot Nothing Then
                ' The .cdg becomes the master even though the audio file was the one asked
                ' for.
                Return New PlaybackPlan() With {
                    .MasterPath = cdg, .AudioSlave = fullPath, .IsCdg = True}
            End If
        End If
        Return New PlaybackPlan() With {.MasterPath = fullPath, .AudioSlave = Nothing, .IsCdg = False}
    End Function

    ''' <summary>
    ''' Adds libvlc's scaletempo_pitch audio filter to a media so it plays shifted by the
    ''' given number of semitones. Does nothing when disabled or when the shift is zero.
    ''' </summary>
    Public Sub ApplyPitch(media As LibVLCSharp.Shared.Media, semitones As Integer, enabled As Boolean)
        ' Nothing is added for a zero shift, so unshifted media keep libvlc's default audio
        ' chain.
        If Not enabled OrElse semitones = 0 Then Return
        media.AddOption(":audio-filter=scaletempo_pitch")
        ' Invariant culture keeps the number plain, e.g. "-2" for two semitones down.
        media.AddOption(":pitch-shift=" & semitones.ToString(CultureInfo.InvariantCulture))
    End Sub

    ''' <summary>True when libscaletempo_pitch is present in the libvlc install.</summary>
    Public Function PitchPluginInstalled() As Boolean
        Dim plugin As String = IO.Path.Combine(AppPaths.LibVlcDirectory(),
            "plugins", "audio_filter", "libscaletempo_pitch_plugin.dll")
        Return File.Exists(plugin)
    End Function

End Module
