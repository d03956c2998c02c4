''' <summary>
''' One catalogued file keyed by its full path; the scanner compares FileMtimeUtc, a round-trip UTC
''' string, to skip unchanged files.
''' </summary>
Public Class Song
    Public Property Id() As Long
    Public Property Title() As String
    Public Property Artist() As String
    Public Property FilePath() As String
    Public Property DurationMs() As Integer?
    Public Property Format() As String
    Public Property FileMtimeUtc() As String
    Public Property PlayCount() As Integer
End Class
