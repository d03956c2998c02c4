Imports System.IO

''' <summary>
''' Where the program finds its VLC libraries and keeps its data. The data lives in the user's
''' local application data folder, so each user (and each HOME) has a library of its own.
''' </summary>
Public Module AppPaths

    ''' <summary>
    ''' The folder ShowEngine checks for libvlc.dll and hands to Core.Initialize. The build puts
    ''' the VLC libraries next to the program. LibVLCSharp takes no folder on Linux, where it loads
    ''' the system libvlc itself, so there the answer is empty: the working folder becomes the
    ''' program's, and the checks find the files the build put there.
    ''' </summary>
    Public Function LibVlcDirectory() As String
        Dim programFolder As String = AppDomain.CurrentDomain.BaseDirectory
        If Environment.OSVersion.Platform <> PlatformID.Unix Then Return programFolder
        Environment.CurrentDirectory = programFolder
        Return ""
    End Function

    ''' <summary>The SQLite library: songs, folders, tonight's queue, history and settings.</summary>
    Public Function DatabaseFile() As String
        Return Path.Combine(DataFolder(), "library.db")
    End Function

    ''' <summary>The one saved copy that Save song data writes and Load saved song data reads.</summary>
    Public Function SongDataFile() As String
        Return Path.Combine(DataFolder(), "song-data.db")
    End Function

    ''' <summary>The log AppLog appends to, beside the data.</summary>
    Public Function LogFile() As String
        Return Path.Combine(DataFolder(), "selroRia.log")
    End Function

    Private Function DataFolder() As String
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "selroRia")
    End Function

End Module
