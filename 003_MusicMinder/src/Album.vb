''' <summary>
''' One album: a folder of audio files, with the disc folders merged into it when asked. The worker
''' changes it and the window reads it.
''' </summary>
Public Class Album

    ''' <summary>The full path of the album's folder.</summary>
    Public Property Folder As String

    ''' <summary>The tracks, as paths relative to Folder, e.g. "Disc 1\01.flac".</summary>
    Public ReadOnly Property Tracks As New List(Of String)

    ''' <summary>The size of each track in bytes, indexed like Tracks.</summary>
    Public ReadOnly Property TrackSizes As New List(Of Long)

    Public Property IsCompilation As Boolean

    ''' <summary>Why the album counts as a compilation, or Nothing.</summary>
    Public Property CompilationReason As String

    Public ReadOnly Property TrackCount As Integer
        Get
            Return Tracks.Count
        End Get
    End Property

    Public ReadOnly Property TotalBytes As Long
        Get
            Return TrackSizes.Sum()
        End Get
    End Property

    ''' <summary>The folder's name with its parent's, e.g. "Artist — Album".</summary>
    Public ReadOnly Property DisplayName As String
        Get
            Dim Trimmed As String = Folder.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
            Dim Parent As String = IO.Path.GetFileName(IO.Path.GetDirectoryName(Trimmed))
            Return If(String.IsNullOrEmpty(Parent), IO.Path.GetFileName(Trimmed), Parent & " — " & IO.Path.GetFileName(Trimmed))
        End Get
    End Property

    ''' <summary>
    ''' The index of the track that a byte offset into the album falls in: after k whole tracks it
    ''' is k, and never past the last track.
    ''' </summary>
    Public Function TrackAt(BytesDone As Long) As Integer
        Dim Sum As Long = 0
        For Index = 0 To TrackSizes.Count - 1
            Sum += TrackSizes(Index)
            If BytesDone < Sum Then Return Index
        Next
        Return Math.Max(0, TrackCount - 1)
    End Function

End Class
