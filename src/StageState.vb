''' <summary>
''' What the audience window should show right now: the wordmark, a title card or the
''' latest video frame.
''' </summary>
Public Class StageState
    ''' <summary>
    ''' This is public so a reader can hold it across several property reads and while drawing
    ''' Frame. The getters re-enter it on the same thread, which SyncLock permits.
    ''' </summary>
    Public ReadOnly LockObj As New Object

    Private visualKind As StageVisual = StageVisual.Wordmark
    Private frameBitmap As Bitmap
    Private cardTitle As String = ""
    Private cardArtist As String = ""
    Private blackoutOn As Boolean

    ' Raised whenever any part of the state changes.
    Public Event Changed As EventHandler

    Public ReadOnly Property Visual As StageVisual
        Get
            SyncLock LockObj
                Return visualKind
            End SyncLock
        End Get
    End Property

    ' The current frame. Read it only while holding LockObj.
    Public ReadOnly Property Frame As Bitmap
        Get
            Return frameBitmap
        End Get
    End Property

    Public ReadOnly Property Title As String
        Get
            SyncLock LockObj
                Return cardTitle
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property Artist As String
        Get
            SyncLock LockObj
                Return cardArtist
            End SyncLock
        End Get
    End Property

    Public Property Blackout As Boolean
        Get
            SyncLock LockObj
                Return blackoutOn
            End SyncLock
        End Get
        Set(value As Boolean)
            SyncLock LockObj
                blackoutOn = value
            End SyncLock
            ' Changed is raised after the lock is released, so handlers never run while this
            ' thread holds LockObj.
            Notify()
        End Set
    End Property

    Public Sub ShowWordmark()
        SyncLock LockObj
            visualKind = StageVisual.Wordmark
            cardTitle = ""
            cardArtist = ""
        End SyncLock
        Notify()
    End Sub

    Public Sub ShowTitle(title As String, artist As String)
        SyncLock LockObj
            visualKind = StageVisual.TitleCard
            cardTitle = If(title, "")
            cardArtist = If(artist, "")
        End SyncLock
        Notify()
    End Sub

    Public Sub PublishVideoFrame(width As Integer, height As Integer, pitch As Integer, source As IntPtr)
        SyncLock LockObj
            ' A new bitmap is made only when the size changes. The old one is disposed inside the
            ' lock, so a reader holding LockObj never sees it disposed mid-draw.
            If frameBitmap Is Nothing OrElse frameBitmap.Width <> width OrElse frameBitmap.Height <> height Then
                Dim old As Bitmap = frameBitmap
                frameBitmap = New Bitmap(width, height, Drawing.Imaging.PixelFormat.Format32bppRgb)
                If old IsNot Nothing Then old.Dispose()
            End If
            Dim rect = New Rectangle(0, 0, width, height)
            Dim data = frameBitmap.LockBits(rect, Drawing.Imaging.ImageLockMode.WriteOnly, Drawing.Imaging.PixelFormat.Format32bppRgb)
            Try
                ' Rows are copied one at a time because the source pitch and the bitmap stride can
                ' differ. Each row moves width × 4 bytes, for example 2560 for a 640-wide frame,
                ' so the source must hold height rows of pitch bytes.
                Dim rowBytes As Integer = width * 4
                For y As Integer = 0 To height - 1
                    CopyMemory(IntPtr.Add(data.Scan0, y * data.Stride), IntPtr.Add(source, y * pitch), CUInt(rowBytes))
                Next
            Finally
                frameBitmap.UnlockBits(data)
            End Try
            ' Unlike the other setters, this raises no Changed; listeners learn of the new frame
            ' only when Notify is called.
            visualKind = StageVisual.Video
        End SyncLock
    End Sub

    Public Sub Notify()
        RaiseEvent Changed(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' RtlMoveMemory from kernel32 copies count bytes from src to dest.
    ''' </summary>
    <Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint:="RtlMoveMemory")>
    Private Shared Sub CopyMemory(dest As IntPtr, src As IntPtr, count As UInteger)
    End Sub
End Class
