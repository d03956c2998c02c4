Imports System.IO
Imports System.Threading

''' <summary>
''' Walks the library folders on disk and brings the song table back in sync with what is
''' there. Safe to re-run at any time — files whose modified time is unchanged are kept
''' as-is, so only new or changed files get their tags re-read.
''' </summary>
Public Class LibraryScanner

    Private ReadOnly _db As LibraryDatabase

    Public Sub New(db As LibraryDatabase)
        _db = db
    End Sub

    ''' <summary>Scans every folder, reporting progress and honouring cancellation.</summary>
    Public Function Scan(folders As IList(Of String), progress As Action(Of ScanProgress),
                         cancel As CancellationToken) As ScanResult
        Dim result As New ScanResult()

        ' Load what is already indexed so unchanged files can be skipped.
        Dim existing As Dictionary(Of String, Song) =
            New Dictionary(Of String, Song)(StringComparer.OrdinalIgnoreCase)
        ' Keys ignore case, so paths differing only in case share one entry and a later
        ' duplicate overwrites the earlier.
        For Each s As Song In _db.LoadSongs()
            existing(s.FilePath) = s
        Next

        For Each folder As String In folders
            If cancel.IsCancellationRequested Then
                result.Canceled = True
                Return result
            End If
            ' A missing folder is skipped before the prune step, so its songs stay in the
            ' catalog until it is present again.
            If Not Directory.Exists(folder) Then Continue For

            ' 1. Enumerate — gather the playable files under this folder.
            Dim files As New List(Of String)()
            ' Folders that could not be listed; their songs are kept, not pruned.
            Dim unreadable As New List(Of String)()
            Report(progress, "Listing files", 0, 0, folder)
            CollectFiles(folder, files, unreadable, cancel)
            ' Canceled while listing: the list is incomplete, so nothing is read or pruned.
            If cancel.IsCancellationRequested Then
                result.Canceled = True
                Return result
            End If

            Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim total As Integer = files.Count
            Dim done As Integer = 0

            ' 2. Read tags, only for new or changed files.
            For Each filePath As String In files
                If cancel.IsCancellationRequested Then
                    result.Canceled = True
                    Return result
                End If
                done += 1
                ' Reports every 15th file and always the last, e.g. 40 files report at 15, 30
                ' and 40.
                If done Mod 15 = 0 OrElse done = total Then
                    Report(progress, "Reading tags", done, total, Path.GetFileName(filePath))
                End If

                ' An mp3/wav with CDG graphics beside it is indexed through its .cdg,
                ' never on its own.
                If MediaFiles.IsIndexableAudio(filePath) AndAlso MediaFiles.FindPairedCdg(filePath) IsNot Nothing Then
                    ' The skipped file is never added to seen, so an older standalone entry
                    ' for it is pruned below.
                    Continue For
                End If

                Dim fullPath As String = MediaFiles.NormalizeFile(filePath)
                ' Recorded before the unchanged check so that kept files also survive the
                ' prune step.
                seen.Add(fullPath)

                Dim prev As Song = Nothing
                ' Compared as text against the stored stamp, so any difference, even an
                ' earlier time, triggers a re-read.
                Dim mtime As String = File.GetLastWriteTimeUtc(fullPath).ToString("o")
                If existing.TryGetValue(fullPath, prev) AndAlso
                   String.Equals(prev.FileMtimeUtc, mtime, StringComparison.Ordinal) Then
                    ' Unchanged — keep what we have, including any edits and the play count.
                    result.Kept += 1
                    Continue For
                End If

                Dim freshSong As Song = MediaFiles.ReadSong(fullPath)
                _db.UpsertSong(freshSong)
                result.Updated += 1
            Next

            ' 3. Prune — forget files that lived under this folder but are gone now.
            Dim stale As New List(Of String)()
            ' Stale keys are gathered first because the dictionary cannot be changed while it
            ' is enumerated.
            For Each entry As KeyValuePair(Of String, Song) In existing
                If MediaFiles.IsUnderFolder(entry.Key, folder) AndAlso Not seen.Contains(entry.Key) AndAlso
                   Not unreadable.Exists(Function(u) MediaFiles.IsUnderFolder(entry.Key, u)) Then
                    stale.Add(entry.Key)
                End If
            Next
            For Each path As String In stale
                _db.DeleteSongByPath(path)
                ' Dropping the path here stops a later overlapping folder from deleting or
                ' counting it a second time.
                existing.Remove(path)
                result.Removed += 1
            Next
        Next

        Return result
    End Function

    ''' <summary>
    ''' Recursively collects supported files, skipping hidden and system files and hidden or
    ''' reparse-point (symlink/junction) folders so a scan can never wander outside the library.
    ''' A folder that cannot be listed is added to unreadable.
    ''' </summary>
    Private Shared Sub CollectFiles(folder As String, files As List(Of String),
                                    unreadable As List(Of String), cancel As CancellationToken)
        Dim entries As String()
        Try
            ' Only this folder's own files; subfolders are walked below so each one can be
            ' filtered first.
            entries = Directory.GetFiles(folder)
        Catch
            unreadable.Add(folder)
            Return ' unreadable folder — skip it, keep scanning the rest
        End Try

        For Each filePath As String In entries
            If cancel.IsCancellationRequested Then Return
            Dim attrs As FileAttributes
            Try
                attrs = File.GetAttributes(filePath)
                If (attrs And FileAttributes.Hidden) <> 0 Then Continue For
                If (attrs And FileAttributes.System) <> 0 Then Continue For
            Catch
                ' A file whose attributes cannot be read is left out of the scan.
                Continue For
            End Try
            If MediaFiles.IsSupported(filePath) Then files.Add(filePath)
        Next

        Dim subfolders As String()
        Try
            subfolders = Directory.GetDirectories(folder)
        Catch
            unreadable.Add(folder)
            Return ' nothing below this folder is reachable — files already collected stand
        End Try

        For Each subfolder As String In subfolders
            If cancel.IsCancellationRequested Then Return
            Try
                ' Never follow directory junctions / symlinks out of the library.
                Dim attrs As FileAttributes = File.GetAttributes(subfolder)
                If (attrs And FileAttributes.ReparsePoint) <> 0 Then Continue For
                If (attrs And FileAttributes.Hidden) <> 0 Then Continue For
            Catch
                Continue For
            End Try
            CollectFiles(subfolder, files, unreadable, cancel)
        Next
    End Sub

    Private Shared Sub Report(progress As Action(Of ScanProgress), phase As String,
                              current As Integer, total As Integer, detail As String)
        ' A null callback means the caller wants no progress reports.
        If progress Is Nothing Then Return
        progress(New ScanProgress() With {.Phase = phase, .Current = current,
                                          .Total = total, .Detail = detail})
    End Sub

End Class
