''' <summary>
''' Three choices for an album's tags: normalize them, remove them, or leave them.
''' </summary>
Public Enum TagAction
    Normalize
    RemoveTags
    LeaveTags
End Enum
