''' <summary>Finds the cover image of a music folder.</summary>
Public Module AlbumArt

    Private ReadOnly Names As String() = {"cover", "folder", "front", "album"}
    Private ReadOnly Extensions As String() = {".jpg", ".png"}

    ''' <summary>The folder's cover: cover, folder, front or album, as .jpg or .png; "" when there is none or Path is not a folder.</summary>
    Public Function In_(Path As String) As String
        Try
            If String.IsNullOrEmpty(Path) OrElse Not IO.Directory.Exists(Path) Then Return ""
            Dim Files = IO.Directory.GetFiles(Path)
            For Each Name In Names
                For Each Extension In Extensions
                    Dim Found = Files.FirstOrDefault(Function(F) String.Equals(IO.Path.GetFileName(F), Name & Extension, StringComparison.OrdinalIgnoreCase))
                    If Found IsNot Nothing Then Return Found
                Next
            Next
        Catch ex As Exception
        End Try
        Return ""
    End Function

End Module
