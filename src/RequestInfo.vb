''' <summary>
''' Mutable record pairing a requester with a table name, both plain strings with no validation.
''' </summary>
Public Class RequestInfo
    Public Property Requester As String
    Public Property TableName As String
End Class
