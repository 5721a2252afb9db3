' Judges whether an album is a compilation, and separately whether it is classical music,
' returning a readable reason or Nothing. Both look at the folder path first and then at tags read
' with TagLib from an evenly spread sample of at most six tracks, skipping files that cannot be
' read.
Imports System.Text.RegularExpressions

Public Module CompilationDetector

    Const SampleSize As Integer = 6

    Private ReadOnly VariousArtists As New Regex("^(various(\s+artists)?|va|v\.\s*a\.|verschiedene(\s+interpreten)?|compilation)$", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
    Private ReadOnly CompilationFolders As New Regex("^(various\s+artists|various|va|compilations?|samplers?|mixes|mixtapes?)$", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
    Private ReadOnly CollectionTitles As New Regex("\b(best\s+of|greatest\s+hits|anthology|the\s+essential|the\s+very\s+best|hits\s+collection|the\s+collection|singles\s+collection|the\s+singles|the\s+hits)\b", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
    ''' <summary>
    ''' Separators must have spaces around them, so "A feat. B" splits but "AC/DC" does not.
    ''' </summary>
    Private ReadOnly Collaborators As New Regex("\s+(feat\.?|featuring|ft\.?|with|vs\.?|&|and|x|,|/)\s+", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
    Private ReadOnly ClassicalFolderWords As New Regex("\b(classical|classic(al)?\s+music|opera|operatic|choral|baroque|klassik|early\s+music|lieder|oratorio|cantata|concerto|sonata|symphon(y|ies)\s*(no|nr|#|\d))", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
    Private ReadOnly ClassicalGenreWords As New Regex("\b(classical|opera|operatic|choral|chamber|symphon|orchestral|baroque|klassik|early\s+music|lieder|oratorio|renaissance|medieval|romantic\s+era)", RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    ''' <summary>
    ''' Checks run in order: folder names, the album folder's own name, then the sampled tags. A
    ''' Various Artists album artist returns at once; any other album artist returns Nothing,
    ''' however many performers differ.
    ''' </summary>
    Public Function Examine(Album As Album) As String

        For Each Part In Album.Folder.Split({"\"c, "/"c}, StringSplitOptions.RemoveEmptyEntries)
            ' Brackets, underscores and dashes are stripped so "[Various]" or "_va_" still match
            ' the whole-word pattern.
            Dim Bare = Part.Trim().Trim("("c, ")"c, "["c, "]"c, "{"c, "}"c, "_"c, "-"c, " "c)
            If CompilationFolders.IsMatch(Bare) Then Return "filed under """ & Part.Trim() & """"
        Next

        ' Trailing separators are removed so a path ending in "\" still yields the album folder's
        ' name.
        Dim Leaf = IO.Path.GetFileName(Album.Folder.TrimEnd("\"c, "/"c))
        If CollectionTitles.IsMatch(Leaf) Then Return "titled """ & Leaf & """"

        Dim AlbumArtists As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim Performers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim Read As Integer = 0

        For Each One In Sample(Album.Tracks)

            Try

                Using F = TagLib.File.Create(IO.Path.Combine(Album.Folder, One))

                    Dim AlbumName = F.Tag.Album
                    If Not String.IsNullOrWhiteSpace(AlbumName) AndAlso CollectionTitles.IsMatch(AlbumName) Then Return "album is """ & AlbumName.Trim() & """"

                    Dim AlbumArtist = F.Tag.FirstAlbumArtist
                    If Not String.IsNullOrWhiteSpace(AlbumArtist) Then
                        If VariousArtists.IsMatch(AlbumArtist.Trim()) Then Return "album artist is """ & AlbumArtist.Trim() & """"
                        AlbumArtists.Add(AlbumArtist.Trim())
                    End If

                    Dim Performer = F.Tag.FirstPerformer
                    ' Only the lead name is kept, so "A feat. B" and "A & C" count as one artist.
                    If Not String.IsNullOrWhiteSpace(Performer) Then Performers.Add(LeadArtist(Performer))
                    Read += 1

                End Using

            Catch Ex As Exception
                'cannot read this file
            End Try

        Next

        If AlbumArtists.Count > 0 Then Return Nothing

        ' Performers "A feat. B", "A & C" and "D" give {A, D}: "2 different artists among 3 tracks
        ' read".
        If Performers.Count >= 2 Then Return $"{Performers.Count} different artists among {Read} tracks read"

        Return Nothing

    End Function

    ''' <summary>
    ''' Returns on the first classical word found in a folder name, or else in a sampled track's
    ''' genre.
    ''' </summary>
    Public Function ExamineForClassical(Album As Album) As String

        For Each Part In Album.Folder.Split({"\"c, "/"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim Bare = Part.Trim().Trim("("c, ")"c, "["c, "]"c, "{"c, "}"c, "_"c, "-"c, " "c)
            If ClassicalFolderWords.IsMatch(Bare) Then Return "filed under """ & Part.Trim() & """"
        Next

        For Each One In Sample(Album.Tracks)

            Try

                Using F = TagLib.File.Create(IO.Path.Combine(Album.Folder, One))

                    Dim Genre = F.Tag.FirstGenre
                    If Not String.IsNullOrWhiteSpace(Genre) AndAlso ClassicalGenreWords.IsMatch(Genre) Then Return "genre is """ & Genre.Trim() & """"

                End Using

            Catch Ex As Exception
                'cannot read this file
            End Try

        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Beyond six tracks it picks evenly spaced indices: 20 tracks give a step of 3.33 and indices
    ''' 0, 3, 6, 10, 13 and 16.
    ''' </summary>
    Private Function Sample(Tracks As IReadOnlyList(Of String)) As IEnumerable(Of String)

        If Tracks.Count <= SampleSize Then

            Return Tracks

        Else

            Dim [Step] As Double = Tracks.Count / SampleSize

            Return Enumerable.Range(0, SampleSize).Select(Function(I) Tracks(CInt(Math.Floor(I * [Step]))))

        End If

    End Function

    ''' <summary>
    ''' Returns the text before the first collaborator separator, trimmed.
    ''' </summary>
    Private Function LeadArtist(Performer As String) As String
        Return Collaborators.Split(Performer.Trim())(0).Trim()
    End Function

End Module
