' Finds an album's cover image by trying image files in the album folder, then in the first
' track's own folder if that differs, before falling back to a picture embedded in the first
' track's tag. The folder search tries the listed base names in order, then falls back to the rest
' by file size. Every successful load goes through FromBytes, which copies the decoded image so no
' file or stream is held. A failure at any step gives Nothing rather than throwing.
Imports System.IO

Public Module CoverArt

    Private ReadOnly PreferredNames() As String = {
        "cover", "folder", "front", "album", "albumart", "albumartsmall", "thumb"}

    Private ReadOnly ImageExtensions() As String = {
        ".jpg", ".jpeg", ".png", ".bmp", ".gif", ".webp"}

    ' Folder first — look for a folder.jpg style file, then fall
    ' back to a picture embedded in the album's first track.
    Public Function Find(Album As Album) As Image

        Dim Roots As New List(Of String)({Album.Folder})
        If Album.Tracks.Count > 0 Then
            ' If Tracks(0) is "CD1\01.mp3", Dir is the album folder plus "CD1" and becomes a
            ' second root; a bare "01.mp3" gives the album folder itself, so it is not searched
            ' twice.
            Dim Dir As String =
                Path.GetDirectoryName(Path.Combine(Album.Folder, Album.Tracks(0)))
            If Not String.Equals(Dir, Album.Folder, StringComparison.OrdinalIgnoreCase) Then
                Roots.Add(Dir)
            End If
        End If

        For Each Root As String In Roots
            Dim Cover As Image = FromFolder(Root)
            If Cover IsNot Nothing Then Return Cover
        Next

        If Album.Tracks.Count > 0 Then
            Return Embedded(Path.Combine(Album.Folder, Album.Tracks(0)))
        End If
        Return Nothing
    End Function

    Private Function FromFolder(Folder As String) As Image
        Dim Images() As FileInfo
        Try
            Images = New DirectoryInfo(Folder).GetFiles()
        Catch Ex As Exception
            ' A missing or unreadable folder gives Nothing, so Find moves on to the next root.
            Return Nothing
        End Try
        Dim Candidates As List(Of FileInfo) =
            Images.Where(
        Function(ByVal F As FileInfo) ImageExtensions.Contains(F.Extension, StringComparer.OrdinalIgnoreCase)).ToList()
        If Candidates.Count = 0 Then Return Nothing

        For Each Preferred As String In PreferredNames
            Dim Chosen As String = Preferred
            Dim Hit As FileInfo =
                Candidates.FirstOrDefault(
            Function(ByVal F As FileInfo) String.Equals(Path.GetFileNameWithoutExtension(F.Name), Chosen, StringComparison.OrdinalIgnoreCase))
            If Hit IsNot Nothing Then
                ' A preferred file that fails to decode falls through to the next name and then to
                ' the size-ordered pass.
                Dim Loaded As Image = Load(Hit.FullName)
                If Loaded IsNot Nothing Then Return Loaded
            End If
        Next
        ' Largest first, so a 400 KB scan wins over a 12 KB thumbnail.
        For Each B As FileInfo In Candidates.OrderByDescending(Function(ByVal I As FileInfo) I.Length)
            Dim Loaded As Image = Load(B.FullName)
            If Loaded IsNot Nothing Then Return Loaded
        Next
        Return Nothing
    End Function

    ' Load without locking the file — pull the bytes and copy the
    ' bitmap out through a temp stream.
    Private Function Load(PathName As String) As Image
        Try
            Return FromBytes(File.ReadAllBytes(PathName))
        Catch Ex As Exception
            Return Nothing
        End Try
    End Function

    Private Function Embedded(TrackPath As String) As Image
        Try
            Using File As TagLib.File = TagLib.File.Create(TrackPath)
                Dim Pics() As TagLib.IPicture = File.Tag.Pictures
                If Pics Is Nothing OrElse Pics.Length = 0 Then Return Nothing
                Dim Front As TagLib.IPicture = Pics.FirstOrDefault(
                Function(ByVal P As TagLib.IPicture) P.Type = TagLib.PictureType.FrontCover)
                ' With no FrontCover-typed picture, the first picture of any type is used.
                If Front Is Nothing Then Front = Pics(0)
                Return FromBytes(Front.Data.Data)
            End Using
        Catch Ex As Exception
            Return Nothing
        End Try
    End Function

    Private Function FromBytes(Bytes() As Byte) As Image
        Using Stream As New MemoryStream(Bytes)
            Using Raw As Image = Image.FromStream(Stream)
                ' Image.FromStream needs its stream open for the image's lifetime, so the pixels
                ' are copied into a new Bitmap before both are disposed.
                Return New Bitmap(Raw)
            End Using
        End Using
    End Function
End Module
