''' <summary>Small pictures of files.</summary>
Public Module Thumbnails

    ''' <summary>
    ''' A picture of the file that fits in Size×Size, for the files GDI+ can read; Nothing otherwise.
    ''' The caller owns and disposes it. Flag is not used.
    ''' </summary>
    Public Function Of_(Path As String, Size As Integer, Flag As Boolean) As Image
        Try
            If String.IsNullOrEmpty(Path) OrElse Not IO.File.Exists(Path) OrElse Size <= 0 Then Return Nothing
            Using Stream As New IO.MemoryStream(IO.File.ReadAllBytes(Path)), Source As Image = Image.FromStream(Stream)
                Dim Factor As Double = Math.Min(1.0, Math.Min(Size / Source.Width, Size / Source.Height))
                Dim Result As New Bitmap(Math.Max(1, CInt(Source.Width * Factor)), Math.Max(1, CInt(Source.Height * Factor)))
                Using G As Graphics = Graphics.FromImage(Result)
                    G.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                    G.DrawImage(Source, 0, 0, Result.Width, Result.Height)
                End Using
                Return Result
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Module
