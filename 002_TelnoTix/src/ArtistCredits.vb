Imports System.Text.RegularExpressions

''' <summary>
''' Formats artist credits as "Artist; Guest; Guest": several performers, or one credit joined by
''' "feat.", "ft.", "featuring" or ";", become one value, and a "(feat. X)" or "[feat. X]" in the title
''' moves into the artist credit. A name with "&amp;", "," or "/" (AC/DC, Simon &amp; Garfunkel) stays whole.
''' </summary>
Public Class ArtistCredits

    ''' <summary>The formatted fields; "" clears a field.</summary>
    Public Class Outcome
        Public Property Changed As Boolean
        Public Property ArtistChanged As Boolean
        Public Property AlbumArtistChanged As Boolean
        Public Property TitleChanged As Boolean
        Public Property Artist As String = ""
        Public Property AlbumArtist As String = ""
        Public Property Title As String = ""
    End Class

    Private Shared ReadOnly Joiners As New Regex("\s+(?:feat\.?|ft\.|featuring)\s+|\s*;\s*", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
    Private Shared ReadOnly GuestInTitle As New Regex("\s*[\(\[]\s*(?:feat\.?|ft\.|featuring)\s+([^\)\]]+)[\)\]]", RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    Public Shared Function Normalize(Performers As String(), AlbumArtists As String(), Title As String) As Outcome
        Dim Result As New Outcome With {.Title = If(Title, "")}
        Dim Artists = Names(Performers)

        Dim Guest = GuestInTitle.Match(Result.Title)
        If Guest.Success Then
            Result.Title = GuestInTitle.Replace(Result.Title, "", 1).Trim()
            For Each Name In Names({Guest.Groups(1).Value})
                If Not Artists.Contains(Name, StringComparer.OrdinalIgnoreCase) Then Artists.Add(Name)
            Next
        End If

        Result.Artist = String.Join("; ", Artists)
        Result.AlbumArtist = String.Join("; ", Names(AlbumArtists))
        Result.ArtistChanged = Result.Artist <> OneValue(Performers)
        Result.AlbumArtistChanged = Result.AlbumArtist <> OneValue(AlbumArtists)
        Result.TitleChanged = Result.Title <> If(Title, "")
        Result.Changed = Result.ArtistChanged OrElse Result.AlbumArtistChanged OrElse Result.TitleChanged
        Return Result
    End Function

    ''' <summary>Every name in the credits, split at the joiners, without blanks or repeats.</summary>
    Private Shared Function Names(Credits As String()) As List(Of String)
        Dim Result As New List(Of String)
        For Each Credit In If(Credits, Array.Empty(Of String)())
            For Each Name In Joiners.Split(If(Credit, ""))
                Dim Trimmed = Name.Trim()
                If Trimmed <> "" AndAlso Not Result.Contains(Trimmed, StringComparer.OrdinalIgnoreCase) Then Result.Add(Trimmed)
            Next
        Next
        Return Result
    End Function

    ''' <summary>The field as it is stored now: its one value, or the values as they would be written together.</summary>
    Private Shared Function OneValue(Values As String()) As String
        If Values Is Nothing OrElse Values.Length = 0 Then Return ""
        Return If(Values.Length = 1, If(Values(0), ""), Chr(0) & String.Join(Chr(0), Values))
    End Function

End Class
