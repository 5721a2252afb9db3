''' <summary>
''' Carries one progress report from a job. Kind names the stage being reported, from searching
''' through each album's start, progress and finish to the end. The other properties hold folder and
''' album counts, the current folder or album, its cover, bytes done, a per-album result or the
''' final summary.
''' </summary>
Public Class JobUpdate


    Public Enum Kinds
        Searching
        Found
        AlbumStarted
        AlbumProgress
        AlbumFinished
        RollingUp
        Finished
    End Enum


    Public Property Kind As Kinds


    Public Property FoldersSeen As Integer

    Public Property AlbumsFound As Integer

    Public Property CurrentFolder As String


    Public Property Index As Integer

    Public Property Total As Integer

    Public Property TotalTracks As Integer

    Public Property Album As Album

    Public Property Cover As Image


    Public Property BytesDone As Long


    Public Property Result As AlbumResult


    Public Property Summary As JobSummary

End Class
