''' <summary>
''' Plain mutable record with no validation; PlayedUtc is kept as a String rather than a date type.
''' </summary>
Public Class HistoryEntry
    Public Property Title As String
    Public Property Artist As String
    Public Property Requester As String
    Public Property TableName As String
    Public Property PlayedUtc As String
End Class
