Imports System.IO
Imports System.Text.RegularExpressions
Imports TelnoTix

''' <summary>
''' Finds the albums under the folders given: every folder that holds audio files is one, and with
''' MergeDiscs its "Disc N" or "CD N" subfolders join it.
''' </summary>
Public Class AlbumFinder

    ''' <summary>What a search found.</summary>
    Public Class Found
        Public ReadOnly Property Albums As IList(Of Album) = New List(Of Album)
        Public ReadOnly Property Unreadable As New List(Of String)
        Public Property FoldersSeen As Integer
    End Class

    Private Shared ReadOnly DiscFolder As New Regex("^(disc|disk|cd)\s*\d+\b", RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    ''' <summary>
    ''' Walks the roots, reporting (folders seen, albums found, current folder) as it goes.
    ''' </summary>
    Public Shared Function Find(Roots As IList(Of String), MergeDiscs As Boolean,
                                Progress As Action(Of Integer, Integer, String), Token As Threading.CancellationToken) As Found
        Dim Result As New Found
        Dim Pending As New Stack(Of String)
        ' A file given as a root stands for its folder.
        For Each Root In Roots.Reverse()
            Pending.Push(If(File.Exists(Root), Path.GetDirectoryName(Path.GetFullPath(Root)), Root))
        Next
        Dim Seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Do While Pending.Count > 0
            Token.ThrowIfCancellationRequested()
            Dim Folder = Pending.Pop()
            If Not Seen.Add(Path.GetFullPath(Folder)) Then Continue Do
            Result.FoldersSeen += 1
            Progress?.Invoke(Result.FoldersSeen, Result.Albums.Count, Folder)

            Try
                Dim Here As New Album With {.Folder = Folder}
                AddTracks(Here, Folder, "")
                Dim Subfolders = Directory.GetDirectories(Folder).OrderBy(Function(D) D, StringComparer.OrdinalIgnoreCase).ToList()
                If MergeDiscs Then
                    For Each Disc In Subfolders.Where(Function(D) DiscFolder.IsMatch(Path.GetFileName(D))).ToList()
                        Result.FoldersSeen += 1
                        AddTracks(Here, Disc, Path.GetFileName(Disc))
                        Subfolders.Remove(Disc)
                    Next
                End If
                If Here.TrackCount > 0 Then Result.Albums.Add(Here)
                For Index = Subfolders.Count - 1 To 0 Step -1
                    Pending.Push(Subfolders(Index))
                Next
            Catch Ex As Exception When TypeOf Ex Is UnauthorizedAccessException OrElse TypeOf Ex Is IOException
                Result.Unreadable.Add(Folder)
            End Try
        Loop

        Return Result
    End Function

    ''' <summary>Adds a folder's audio files to the album, named relative to the album's folder.</summary>
    Private Shared Sub AddTracks(Album As Album, Folder As String, Prefix As String)
        ' AudioFixer's working files (name.musicminder-tmp.ext) are never tracks.
        For Each Info In New DirectoryInfo(Folder).GetFiles().
                Where(Function(F) QualityTally.IsAudioFile(F) AndAlso F.Name.IndexOf(".musicminder-tmp.", StringComparison.OrdinalIgnoreCase) < 0).
                OrderBy(Function(F) F.Name, StringComparer.OrdinalIgnoreCase)
            Album.Tracks.Add(If(Prefix = "", Info.Name, Path.Combine(Prefix, Info.Name)))
            Album.TrackSizes.Add(Info.Length)
        Next
    End Sub

End Class
