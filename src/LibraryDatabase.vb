' Keeps the program's song catalogue, library folders, request queue, play history and key/value
' settings in one SQLite file. The constructor creates the folder and all five tables, then adds
' the play_count column when it is missing, so the schema is complete before any other method
' runs. Each public database method takes the instance's _gate lock, opens its own unpooled
' connection through Open, runs its statements and closes that connection before it returns, so no
' connection outlives a call. Folder removal, artist repair and catalogue restore each put their
' writes in one transaction, so their changes commit together or roll back together.
Imports System.IO
Imports Microsoft.Data.Sqlite

''' <summary>
''' One SQLite file holds the song catalogue, library folders, the request
''' queue, history and settings. WAL mode lets readers and the writer work
''' side by side, and a lock lets only one call use the database at a time.
''' </summary>
Public Class LibraryDatabase
    Implements IDisposable

    ''' <summary>
    ''' Used to build every connection string and to reject a backup or restore that points at the
    ''' live file; stored exactly as passed to the constructor.
    ''' </summary>
    Private ReadOnly databasePath As String
    ''' <summary>
    ''' Per-instance lock that every database method takes around its work. Because each connection
    ''' is opened and closed inside it, calls on one instance never overlap, but other instances or
    ''' processes using the same file are not held back by it.
    ''' </summary>
    Private ReadOnly _gate As New Object
    Private _disposed As Boolean

    ''' <summary>
    ''' Creating the parent folder first lets SQLite create the file on the first Open. A bare file
    ''' name such as "library.db" has an empty directory part, so no folder is created.
    ''' </summary>
    Public Sub New(databasePath As String)
        Me.databasePath = databasePath
        Dim folder = Path.GetDirectoryName(databasePath)
        If Not String.IsNullOrEmpty(folder) Then Directory.CreateDirectory(folder)

        SyncLock _gate
            Using conn = Open()
                Using cmd As SqliteCommand = conn.CreateCommand()
                    ' WAL journal mode is stored in the database file, so it stays in force for
                    ' the later connections that Open creates. The CREATE TABLE IF NOT EXISTS
                    ' statements do nothing on an existing file, which makes the constructor safe
                    ' to run on every start.
                    cmd.CommandText =
                        "PRAGMA journal_mode=WAL;PRAGMA busy_timeout=5000;" &
                        "CREATE TABLE IF NOT EXISTS songs (" &
                        " id INTEGER PRIMARY KEY, title TEXT NOT NULL, artist TEXT NOT NULL," &
                        " file_path TEXT NOT NULL COLLATE NOCASE UNIQUE, duration_ms INTEGER NULL," &
                        " format TEXT NOT NULL, file_mtime_utc TEXT NULL);" &
                        "CREATE TABLE IF NOT EXISTS library_folders (" &
                        " id INTEGER PRIMARY KEY, path TEXT NOT NULL COLLATE NOCASE UNIQUE);" &
                        "CREATE TABLE IF NOT EXISTS queue_items (" &
                        " id INTEGER PRIMARY KEY, song_id INTEGER NULL, title TEXT NOT NULL," &
                        " artist TEXT NOT NULL, file_path TEXT NOT NULL, requester TEXT NOT NULL," &
                        " table_name TEXT NOT NULL, status TEXT NOT NULL, sort_order INTEGER NOT NULL," &
                        " added_utc TEXT NOT NULL);" &
                        "CREATE TABLE IF NOT EXISTS request_history (" &
                        " id INTEGER PRIMARY KEY, title TEXT NOT NULL, artist TEXT NOT NULL," &
                        " file_path TEXT NOT NULL, requester TEXT NOT NULL, table_name TEXT NOT NULL," &
                        " played_utc TEXT NOT NULL);" &
                        "CREATE TABLE IF NOT EXISTS settings (" &
                        " key TEXT PRIMARY KEY, value TEXT NOT NULL);"
                    cmd.ExecuteNonQuery()
                End Using
                ' Runs after the CREATE statements so that the songs table exists when it is
                ' probed. A brand new file gets play_count here as well, because the CREATE
                ' statement above does not list that column.
                EnsurePlayCount(conn)
            End Using
        End SyncLock
    End Sub

    ''' <summary>Adds the play_count column on databases created before it existed.</summary>
    Private Shared Sub EnsurePlayCount(conn As SqliteConnection)
        Dim exists As Boolean = False
        Using probe = conn.CreateCommand()
            probe.CommandText = "PRAGMA table_info(songs)"
            Using reader = probe.ExecuteReader()
                While reader.Read()
                    If String.Equals(reader.GetString(1), "play_count", StringComparison.OrdinalIgnoreCase) Then
                        exists = True
                        Exit While
                    End If
                End While
            End Using
        End Using
        ' The ALTER runs only when the probe found no play_count column, so calling this on a
        ' database that already has it changes nothing. The DEFAULT 0 fills the column for every
        ' existing row, which is what lets NOT NULL be used on an ALTER.
        If exists Then Return

        Using add = conn.CreateCommand()
            add.CommandText = "ALTER TABLE songs ADD COLUMN play_count INTEGER NOT NULL DEFAULT 0"
            add.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Returns the path exactly as it was given to the constructor, without resolving it to a full
    ''' path.
    ''' </summary>
    Public ReadOnly Property DatabaseFile As String
        Get
            Return databasePath
        End Get
    End Property

    ''' <summary>
    ''' Pooling is off, so disposing the returned connection really closes the file handle; every
    ''' caller wraps it in Using.
    ''' </summary>
    Private Function Open() As SqliteConnection
        Dim conn As New SqliteConnection("Data Source=" & databasePath & ";Pooling=False")
        conn.Open()
        Return conn
    End Function

#Region "Settings"

    ''' <summary>
    ''' ExecuteScalar gives Nothing when no row has the key, so an unknown key such as "theme"
    ''' returns fallback. The DBNull test also covers a NULL value, although the value column is
    ''' declared NOT NULL.
    ''' </summary>
    Public Function GetSetting(key As String, fallback As String) As String
        SyncLock _gate
            Using conn = Open()
                Using cmd As SqliteCommand = conn.CreateCommand()
                    cmd.CommandText = "SELECT value FROM settings WHERE key = $k"
                    cmd.Parameters.AddWithValue("$k", key)
                    Dim value = cmd.ExecuteScalar()
                    If value Is Nothing OrElse value Is DBNull.Value Then Return fallback
                    Return CStr(value)
                End Using
            End Using
        End SyncLock
    End Function

    ''' <summary>
    ''' Upsert on the primary key: calling SetSetting("volume", "80") and then SetSetting("volume",
    ''' "60") leaves one row holding "60".
    ''' </summary>
    Public Sub SetSetting(key As String, value As String)
        SyncLock _gate
            Using conn = Open()
                Using cmd As SqliteCommand = conn.CreateCommand()
                    cmd.CommandText =
                        "INSERT INTO settings(key, value) VALUES($k, $v)" &
                        " ON CONFLICT(key) DO UPDATE SET value = excluded.value"
                    cmd.Parameters.AddWithValue("$k", key)
                    cmd.Parameters.AddWithValue("$v", value)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End SyncLock
    End Sub

#End Region

#Region "Library folders"

    ''' <summary>
    ''' Paths are sorted without regard to case, so "b:\x" comes before "C:\y".
    ''' </summary>
    Public Function GetFolders() As List(Of String)
        Dim folders As New List(Of String)
        SyncLock _gate
            Using conn = Open()
                Using cmd As SqliteCommand = conn.CreateCommand()
                    cmd.CommandText = "SELECT path FROM library_folders ORDER BY path COLLATE NOCASE"
                    Using reader = cmd.ExecuteReader()
                        While reader.Read()
                            folders.Add(reader.GetString(0))
                        End While
                    End Using
                End Using
            End Using
        End SyncLock
        Return folders
    End Function

    ''' <summary>
    ''' The path passes through MediaFiles.NormalizeFolder before it is stored, the same call
    ''' RemoveFolder uses, so both methods compare values built the same way. Because the column is
    ''' UNIQUE with NOCASE, adding a folder that differs only in case is silently ignored.
    ''' </summary>
    Public Sub AddFolder(path As String)
        SyncLock _gate
            Using conn = Open()
                Using cmd As SqliteCommand = conn.CreateCommand()
                    cmd.CommandText =
                        "INSERT INTO library_folders(path) VALUES($p)" &
                        " ON CONFLICT(path) DO NOTHING"
                    cmd.Parameters.AddWithValue("$p", MediaFiles.NormalizeFolder(path))
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End SyncLock
    End Sub

    Public Sub RemoveFolder(path As String)
        ' Normalised outside the lock because it does no database work.
        Dim wanted = MediaFiles.NormalizeFolder(path)
        SyncLock _gate
            Using conn = Open()
                ' The folder delete and the song deletes share one transaction; if any step throws
                ' before Commit, disposing tx rolls everything back and the folder row stays.
                Using tx = conn.BeginTransaction()
                    Using cmd As SqliteCommand = conn.CreateCommand()
                        cmd.Transaction = tx
                        cmd.CommandText = "DELETE FROM library_folders WHERE path = $p COLLATE NOCASE"
                        cmd.Parameters.AddWithValue("$p", wanted)
                        cmd.ExecuteNonQuery()
                    End Using

                    ' Drop the songs that lived under the removed folder.
                    Dim doomed As New List(Of Long)
                    ' Every song row is read and tested in .NET with MediaFiles.IsUnderFolder,
                    ' because the path test is done there and not in SQL. Ids are collected first,
                    ' so the reader is closed before any row is deleted.
                    Using scan As SqliteCommand = conn.CreateCommand()
                        scan.Transaction = tx
                        scan.CommandText = "SELECT id, file_path FROM songs"
                        Using reader = scan.ExecuteReader()
                            While reader.Read()
                                If MediaFiles.IsUnderFolder(reader.GetString(1), wanted) Then doomed.Add(reader.GetInt64(0))
                            End While
                        End Using
                    End Using
                    ' Each id gets its own DELETE inside the transaction. queue_items and
                    ' request_history keep their own copies of title, artist and path and have no
                    ' foreign key to songs, so they are left untouched.
                    For Each songId In doomed
                        Using del As SqliteCommand = conn.CreateCommand()
                            del.Transaction = tx
                            del.CommandText = "DELETE FROM songs WHERE id = $id"
                            del.Parameters.AddWithValue("$id", songId)
                            del.ExecuteNonQuery()
                        End Using
                    Next
                    tx.Commit()
                End Using
            End Using
        End SyncLock
    End Sub

#End Region

#Region "Songs"

    ''' <summary>
    ''' Sorted by artist and then title, both ignoring case, so the list comes back in display
    ''' order.
    ''' </summary>
    Public Function LoadSongs() As List(Of Song)
        Dim songs As New List(Of Song)
        SyncLock _gate
            Using conn = Open()
                Using cmd As SqliteCommand = conn.CreateCommand()
                    cmd.CommandText =
                        "SELECT id, title, artist, file_path, duration_ms, format, file_mtime_utc, play_count" &
                        " FROM songs ORDER BY artist COLLATE NOCASE, title COLLATE NOCASE"
                    Using reader = cmd.ExecuteReader()
                        While reader.Read()
                            songs.Add(ReadSongRow(reader))
                        End While
                    End Using
                End Using
            End Using
        End SyncLock
        Return songs
    End Function

    ''' <summary>One live lookup so a deleted file can leave the queue.</summary>
    Public Function FindByPath(path As String) As Song
        ' The path goes through MediaFiles.NormalizeFile and is then compared ignoring case, so it
        ' matches rows stored under the same normalised path in any letter case. Returning from
        ' inside the SyncLock and Using blocks still releases the lock and closes the connection.
        SyncLock _gate
            Using conn = Open()
                Using cmd As SqliteCommand = conn.CreateCommand()
                    cmd.CommandText =
                        "SELECT id, title, artist, file_path, duration_ms, format" &
                        ", file_mtime_utc, play_count FROM songs WHERE file_path = $p COLLATE NOCASE"
                    cmd.Parameters.AddWithValue("$p", MediaFiles.NormalizeFile(path))
                    Using reader = cmd.ExecuteReader()
                        ' file_path is UNIQUE, so there is at most one row and only the first read
                        ' is needed.
                        If reader.Read() Then Return ReadSongRow(reader)
                    End Using
                End Using
            End Using
        End SyncLock
        ' Reached when no row matches; callers get Nothing and must test for it.
        Return Nothing
    End Function

    ''' <summary>Reads one songs row including play_count, present at column 7.</summary>
    Private Shared Function ReadSongRow(reader As SqliteDataReader) As Song
        ' Column positions follow the SELECT lists in LoadSongs and FindByPath (0 id, 1 title, 2
        ' artist, 3 path, 4 duration, 5 format, 6 mtime, 7 play_count), so changing either query
        ' means changing these indexes too. duration_ms and file_mtime_utc may be NULL and become
        ' Nothing.
        Dim duration As Integer? = Nothing
        If Not reader.IsDBNull(4) Then duration = reader.GetInt32(4)
        Dim mtime As String = Nothing
        If Not reader.IsDBNull(6) Then mtime = reader.GetString(6)
        Dim plays = 0
        ' The FieldCount test lets a seven-column query read without error; play count then stays
        ' 0.
        If reader.FieldCount > 7 AndAlso Not reader.IsDBNull(7) Then plays = reader.GetInt32(7)
        Return New Song With {
            .Id = reader.GetInt64(0),
            .Title = reader.GetString(1),
            .Artist = reader.GetString(2),
            .FilePath = reader.GetString(3),
            .DurationMs = duration,
            .Format = reader.GetString(5),
            .FileMtimeUtc = mtime,
            .PlayCount = plays
        }
    End Function

    ''' <summary>
    ''' file_path is UNIQUE with NOCASE, so a rescan that reports "C:\Music\A.mp3" for a stored
    ''' "c:\music\a.mp3" updates the existing row. The update keeps the row's id and leaves
    ''' play_count alone, because neither is in the SET list; a new row takes play_count 0 from the
    ''' column default.
    ''' </summary>
    Public Sub UpsertSong(song As Song)
        SyncLock _gate
            Using conn = Open()
                Using cmd As SqliteCommand = conn.CreateCommand()
                    cmd.CommandText =
                        "INSERT INTO songs(title, artist, file_path, duration_ms, format, file_mtime_utc)" &
                        " VALUES($t, $a, $p, $d, $f, $m)" &
                        " ON CONFLICT(file_path) DO UPDATE SET" &
                        " title=excluded.title, artist=excluded.artist, duration_ms=excluded.duration_ms," &
                        " format=excluded.format, file_mtime_utc=excluded.file_mtime_utc"
                    cmd.Parameters.AddWithValue("$t", song.Title)
                    cmd.Parameters.AddWithValue("$a", song.Artist)
                    cmd.Parameters.AddWithValue("$p", song.FilePath)
                    ' A missing duration is sent as DBNull.Value so the column stores SQL NULL.
                    If song.DurationMs.HasValue Then
                        cmd.Parameters.AddWithValue("$d", song.DurationMs.Value)
                    Else
                        cmd.Parameters.AddWithValue("$d", DBNull.Value)
                    End If
                    cmd.Parameters.AddWithValue("$f", song.Format)
                    ' CObj gives both branches of If the common type Object, so DBNull and a
                    ' String can be mixed in one expression.
                    cmd.Parameters.AddWithValue("$m", If(song.FileMtimeUtc Is Nothing, CObj(DBNull.Value), song.FileMtimeUtc))
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End SyncLock
    End Sub

    ''' <summary>Bumps a song's play count once it finishes. Returns the new count.</summary>
    Public Function IncrementPlayCount(id As Long) As Integer
        ' The UPDATE and the read-back run under one hold of the lock, so no other call on this
        ' instance can change the count between them. For a song at 4 plays the method returns 5.
        SyncLock _gate
            Using conn = Open()
                Using cmd As SqliteCommand = conn.CreateCommand()
                    cmd.CommandText = "UPDATE songs SET play_count = play_count + 1 WHERE id = $id"
                    cmd.Parameters.AddWithValue("$id", id)
                    ' An id with no row updates nothing, and the method returns -1 without running
                    ' the read-back.
                    If cmd.ExecuteNonQuery() = 0 Then Return -1
                End Using
                Using fetch As SqliteCommand = conn.CreateCommand()
                    fetch.CommandText = "SELECT play_count FROM songs WHERE id = $id"
                    fetch.Parameters.AddWithValue("$id", id)
                    Dim value = fetch.ExecuteScalar()
                    If value Is Nothing OrElse value Is DBNull.Value Then Return -1
                    ' ExecuteScalar returns SQLite INTEGER values as a boxed Long, so
                    ' Convert.ToInt32 is used instead of a direct cast.
                    Return Convert.ToInt32(value)
                End Using
            End Using
        End SyncLock
    End Function

    ''' <summary>Fixes rows whose artist was left as an audio catalogue number by an old scan.</summary>
    Public Function RepairCatalogArtists() As Integer
        ' Rows are read and their fixes built first, and the updates run only after the reader is
        ' closed.
        Dim fixes As New List(Of Song)
        SyncLock _gate
            Using conn = Open()
                Using scan As SqliteCommand = conn.CreateCommand()
                    ' Picks artists that, once trimmed, start with a digit and contain no
                    ' non-digit. "  0042 " trims to "0042" and is picked; "42nd Street" has
                    ' letters and is skipped; an empty artist fails '[0-9]*' and is skipped.
                    scan.CommandText =
                        "SELECT id, file_path, artist FROM songs" &
                        " WHERE trim(artist) GLOB '[0-9]*' AND trim(artist) NOT GLOB '*[^0-9]*'"
                    Using reader = scan.ExecuteReader()
                        While reader.Read()
                            ' Title and artist are rebuilt from the file path, using Item1 as
                            ' artist and Item2 as title; the stored title is replaced too, not
                            ' just the artist.
                            Dim names = MediaFiles.NamesFromFile(reader.GetString(1))
                            Dim artist = names.Item1
                            If MediaFiles.IsCatalogNumber(artist) Then artist = "Unknown artist"
                            fixes.Add(New Song With {
                                .Id = reader.GetInt64(0),
                                .Title = names.Item2,
                                .Artist = artist
                            })
                        End While
                    End Using
                End Using
                ' When nothing matched, no transaction is opened and 0 is returned.
                If fixes.Count = 0 Then Return 0

                ' All the rewrites share one transaction, so an error partway through leaves every
                ' row as it was.
                Using tx = conn.BeginTransaction()
                    For Each song In fixes
                        Using update As SqliteCommand = conn.CreateCommand()
                            update.Transaction = tx
                            update.CommandText = "UPDATE songs SET title = $t, artist = $a WHERE id = $id"
                            update.Parameters.AddWithValue("$t", song.Title)
                            update.Parameters.AddWithValue("$a", song.Artist)
                            update.Parameters.AddWithValue("$id", song.Id)
                            update.ExecuteNonQuery()
                        End Using
                    Next
                    tx.Commit()
                End Using
            End Using
        End SyncLock
        ' The count is the number of rows picked by the scan, each of which got one UPDATE.
        Return fixes.Count
    End Function

    ''' <summary>
    ''' Removes every song row and returns how many were deleted; folders, queue, history and
    ''' settings stay.
    ''' </summary>
    Public Function ClearCatalog() As Integer
        SyncLock _gate
            Using conn = Open()
                Using cmd As SqliteCommand = conn.CreateCommand()
                    cmd.CommandText = "DELETE FROM songs"
                    Return cmd.ExecuteNonQuery()
                End Using
            End Using
        End SyncLock
    End Function

    ''' <summary>
    ''' Restores the catalogue from a saved copy. The live rows are replaced in
    ''' one transaction, so a failed copy leaves them in place. Returns rows restored.
    ''' </summary>
    Public Function RestoreCatalog(backupPath As String) As Integer
        ' Both checks run before the lock is taken. Comparing full paths ignoring case also
        ' catches a relative path such as "library.db" that resolves to the live file.
        If String.IsNullOrWhiteSpace(backupPath) OrElse Not File.Exists(backupPath) Then
            Throw New FileNotFoundException("Saved song data was not found.", backupPath)
        End If
        If String.Equals(Path.GetFullPath(backupPath), Path.GetFullPath(databasePath), StringComparison.OrdinalIgnoreCase) Then
            Throw New IOException("The saved copy is the live database.")
        End If

        SyncLock _gate
            Using conn = Open()
                ' The saved file is attached to this connection under the name saved, so one
                ' INSERT ... SELECT can copy between the two files. The attach sits outside the
                ' Try, so if it fails no detach is attempted.
                Using attach As SqliteCommand = conn.CreateCommand()
                    attach.CommandText = "ATTACH DATABASE $p AS saved"
                    attach.Parameters.AddWithValue("$p", backupPath)
                    attach.ExecuteNonQuery()
                End Using
                Try
                    ' Copy column for column, but only carry play counts when
                    ' the saved copy actually has that column.
                    Dim savedHasPlays As Boolean = False
                    Using probe As SqliteCommand = conn.CreateCommand()
                        ' The schema of the attached copy is read under the saved prefix. If the
                        ' copy has no songs table this returns no rows, and the INSERT below then
                        ' fails, which rolls back the DELETE.
                        probe.CommandText = "PRAGMA saved.table_info('songs')"
                        Using reader = probe.ExecuteReader()
                            While reader.Read()
                                If String.Equals(reader.GetString(1), "play_count", StringComparison.OrdinalIgnoreCase) Then
                                    savedHasPlays = True
                                    Exit While
                                End If
                            End While
                        End Using
                    End Using

                    Dim restored As Integer = 0
                    ' DELETE and INSERT share one transaction, so a failing copy, including a
                    ' UNIQUE clash on file_path in the saved rows, leaves the current rows as they
                    ' were.
                    Using tx = conn.BeginTransaction()
                        Using clear As SqliteCommand = conn.CreateCommand()
                            clear.Transaction = tx
                            clear.CommandText = "DELETE FROM songs"
                            clear.ExecuteNonQuery()
                        End Using
                        Using insert As SqliteCommand = conn.CreateCommand()
                            insert.Transaction = tx
                            ' Song ids are copied from the saved rows unchanged. IFNULL turns a
                            ' NULL count into 0 because the live play_count column is NOT NULL; a
                            ' copy without the column gets 0 for every row.
                            If savedHasPlays Then
                                insert.CommandText =
                                    "INSERT INTO songs(id, title, artist, file_path, duration_ms, format, file_mtime_utc, play_count)" &
                                    " SELECT id, title, artist, file_path, duration_ms, format, file_mtime_utc, IFNULL(play_count, 0) FROM saved.songs"
                            Else
                                insert.CommandText =
                                    "INSERT INTO songs(id, title, artist, file_path, duration_ms, format, file_mtime_utc, play_count)" &
                                    " SELECT id, title, artist, file_path, duration_ms, format, file_mtime_utc, 0 FROM saved.songs"
                            End If
                            ' ExecuteNonQuery of an INSERT ... SELECT returns the number of rows
                            ' inserted, which is the value returned to the caller.
                            restored = insert.ExecuteNonQuery()
                        End Using
                        tx.Commit()
                    End Using
                    Return restored
                Finally
                    ' The transaction's Using block has already ended here, so the detach runs
                    ' with no transaction open. It also runs when the copy throws, so the
                    ' attachment never outlives the call.
                    Using detach As SqliteCommand = conn.CreateCommand()
                        detach.CommandText = "DETACH DATABASE saved"
                        detach.ExecuteNonQuery()
                    End Using
                End Try
            End Using
        End SyncLock
    End Function

    ''' <summary>
    ''' Deletes by path, comparing ignoring case; a path with no row deletes nothing and raises no
    ''' error.
    ''' </summary>
    Public Sub DeleteSongByPath(path As String)
        SyncLock _gate
            Using conn = Open()
                Using cmd As SqliteCommand = conn.CreateCommand()
                    cmd.CommandText = "DELETE FROM songs WHERE file_path = $p COLLATE NOCASE"
                    cmd.Parameters.AddWithValue("$p", path)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End SyncLock
    End Sub

#End Region

#Region "Queue"

    ''' <summary>
    ''' Sorted by sort_order, and entries with the same sort_order come back in ascending id order.
    ''' song_id may be NULL and becomes a Long? without a value.
    ''' </summary>
    Public Function LoadQueue() As List(Of QueueEntry)
        Dim entries As New List(Of QueueEntry)
        SyncLock _gate
            Using conn = Open()
                Using cmd As SqliteCommand = conn.CreateCommand()
                    cmd.CommandText =
                        "SELECT id, song_id, title, artist, file_path, requester, table_name, status, sort_order" &
                        " FROM queue_items ORDER BY sort_order, id"
                    Using reader = cmd.ExecuteReader()
                        While reader.Read()
                            Dim songId As Long? = Nothing
                            If Not reader.IsDBNull(1) Then songId = reader.GetInt64(1)
                            entries.Add(New QueueEntry With {
                                .Id = reader.GetInt64(0),
                                .SongId = songId,
                                .Title = reader.GetString(2),
                                .Artist = reader.GetString(3),
                                .FilePath = reader.GetString(4),
                                .Requester = reader.GetString(5),
                                .TableName = reader.GetString(6),
                                .Status = reader.GetString(7),
                                .SortOrder = reader.GetInt32(8)
                            })
                        End While
                    End Using
                End Using
            End Using
        End SyncLock
        Return entries
    End Function

    ''' <summary>
    ''' The batch inserts the row and then selects last_insert_rowid() on the same connection, so
    ''' ExecuteScalar gives the new entry's id, which the caller can pass to the Update and Remove
    ''' methods.
    ''' </summary>
    Public Function AddQueue(entry As QueueEntry) As Long
        SyncLock _gate
            Using conn = Open()
                Using cmd As SqliteCommand = conn.CreateCommand()
                    cmd.CommandText =
                        "INSERT INTO queue_items(song_id, title, artist, file_path, requester, table_name," &
                        " status, sort_order, added_utc)" &
                        " VALUES($sid, $t, $a, $p, $r, $tb, $s, $o, $utc);" &
                        " SELECT last_insert_rowid();"
                    If entry.SongId.HasValue Then
                        cmd.Parameters.AddWithValue("$sid", entry.SongId.Value)
                    Else
                        cmd.Parameters.AddWithValue("$sid", DBNull.Value)
                    End If
                    cmd.Parameters.AddWithValue("$t", entry.Title)
                    cmd.Parameters.AddWithValue("$a", entry.Artist)
                    cmd.Parameters.AddWithValue("$p", entry.FilePath)
                    cmd.Parameters.AddWithValue("$r", entry.Requester)
                    cmd.Parameters.AddWithValue("$tb", entry.TableName)
                    cmd.Parameters.AddWithValue("$s", entry.Status)
                    cmd.Parameters.AddWithValue("$o", entry.SortOrder)
                    ' The time is stored as UTC text in the round-trip "o" format, using invariant
                    ' culture so it reads the same under any regional setting.
                    cmd.Parameters.AddWithValue("$utc", DateTime.UtcNow.ToString("o", Globalization.CultureInfo.InvariantCulture))
                    Return CLng(cmd.ExecuteScalar())
                End Using
            End Using
        End SyncLock
    End Function

    ''' <summary>
    ''' An id with no row changes nothing and raises no error.
    ''' </summary>
    Public Sub UpdateQueueStatus(id As Long, status As String)
        SyncLock _gate
            Using conn = Open()
                Using cmd As SqliteCommand = conn.CreateCommand()
                    cmd.CommandText = "UPDATE queue_items SET status = $s WHERE id = $id"
                    cmd.Parameters.AddWithValue("$s", status)
                    cmd.Parameters.AddWithValue("$id", id)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End SyncLock
    End Sub

    ''' <summary>
    ''' Each call commits on its own, so reordering several entries takes one call per entry, with
    ''' no transaction spanning them.
    ''' </summary>
    Public Sub UpdateQueueOrder(id As Long, sortOrder As Integer)
        SyncLock _gate
            Using conn = Open()
                Using cmd As SqliteCommand = conn.CreateCommand()
                    cmd.CommandText = "UPDATE queue_items SET sort_order = $o WHERE id = $id"
                    cmd.Parameters.AddWithValue("$o", sortOrder)
                    cmd.Parameters.AddWithValue("$id", id)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End SyncLock
    End Sub

    ''' <summary>
    ''' Removes only the queue row; any history written by AddHistory stays.
    ''' </summary>
    Public Sub RemoveQueue(id As Long)
        SyncLock _gate
            Using conn = Open()
                Using cmd As SqliteCommand = conn.CreateCommand()
                    cmd.CommandText = "DELETE FROM queue_items WHERE id = $id"
                    cmd.Parameters.AddWithValue("$id", id)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End SyncLock
    End Sub

    ''' <summary>
    ''' Empties the whole queue; history, songs and settings stay.
    ''' </summary>
    Public Sub ClearQueue()
        SyncLock _gate
            Using conn = Open()
                Using cmd As SqliteCommand = conn.CreateCommand()
                    cmd.CommandText = "DELETE FROM queue_items"
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End SyncLock
    End Sub

#End Region

#Region "History"

    ''' <summary>
    ''' Copies the display fields of the entry; its song id, status and sort order are not kept in
    ''' history.
    ''' </summary>
    Public Sub AddHistory(entry As QueueEntry)
        SyncLock _gate
            Using conn = Open()
                Using cmd As SqliteCommand = conn.CreateCommand()
                    cmd.CommandText =
                        "INSERT INTO request_history(title, artist, file_path, requester, table_name, played_utc)" &
                        " VALUES($t, $a, $p, $r, $tb, $utc)"
                    cmd.Parameters.AddWithValue("$t", entry.Title)
                    cmd.Parameters.AddWithValue("$a", entry.Artist)
                    cmd.Parameters.AddWithValue("$p", entry.FilePath)
                    cmd.Parameters.AddWithValue("$r", entry.Requester)
                    cmd.Parameters.AddWithValue("$tb", entry.TableName)
                    ' The time is written as "yyyy-MM-dd HH:mm" text to the minute, using
                    ' invariant culture.
                    cmd.Parameters.AddWithValue("$utc", DateTime.Now.ToString("yyyy-MM-dd HH:mm", Globalization.CultureInfo.InvariantCulture))
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End SyncLock
    End Sub

    ''' <summary>
    ''' Newest first, since ids grow as rows are added. SQLite treats a negative LIMIT as no limit,
    ''' so limit -1 returns every row and 0 returns none.
    ''' </summary>
    Public Function LoadHistory(limit As Integer) As List(Of HistoryEntry)
        Dim history As New List(Of HistoryEntry)
        SyncLock _gate
            Using conn = Open()
                Using cmd As SqliteCommand = conn.CreateCommand()
                    cmd.CommandText =
                        "SELECT title, artist, requester, table_name, played_utc" &
                        " FROM request_history ORDER BY id DESC LIMIT $n"
                    cmd.Parameters.AddWithValue("$n", limit)
                    Using reader = cmd.ExecuteReader()
                        While reader.Read()
                            history.Add(New HistoryEntry With {
                                .Title = reader.GetString(0),
                                .Artist = reader.GetString(1),
                                .Requester = reader.GetString(2),
                                .TableName = reader.GetString(3),
                                .PlayedUtc = reader.GetString(4)
                            })
                        End While
                    End Using
                End Using
            End Using
        End SyncLock
        Return history
    End Function

#End Region

    ''' <summary>
    ''' The same-file check comes before File.Delete below, so the live database can never be
    ''' deleted by choosing it as the destination.
    ''' </summary>
    Public Sub BackupTo(destination As String)
        If String.Equals(Path.GetFullPath(destination), Path.GetFullPath(databasePath), StringComparison.OrdinalIgnoreCase) Then
            Throw New IOException("Choose a different file from the live database.")
        End If
        Dim folder = Path.GetDirectoryName(destination)
        If Not String.IsNullOrEmpty(folder) Then Directory.CreateDirectory(folder)
        ' Any earlier file at the destination is removed, so the target connection starts from a
        ' new, empty database.
        If File.Exists(destination) Then File.Delete(destination)

        ' One consistent snapshot, even while the panel is writing.
        SyncLock _gate
            ' BackupDatabase uses SQLite's online backup to copy every page of the live database
            ' into the target. The target is closed by its Using block before the lock is
            ' released.
            Using conn = Open()
                Using target As New SqliteConnection("Data Source=" & destination & ";Pooling=False")
                    target.Open()
                    conn.BackupDatabase(target)
                End Using
            End Using
        End SyncLock
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _disposed = True
        ' Connections are opened per call and closed by Using, so there is
        ' nothing held open here.
    End Sub

End Class
