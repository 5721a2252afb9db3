''' <summary>
''' Names each result one album can end with, from scanned or fixed to failed.
''' </summary>
Public Enum AlbumOutcome
    Scanned
    TagsRemoved
    Fixed
    ScannedWithWarnings
    AlreadyTagged
    Failed
End Enum
