''' <summary>
''' Holds the outcome of one job run: whether it was cancelled or preview-only, its counts, elapsed
''' time and log path, plus the unreadable items and failed album results, whose lists exist from
''' construction and cannot be replaced.
''' </summary>
Public Class JobSummary

    Public Property Cancelled As Boolean
    Public Property PreviewOnly As Boolean

    Public Property AlbumsFound As Integer
    Public Property Scanned As Integer
    Public Property AlreadyTagged As Integer
    Public Property Problems As Integer
    Public Property TracksScanned As Integer
    Public Property Elapsed As TimeSpan

    Public Property LogPath As String

    Public ReadOnly Property Unreadable As New List(Of String)
    Public ReadOnly Property Failures As New List(Of AlbumResult)

End Class
