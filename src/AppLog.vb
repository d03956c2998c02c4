Imports System.IO

''' <summary>
''' The program's log: one time-stamped line per message, appended to AppPaths.LogFile. It is
''' called from any thread, LibVLC's own among them, and never throws into its caller.
''' </summary>
Public Module AppLog

    Private ReadOnly gate As New Object

    Public Sub Write(message As String)
        Try
            Dim line As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture) &
                "  " & message & Environment.NewLine
            ' One writer at a time, so lines from different threads never interleave.
            SyncLock gate
                Dim logPath As String = AppPaths.LogFile()
                Directory.CreateDirectory(Path.GetDirectoryName(logPath))
                File.AppendAllText(logPath, line)
            End SyncLock
        Catch
            ' A log that cannot be written must not stop the show.
        End Try
    End Sub

End Module
