''' <summary>
''' Wordmark is member 0, so an unset value of this type means Wordmark.
''' </summary>
Public Enum StageVisual
    Wordmark
    TitleCard
    Video
End Enum
