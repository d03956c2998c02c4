''' <summary>
''' The three outcomes a song-removal prompt can return.
''' </summary>
Public Enum RemoveSongChoice
    Cancel
    LibraryOnly
    DeleteFile
End Enum
