Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports LibVLCSharp.Shared

''' <summary>
''' Turns a file path into pictures and sound.
''' The LibVLC core is initialised once for the whole program. The player itself
''' is torn down and built again by OpenPlayer.
''' </summary>
Public Class ShowEngine
    Implements IDisposable

    ''' <summary>
    ''' Guards the one-time Core.Initialize, which runs once per process however many engines are
    ''' created.
    ''' </summary>
    Private Shared ReadOnly coreGate As New Object
    Private Shared coreReady As Boolean

    ' LibVLC decodes into our own RGBA buffer through the video callbacks. Those
    ' callbacks run on LibVLC's threads, so they must return quickly and must not
    ' touch anything that lives on the operator's window thread.

    ' The LibVLC instance and its player. Rebuilt by ClosePlayer/OpenPlayer.
    Private _lib As LibVLC
    ''' <summary>
    ''' The video callbacks are bound to each new player, so replacing it keeps the same buffer
    ''' setup.
    ''' </summary>
    Private _player As MediaPlayer

    ' The video callbacks. Holding them in fields keeps them from being collected.
    Private _formatCb As MediaPlayer.LibVLCVideoFormatCb
    Private _cleanupCb As MediaPlayer.LibVLCVideoCleanupCb
    Private _lockCb As MediaPlayer.LibVLCVideoLockCb
    Private _unlockCb As MediaPlayer.LibVLCVideoUnlockCb
    Private _displayCb As MediaPlayer.LibVLCVideoDisplayCb

    ' The buffer the callbacks paint into. It is a raw block of memory rather
    ' than a .NET object, so the GC can never move it while another thread is
    ' still writing into it.
    Private ReadOnly _bufferGate As New Object
    Private _rawBuffer As IntPtr
    Private _aligned As IntPtr
    Private _width As Integer
    Private _height As Integer
    Private _stride As Integer

    ' Whether an end reported by LibVLC counts as the current song finishing.
    ' It is armed once a song has started and taken back as soon as an end is
    ' accepted, so a stale or stray end report cannot let a song count as sung.
    Private ReadOnly _gate As New Object
    Private _acceptEnd As Boolean
    ' True once we are deliberately tearing down.
    Private _shuttingDown As Boolean

    ' 1 while a paint request is waiting on the window thread.
    Private _paintPosted As Integer
    ' Number of video frames shown for the current song.
    Private _frames As Integer

    ' The position in milliseconds to jump to once playback begins.
    ' -1 means no jump is pending.
    Private _pendingSeek As Long = -1

    ' Sound level, 0 to 100.
    Private volumeLevel As Integer = 80

    ' Key shift in semitones.
    Private _semitones As Integer
    Private pitchFilterReady As Boolean
    Private _pitchBroken As Boolean ' true once the packaged VLC proved it cannot pitch

    ' The current song, kept so it can be restarted.
    Private _path As String
    Private _title As String
    Private _artist As String
    Private sawVideo As Boolean

    ''' <summary>
    ''' The StageState passed to the constructor, never Nothing.
    ''' </summary>
    Private ReadOnly _stage As StageState
    Private ReadOnly _ui As SynchronizationContext

    ''' <summary>One natural finish from the current song. Raised once, back on the window thread.</summary>
    Public Event NaturalEnd As EventHandler
    ''' <summary>The song will not play at all, so do not count it as sung.</summary>
    Public Event Failed As EventHandler
    ''' <summary>The semitone value has changed.</summary>
    Public Event PitchChanged As EventHandler

    Public Sub New(stage As StageState)
        ' Post hops back through the window thread's SynchronizationContext, so the engine must be
        ' built on that thread.
        If stage Is Nothing Then Throw New ArgumentNullException("stage")
        _stage = stage
        ' The window thread we will hop back to.
        _ui = SynchronizationContext.Current
        If _ui Is Nothing Then
            Throw New InvalidOperationException("The player must be created on the operator window thread.")
        End If

        Dim vlcFolder As String = AppPaths.LibVlcDirectory()
        ' Checked before Core.Initialize so a missing library fails with a readable message.
        If Not File.Exists(Path.Combine(vlcFolder, "libvlc.dll")) Then
            Throw New FileNotFoundException("LibVLC was not found at " & vlcFolder &
                ". The build copies the VLC libraries from native\vlc next to the program. The app does not load them from Program Files.")
        End If
        SyncLock coreGate
            If Not coreReady Then
                Core.Initialize(vlcFolder)
                coreReady = True
            End If
        End SyncLock

        ' Whether the pitch shift plugin is installed.
        pitchFilterReady = MediaFiles.PitchPluginInstalled()

        OpenPlayer()
    End Sub

    ' Drops the player and its LibVLC instance, if there are any.
    Private Sub ClosePlayer()
        ' Handlers come off before stopping, so the stop cannot raise an end or error into this
        ' engine.
        If _player IsNot Nothing Then
            RemoveHandler _player.EndReached, AddressOf OnEndReached
            RemoveHandler _player.EncounteredError, AddressOf OnEncounteredError
            RemoveHandler _player.Playing, AddressOf OnPlaying
            SafeStop()
            _player.Dispose()
            _player = Nothing
        End If
        If _lib IsNot Nothing Then
            RemoveHandler _lib.Log, AddressOf OnLibLog
            _lib.Dispose()
            _lib = Nothing
        End If
    End Sub

    ' Builds the player that will sing the next song.
    Private Sub OpenPlayer()
        ClosePlayer()

        ' --ignore-config keeps any saved VLC settings on the PC from changing playback.
        _lib = New LibVLC("--no-video-title-show", "--no-osd", "--ignore-config")
        AddHandler _lib.Log, AddressOf OnLibLog
        _player = New MediaPlayer(_lib)
        ' Hardware decoding would hold frames in video memory that the software
        ' buffer never sees.
        _player.EnableHardwareDecoding = False
        _player.EnableKeyInput = False
        _player.EnableMouseInput = False
        _player.FileCaching = 300

        ' The callbacks are created once and reused by every player.
        If _formatCb Is Nothing Then
            _formatCb = AddressOf OnVideoFormat
            _cleanupCb = AddressOf OnVideoCleanup
            _lockCb = AddressOf OnVideoLock
            _unlockCb = AddressOf OnVideoUnlock
            _displayCb = AddressOf OnVideoDisplay
        End If
        ' Callbacks are bound before any Play, so every frame lands in the shared buffer.
        _player.SetVideoFormatCallbacks(_formatCb, _cleanupCb)
        _player.SetVideoCallbacks(_lockCb, _unlockCb, _displayCb)

        AddHandler _player.EndReached, AddressOf OnEndReached
        AddHandler _player.EncounteredError, AddressOf OnEncounteredError
        AddHandler _player.Playing, AddressOf OnPlaying
        _player.Volume = volumeLevel
    End Sub

    ''' <summary>The stage this engine paints.</summary>
    Public ReadOnly Property Stage As StageState
        Get
            Return _stage
        End Get
    End Property

    ''' <summary>Whether the pitch shift can be used, not switched off after a failure.</summary>
    Public ReadOnly Property PitchAvailable As Boolean
        Get
            Return pitchFilterReady AndAlso Not _pitchBroken
        End Get
    End Property

    ''' <summary>Current pitch in semitones.</summary>
    Public ReadOnly Property Pitch As Integer
        Get
            Return _semitones
        End Get
    End Property

    ''' <summary>How many video frames have been shown so far for the current song.</summary>
    Public ReadOnly Property VideoFrameCount As Integer
        Get
            ' _frames is incremented on LibVLC's thread, so it is read with a fence.
            Return Volatile.Read(_frames)
        End Get
    End Property

    ''' <summary>Whether the current performance has shown any video yet.</summary>
    Public ReadOnly Property HasVideo As Boolean
        Get
            Return sawVideo
        End Get
    End Property

    ''' <summary>Sound level, 0 to 100.</summary>
    Public Property Volume As Integer
        Get
            Return volumeLevel
        End Get
        Set(value As Integer)
            ' Clamped, so 130 becomes 100 and -5 becomes 0.
            volumeLevel = Math.Max(0, Math.Min(100, value))
            If _player IsNot Nothing Then _player.Volume = volumeLevel
        End Set
    End Property

    ''' <summary>True while paused on the current song.</summary>
    Public ReadOnly Property IsPaused As Boolean
        Get
            Return _player IsNot Nothing AndAlso _player.State = VLCState.Paused
        End Get
    End Property

    ''' <summary>The path it last played, used to restart it.</summary>
    Public ReadOnly Property CurrentPath As String
        Get
            Return _path
        End Get
    End Property

    ''' <summary>True while a song is opening, buffering, playing or paused.</summary>
    Public ReadOnly Property IsActive As Boolean
        Get
            If _player Is Nothing Then Return False
            Select Case _player.State
                Case VLCState.Opening, VLCState.Buffering, VLCState.Playing, VLCState.Paused
                    Return True
            End Select
            Return False
        End Get
    End Property

    ''' <summary>Current playback position in milliseconds.</summary>
    Public ReadOnly Property TimeMs As Long
        Get
            If _player Is Nothing Then Return 0
            Dim ms As Long = _player.Time
            ' LibVLC reports -1 when no time is known; that is shown as 0.
            Return If(ms < 0, 0L, ms)
        End Get
    End Property

    ''' <summary>The length of the current title in ms.</summary>
    Public ReadOnly Property LengthMs As Long
        Get
            If _player Is Nothing Then Return 0
            Dim ms As Long = _player.Length
            Return If(ms < 0, 0L, ms)
        End Get
    End Property

    ''' <summary>Brings the key back to natural and restarts the song at the same place.</summary>
    Public Sub ResetPitch()
        ' Raised even when nothing changed, so listeners can refresh their display.
        If _semitones = 0 Then
            RaiseEvent PitchChanged(Me, EventArgs.Empty)
            Return
        End If
        _semitones = 0
        RaiseEvent PitchChanged(Me, EventArgs.Empty)
        If String.IsNullOrEmpty(_path) OrElse Not IsActive Then Return
        TryPlay(_path, _title, _artist, TimeMs)
    End Sub

    ''' <summary>Sends the sound up or down a few semitones to find the key. Leaves pictures alone.</summary>
    Public Sub ChangePitch(delta As Integer)
        If Not PitchAvailable Then Return
        ' Clamped to one octave each way, so 11 with a delta of 3 gives 12.
        Dim newValue As Integer = Math.Max(-12, Math.Min(12, _semitones + delta))
        If newValue = _semitones Then Return
        _semitones = newValue
        RaiseEvent PitchChanged(Me, EventArgs.Empty)
        If String.IsNullOrEmpty(_path) OrElse Not IsActive Then Return

        ' Read before TryPlay stops the player, which would reset the time.
        Dim pos As Long = TimeMs
        TryPlay(_path, _title, _artist, pos)
    End Sub

    ''' <summary>Plays one file and gives the result back.</summary>
    ''' <param name="seekMs">Start at this millisecond, used to continue after changing the key. Anything 250ms or less starts at the beginning.</param>
    Public Function TryPlay(path As String, title As String, artist As String,
                            Optional seekMs As Long = -1) As PlayResult
        Dim result As New PlayResult With {.Ok = False, .Warning = ""}
        Try
            If String.IsNullOrWhiteSpace(path) OrElse Not File.Exists(path) Then
                result.Warning = "That file is not on this PC."
                Return result
            End If

            ' Works out which file to open and, for CD+G, the audio that goes with it.
            Dim plan As MediaFiles.PlaybackPlan = MediaFiles.ResolvePlayback(path)
            ' The file actually opened can differ from the one asked for, so it is checked as
            ' well.
            If Not File.Exists(plan.MasterPath) Then
                result.Warning = "That file is not on this PC."
                Return result
            End If

            ' Remembered only after the file checks pass, so a missing file leaves the last song
            ' restartable.
            _path = path
            _title = If(title, "")
            _artist = If(artist, "")
            sawVideo = False
            Interlocked.Exchange(_frames, 0)

            ' Positions of 250ms or less, including the default -1, start at the beginning.
            If seekMs > 250 Then
                Interlocked.Exchange(_pendingSeek, seekMs)
            Else
                Interlocked.Exchange(_pendingSeek, -1)
            End If

            If _player Is Nothing Then
                OpenPlayer()
            Else
                ' Disarmed before stopping, so the end of the old song is not counted as this one
                ' finishing.
                DisarmEnd()
                SafeStop()
            End If

            ' Handing the pitch on to VLC which may decline to do it. We mark it broken rather than cut the sound.
            If pitchFilterReady AndAlso Not VlcPitch.Apply(_player, _semitones) Then
                _pitchBroken = True
                _semitones = 0
                RaiseEvent PitchChanged(Me, EventArgs.Empty)
            End If

            ' Show the title and artist until the video starts.
            _stage.ShowTitle(_title, _artist)

            Dim media As New Media(_lib, plan.MasterPath)
            Try
                If plan.IsCdg Then
                    If String.IsNullOrEmpty(plan.AudioSlave) Then
                        result.Warning = "This CD+G file has no paired audio beside it."
                    Else
                        ' The audio is attached to the graphics file so one media carries both.
                        media.AddSlave(MediaSlaveType.Audio, 4, New Uri(plan.AudioSlave))
                    End If
                End If

                Dim started As Boolean = _player.Play(media)

                ' Apply our volume again once playback has been started.
                _player.Volume = volumeLevel

                If Not started Then
                    result.Warning = "LibVLC could not start that file."
                    ' With no playback the stage leaves the title card for the wordmark.
                    _stage.ShowWordmark()
                    Return result
                End If
            Finally
                media.Dispose()
            End Try

            ' Armed only after Play reports a start; every failure path leaves it disarmed.
            ArmEnd()
            result.Ok = True
            Return result
        Catch ex As Exception
            AppLog.Write("Play failed: " & ex.ToString())
            result.Warning = ex.Message
            _stage.ShowWordmark()
            Return result
        End Try
    End Function

    Public Sub PausePlay()
        ' Only a playing song is paused; requests while opening or buffering are ignored.
        If _player IsNot Nothing AndAlso _player.State = VLCState.Playing Then _player.SetPause(True)
    End Sub

    Public Sub ResumePlay()
        If _player IsNot Nothing AndAlso _player.State = VLCState.Paused Then _player.SetPause(False)
    End Sub

    ''' <summary>Jumps to a position in the current song.</summary>
    Public Sub SeekMs(ms As Long)
        If _player Is Nothing Then Return
        Try
            ' Negative positions are treated as the start.
            If ms < 0 Then ms = 0
            _player.Time = ms
        Catch ex As Exception
            AppLog.Write("Seek failed: " & ex.Message)
        End Try
    End Sub

    ''' <summary>Stops the song, forgets what is loaded and shows the wordmark.</summary>
    Public Sub StopToIdle()
        DisarmEnd()
        SafeStop()
        ' Clearing the path stops pitch changes from restarting anything.
        _path = Nothing
        sawVideo = False
        Interlocked.Exchange(_pendingSeek, -1)
        _stage.ShowWordmark()
    End Sub

    Private Sub SafeStop()
        Try
            If _player Is Nothing Then Return
            ' Stop is skipped when nothing is loaded.
            Select Case _player.State
                Case VLCState.NothingSpecial, VLCState.Stopped
                    ' Already nothing.
                Case Else
                    _player.Stop()
            End Select
        Catch ex As Exception
            AppLog.Write("Stop failed: " & ex.Message)
        End Try
    End Sub

    Private Sub ArmEnd()
        SyncLock _gate
            _acceptEnd = True
        End SyncLock
    End Sub

    Private Sub DisarmEnd()
        SyncLock _gate
            _acceptEnd = False
        End SyncLock
    End Sub

    Private Function TakeEnd() As Boolean
        SyncLock _gate
            ' Check and clear happen under one lock, so two end reports can accept at most one.
            If Not _acceptEnd Then Return False
            _acceptEnd = False
            Return True
        End SyncLock
    End Function

    Private Sub OnEndReached(sender As Object, e As EventArgs)
        ' LibVLC raises this on its own thread; the work is posted to the window thread.
        If Not TakeEnd() Then Return
        Post(Sub()
                 _stage.ShowWordmark()
                 RaiseEvent NaturalEnd(Me, EventArgs.Empty)
             End Sub)
    End Sub

    Private Sub OnEncounteredError(sender As Object, e As EventArgs)
        ' After an error, any later end report for this song is not counted as sung.
        DisarmEnd()
        AppLog.Write("LibVLC reported a playback error for " & _path)
        Post(Sub()
                 _stage.ShowWordmark()
                 RaiseEvent Failed(Me, EventArgs.Empty)
             End Sub)
    End Sub

    Private Sub OnPlaying(sender As Object, e As EventArgs)
        ' Apply the pending starting point once playback has begun.
        Dim at As Long = Interlocked.Exchange(_pendingSeek, -1)
        If at < 0 Then Return

        ' The seek is posted rather than done inside a LibVLC event handler, which should not call
        ' back into the player.
        Post(Sub()
                 Try
                     If _player IsNot Nothing Then _player.Time = at
                 Catch ex As Exception
                     AppLog.Write("Delayed seek failed: " & ex.Message)
                 End Try
             End Sub)
    End Sub

    Private Sub OnLibLog(sender As Object, e As LogEventArgs)
        If e.Level = LogLevel.Debug OrElse e.Level = LogLevel.Notice Then Return
        AppLog.Write("libvlc " & e.Level.ToString() & " " & e.Module & ": " & e.Message)
        ' Once pitch is marked broken, later pitch messages cannot trigger another restart.
        If _pitchBroken Then Return

        ' A warning about the pitch filter means it cannot be used, so switch it off and restart the song.
        Dim text As String = (e.Module & " " & e.Message).ToLowerInvariant()
        ' Only warnings and errors that name the pitch filter count.
        If e.Level >= LogLevel.Warning AndAlso
           (text.Contains("scaletempo_pitch") OrElse text.Contains("pitch-shift")) Then
            _pitchBroken = True
            _semitones = 0
            Post(Sub()
                     RaiseEvent PitchChanged(Me, EventArgs.Empty)
                     ' Restarts at the current position so the singer loses no place, now in the
                     ' natural key.
                     If Not String.IsNullOrEmpty(_path) AndAlso IsActive Then TryPlay(_path, _title, _artist, TimeMs)
                 End Sub)
        End If
    End Sub

    ' Sets up a 32-bit RGB buffer for the size LibVLC reports.
    Private Function OnVideoFormat(ByRef opaque As IntPtr, ByVal chroma As IntPtr, ByRef width As UInteger,
                          ByRef height As UInteger, ByRef pitches As UInteger, ByRef lines As UInteger) As UInteger
        Try
            ' LibVLC reads the chosen chroma back from this pointer; RV32 asks for 32 bits per
            ' pixel.
            Dim fourcc As Byte() = Encoding.ASCII.GetBytes("RV32")
            Marshal.Copy(fourcc, 0, chroma, 4)

            ' Returning 0 tells LibVLC that the format is refused.
            If width = 0 OrElse height = 0 OrElse width > 8192UI OrElse height > 8192UI Then
                Return 0
            End If

            Dim pitch As Integer = CInt(width) * 4
            ' Round the row length up to a multiple of 32 bytes.
            pitch = ((pitch + 31) \ 32) * 32
            pitches = CUInt(pitch)
            lines = height

            SyncLock _bufferGate
                ' The old buffer is freed under the lock, so the lock callback never hands out
                ' freed memory.
                FreeBuffer()
                Dim bufferSize As Integer = pitch * CInt(height)
                ' Extra room so the start can be shifted up to a 32 byte boundary
                _rawBuffer = Marshal.AllocHGlobal(bufferSize + 64)
                ' For example, an address of 1000 becomes (1000 + 31) with the low five bits
                ' cleared, which is 1024.
                Dim start As Long = (_rawBuffer.ToInt64() + 31L) And Not 31L
                _aligned = New IntPtr(start)
                _width = CInt(width)
                _height = CInt(height)
                _stride = pitch
            End SyncLock
            Return 1
        Catch ex As Exception
            AppLog.Write("Video format failed: " & ex.Message)
            Return 0
        End Try
    End Function

    Private Sub OnVideoCleanup(ByRef opaque As IntPtr)
        SyncLock _bufferGate
            FreeBuffer()
        End SyncLock
    End Sub

    Private Function OnVideoLock(opaque As IntPtr, planes As IntPtr) As IntPtr
        SyncLock _bufferGate
            ' With no buffer, zero is returned and nothing is written to planes.
            If _aligned = IntPtr.Zero Then Return IntPtr.Zero
            Marshal.WriteIntPtr(planes, _aligned)
            Return _aligned
        End SyncLock
    End Function

    Private Sub OnVideoUnlock(opaque As IntPtr, picture As IntPtr, planes As IntPtr)
        ' Nothing to do. The buffer is meant to be untouched.
    End Sub

    Private Sub OnVideoDisplay(opaque As IntPtr, picture As IntPtr)
        ' Frames arriving after Dispose has started are dropped.
        If _shuttingDown Then Return
        ' Hand the finished frame to the stage.
        SyncLock _bufferGate
            ' Checked under the lock because cleanup or a format change may free the buffer at the
            ' same time.
            If _aligned = IntPtr.Zero OrElse _width <= 0 OrElse _height <= 0 Then Return
            _stage.PublishVideoFrame(_width, _height, _stride, _aligned)
        End SyncLock
        ' Set only after a frame has been handed to the stage.
        sawVideo = True
        Interlocked.Increment(_frames)
        RequestPaint()
    End Sub

    ''' <summary>
    ''' Asks the window thread to repaint the stage, with at most one request
    ''' waiting at a time.
    ''' </summary>
    Private Sub RequestPaint()
        ' The exchange returns the old value; 1 means a repaint is already queued and will show
        ' the newest frame.
        If Interlocked.Exchange(_paintPosted, 1) = 1 Then Return
        Post(Sub()
                 ' Cleared before painting, so a frame that arrives during the paint queues a
                 ' fresh request rather than being missed.
                 Interlocked.Exchange(_paintPosted, 0)
                 _stage.Notify()
             End Sub)
    End Sub

    Private Sub FreeBuffer()
        If _rawBuffer <> IntPtr.Zero Then
            Marshal.FreeHGlobal(_rawBuffer)
            _rawBuffer = IntPtr.Zero
        End If
        _aligned = IntPtr.Zero
        _width = 0
        _height = 0
        _stride = 0
    End Sub

    ''' <summary>
    ''' Runs work on the window thread.
    ''' </summary>
    Private Sub Post(action As Action)
        If _ui Is Nothing Then
            action()
        Else
            _ui.Post(Sub(state) action(), Nothing)
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Set first so display callbacks stop publishing while the player closes.
        _shuttingDown = True
        DisarmEnd()

        ' Drop the player and LibVLC, then free the picture buffer.
        Try
            ClosePlayer()
        Catch ex As Exception
            AppLog.Write("Player dispose: " & ex.Message)
        End Try

        ' Freed after the player is gone, so nothing can still be writing into it.
        SyncLock _bufferGate
            FreeBuffer()
        End SyncLock
    End Sub
End Class
