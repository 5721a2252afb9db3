' Builds a version string from the executing assembly file's last-write date as yyyy.MM.dd, or
' returns empty when that fails.
Option Strict On
Option Explicit On


Public Module LibVersion

    Public Function GetLibraryVersion() As String
        Try
            Dim Loc As String = System.Reflection.Assembly.GetExecutingAssembly().Location
            Dim FInfo As New System.IO.FileInfo(Loc)
            Return FInfo.LastWriteTime.ToString("yyyy.MM.dd")
        Catch
            Return ""
        End Try
    End Function

End Module
