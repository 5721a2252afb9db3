Imports System.IO
Imports TelnoTix

Public Class CreditFix
    Public Property Track As String
    Public Property Changed As Boolean
    Public Property Note As String
End Class

Public Module CreditFixer

    ''' <summary>
    ''' Put the track's credit fields into shape: normalize the artist,
    ''' album artist and title and save the tag when any of them changed.
    ''' Works on disk per track.
    ''' </summary>
    ''' <param name="Folder">Album folder.</param>
    ''' <param name="Track">Track file name.</param>
    ''' <param name="PreserveDates">Keep the file's last-modified date.</param>
    ''' <param name="Token">Cooperative cancel.</param>
    ''' <returns>A result naming what changed, or the failure reason.</returns>
    Public Function Fix(Folder As String, Track As String, PreserveDates As Boolean, Token As Threading.CancellationToken) As CreditFix
        Dim Result As New CreditFix With {.Track = Track}
        Dim PathName As String = Path.Combine(Folder, Track)
        Try
            Token.ThrowIfCancellationRequested()
            ' This is read before the tag is opened, since saving changes the last-write time.
            Dim WasWritten As DateTime = File.GetLastWriteTime(PathName)
            Using File As TagLib.File = TagLib.File.Create(PathName)
                Dim Out As TelnoTix.ArtistCredits.Outcome =
                TelnoTix.ArtistCredits.Normalize(File.Tag.Performers, File.Tag.AlbumArtists, File.Tag.Title)
                ' When nothing changed, the file is not saved and its date is left alone.
                If Not Out.Changed Then Return Result

                Dim Notes As New List(Of String)
                If Out.ArtistChanged Then
                    ' Each note is built before the assignment so it records the old value.
                    Notes.Add($"artist ""{Show(File.Tag.Performers)}"" → ""{Out.Artist}""")
                    ' An empty result clears the field instead of storing one empty entry.
                    File.Tag.Performers = If(String.IsNullOrEmpty(Out.Artist), Array.Empty(Of String)(), {Out.Artist})
                End If
                If Out.AlbumArtistChanged Then
                    Notes.Add($"album artist ""{Show(File.Tag.AlbumArtists)}"" → ""{Out.AlbumArtist}""")
                    File.Tag.AlbumArtists = If(String.IsNullOrEmpty(Out.AlbumArtist), Array.Empty(Of String)(), {Out.AlbumArtist})
                End If
                If Out.TitleChanged Then
                    Notes.Add($"title ""{File.Tag.Title}"" → ""{Out.Title}""")
                    File.Tag.Title = Out.Title
                End If
                File.Save()
                Result.Changed = True
                Result.Note = String.Join("; ", Notes)
            End Using
            ' The date is restored only after Using closes the file, so the close cannot stamp a
            ' newer time.
            If PreserveDates Then File.SetLastWriteTime(PathName, WasWritten)
        Catch Ex As OperationCanceledException
            Throw
        Catch Ex As Exception
            Result.Note = "credits not changed: " & Ex.Message
        End Try
        Return Result
    End Function
    Private Function Show(Values() As String) As String
        If Values Is Nothing OrElse Values.Length = 0 Then Return ""
        Return String.Join(" // ", Values)
    End Function
End Module
