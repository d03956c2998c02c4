''' <summary>
''' Status strings for queue entries; the queue grid compares an entry's Status against them to
''' colour its row.
''' </summary>
Public Module QueueStatus
    Public Const Queued As String = "Queued"
    Public Const Playing As String = "Playing"
    Public Const Played As String = "Played"
End Module
