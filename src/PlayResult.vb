''' <summary>What happened when we tried to play a file.</summary>
Public Class PlayResult
    ''' <summary>
    ''' Ok can be true with a Warning set, such as a CD+G with no paired audio.
    ''' </summary>
    Public Property Ok As Boolean
    Public Property Warning As String
End Class
