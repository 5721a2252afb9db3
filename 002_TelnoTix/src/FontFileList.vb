Imports System.IO

''' <summary>
''' List of font information.
''' </summary>
Public Class FontFileList
    Inherits List(Of FontFileInfo)

    ''' <summary>
    ''' Entries are lower case because extensions are lowered before comparison, so ".TTF" also
    ''' matches.
    ''' </summary>
    Private Shared ReadOnly FontFileExtensions As String() = {".ttf", ".otf", ".ttc", ".otc"}

    ''' <summary>
    ''' Create an instance and read a folder.
    ''' </summary>
    Public Sub New(ByVal FolderPath As String)
        LoadFromFolder(FolderPath)
    End Sub

    ''' <summary>
    ''' Create an instance and optionally read system fonts.
    ''' </summary>
    Public Sub New(Optional ByVal PreloadSystemFonts As Boolean = False)
        ' Without preloading the list starts empty. Each call to LoadFromSystem appends again, so
        ' repeated calls add duplicates.
        If PreloadSystemFonts Then LoadFromSystem()
    End Sub

    Private Sub LoadFromFolder(ByVal FolderPath As String)
        ' A missing folder leaves the list unchanged, and subfolders are not scanned.
        If Directory.Exists(FolderPath) Then
            For Each file In Directory.GetFiles(FolderPath)
                If FontFileExtensions.Contains(Path.GetExtension(file).ToLower()) Then
                    Try
                        ' A file that cannot be read as a font is skipped, so one bad file does
                        ' not stop the rest of the folder from loading.
                        Add(New FontFileInfo(file))
                    Catch ex As Exception
                        ' Ignored
                    End Try
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Reads font files stored in the Windows system folder.
    ''' </summary>
    Public Sub LoadFromSystem()
        Dim systemFontsPath = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.Windows),
        "Fonts"
        )
        LoadFromFolder(systemFontsPath)
    End Sub
End Class
