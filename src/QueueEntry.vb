''' <summary>
''' Holds one queue row as plain properties; SongId is nullable, so an entry may carry no song id at
''' all.
''' </summary>
Public Class QueueEntry
    Public Property Id() As Long
    Public Property SongId() As Long?
    Public Property Title() As String
    Public Property Artist() As String
    Public Property FilePath() As String
    Public Property Requester() As String
    Public Property TableName() As String
    Public Property Status() As String
    Public Property SortOrder() As Integer
End Class
