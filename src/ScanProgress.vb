''' <summary>A progress snapshot pushed from the scan thread to the UI.</summary>
Public Class ScanProgress
    Public Property Phase() As String
    ''' <summary>
    ''' Current and Total are zero while files are being listed, before the count is known.
    ''' </summary>
    Public Property Current() As Integer
    Public Property Total() As Integer
    Public Property Detail() As String
End Class

''' <summary>The outcome of a library scan.</summary>
Public Class ScanResult
    Public Property Kept() As Integer
    Public Property Updated() As Integer
    Public Property Removed() As Integer
    ''' <summary>
    ''' When set, the other counts cover only the work finished before cancellation.
    ''' </summary>
    Public Property Canceled() As Boolean
End Class
