Public Module DropPreview

    Private Const FolderBudget As Integer = 40

    Private Declare Unicode Function SHGetStockIconInfo Lib "shell32.dll" (
        ByVal siid As Integer, ByVal uFlags As UInteger,
        ByRef psii As SHSTOCKICONINFO) As Integer

    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential, CharSet:=Runtime.InteropServices.CharSet.Unicode)>
    Private Structure SHSTOCKICONINFO
        Public cbSize As UInteger
        Public hIcon As IntPtr
        Public iSysImageIndex As Integer
        Public iIcon As Integer
        ''' <summary>
        ''' 260 matches the native fixed path buffer. A different size shifts the layout the shell
        ''' writes into.
        ''' </summary>
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=260)>
        Public szPath As String
    End Structure

    ' The icon at an index of an icon library, in one size (the low word of nIconSize); the
    ' handle it gives is freed with DestroyIcon.
    Private Declare Unicode Function SHDefExtractIcon Lib "shell32.dll" (
        ByVal pszIconFile As String, ByVal iIndex As Integer, ByVal uFlags As UInteger,
        ByRef phiconLarge As IntPtr, ByVal phiconSmall As IntPtr, ByVal nIconSize As UInteger) As Integer

    Private Declare Function DestroyIcon Lib "user32.dll" (ByVal hIcon As IntPtr) As Boolean

    Private Const SIID_FOLDER As Integer = 3
    ''' <summary>
    ''' Zero asks only for szPath and iIcon, so no icon handle comes back that would need
    ''' destroying.
    ''' </summary>
    Private Const SHGSI_ICONLOCATION As UInteger = 0

    Private ReadOnly CoverNames() As String = {"cover", "folder", "front", "album"}
    Private ReadOnly ImageExtensions() As String = {
        ".jpg", ".jpeg", ".png", ".bmp", ".gif", ".webp"}

    ' A cover for the folder picture — a root's own cover first, then
    ' its subfolders, breadth-first up to the budget, so a stock parent
    ' with covered subfolders still shows art.
    Public Function FirstCover(Roots As IEnumerable(Of String)) As Image

        Dim Queue As New Queue(Of String)(Roots)
        Dim Examined As Integer = 0
        ' Examined counts every dequeued folder, roots included, so at most 40 folders are listed
        ' however deep the tree is.
        While Queue.Count > 0 AndAlso Examined < FolderBudget
            Dim Folder As String = Queue.Dequeue()
            Examined += 1
            Dim Dir As New System.IO.DirectoryInfo(Folder)
            Try
                Dim Files() As IO.FileInfo = Dir.GetFiles()
                ' Names drive the outer loop so a cover file wins over a folder file whatever
                ' order GetFiles returns.
                For Each Name As String In CoverNames
                    For Each File As IO.FileInfo In Files
                        If ImageExtensions.Contains(File.Extension, StringComparer.OrdinalIgnoreCase) AndAlso
                                String.Equals(IO.Path.GetFileNameWithoutExtension(File.Name),
                                              Name, StringComparison.OrdinalIgnoreCase) Then
                            Dim Loaded As Image = LoadImage(File.FullName)
                            If Loaded IsNot Nothing Then Return Loaded
                        End If
                    Next
                Next
                ' Sorting makes the breadth-first order, and so the chosen cover, the same on
                ' every run.
                For Each Subfolder As IO.DirectoryInfo In Dir.GetDirectories().
                        OrderBy(Function(ByVal D As IO.DirectoryInfo) D.Name, StringComparer.OrdinalIgnoreCase)
                    ' Links and junctions are not followed, so a looping link cannot refill the
                    ' queue and the search stays inside the real tree.
                    If (Subfolder.Attributes And IO.FileAttributes.ReparsePoint) = 0 Then Queue.Enqueue(Subfolder.FullName)
                Next
            Catch Ex As Exception
                ' Unreadable folder — keep looking.
            End Try
        End While
        Return Nothing
    End Function

    ' The first Max folders and files of Folder, folders first, each
    ' exactly once ("\"-suffixed for folders).
    Public Function Contents(Folder As String, Optional Max As Integer = 200) As List(Of String)
        Dim Lines As New List(Of String)
        Try
            Dim Dir As New System.IO.DirectoryInfo(Folder)
            For Each Subfolder As IO.DirectoryInfo In
                    Dir.GetDirectories().OrderBy(Function(ByVal X As IO.DirectoryInfo) X.Name, StringComparer.OrdinalIgnoreCase)
                Lines.Add(Subfolder.Name & "\")
                ' Max counts folders and files together. With a Max of zero or less, one entry is
                ' still returned.
                If Lines.Count >= Max Then Return Lines
            Next

            For Each File As IO.FileInfo In
                    Dir.GetFiles().OrderBy(Function(ByVal X As IO.FileInfo) X.Name, StringComparer.OrdinalIgnoreCase)
                Lines.Add(File.Name)
                If Lines.Count >= Max Then Return Lines
            Next
        Catch Ex As Exception
            ' Unreadable folder — return what was listed.
        End Try
        Return Lines
    End Function

    ' A throwaway copy of an image file's pixel data, without locking
    ' the file the way Image.FromFile would.
    Private Function LoadImage(PathName As String) As Image
        Try
            Using Stream As New IO.MemoryStream(IO.File.ReadAllBytes(PathName))
                Using Raw As Image = Image.FromStream(Stream)
                    Return New Bitmap(Raw)
                End Using
            End Using
        Catch Ex As Exception
            Return Nothing
        End Try
    End Function

    ' The system's standard folder icon at the given pixel size, from
    ' the icon library — the same one Explorer uses. Nothing if the
    ' shell call or the extract fails, so the caller keeps its own
    ' fallback image.
    Public Function FolderIcon(Size As Integer) As Image
        Try
            ' cbSize must hold the structure's size or the shell call fails.
            Dim Info As New SHSTOCKICONINFO With {.cbSize = CUInt(System.Runtime.InteropServices.Marshal.SizeOf(GetType(SHSTOCKICONINFO)))}
            ' The result is an HRESULT, and anything other than zero is treated as failure.
            If SHGetStockIconInfo(SIID_FOLDER, SHGSI_ICONLOCATION, Info) <> 0 Then
                Return Nothing
            End If
            Dim Handle As IntPtr
            If SHDefExtractIcon(Info.szPath, Info.iIcon, 0, Handle, IntPtr.Zero, CUInt(Size)) <> 0 OrElse Handle = IntPtr.Zero Then
                Return Nothing
            End If
            Try
                Using Extracted As Icon = Icon.FromHandle(Handle)
                    ' ToBitmap copies the pixels, so the extracted icon can be disposed.
                    Return Extracted.ToBitmap()
                End Using
            Finally
                DestroyIcon(Handle)
            End Try
        Catch Ex As Exception
            Return Nothing
        End Try
    End Function
End Module
