Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports TelnoTix.SuperAudio.Extensions
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Security.Cryptography

''' <summary>Data whereby you can tally audio files by grade and store that summary as a folder icon.</summary>
Public Class QualityTally
  ''' <summary>An INI section name used to store tally information.</summary>
  Public Const TallySection = "ZenratroAudio"
  ''' <summary>The name of the folder settings file read by the shell.</summary>
  Public Const DesktopIni = "desktop.ini"
  ''' <summary>The file name of the icon written into each folder.</summary>
  Public Const IconFile = "Folder.ico"
  ''' <summary>Icon images at least this many pixels wide show the folder's cover art, when there is one, instead of the chart.</summary>
  Private Const CoverFromEdge = 256
  ''' <summary>The shimmer texture laid faintly over each chart.</summary>
  Private Shared _Shimmer As Image

  ''' <summary>The distinct tally of album and song quality numbers.</summary>
  Private _Chart As New PieChart(Shimmer)
  ''' <summary>The distinct tally of album and song quality numbers.</summary>
  Public ReadOnly Property Chart As PieChart
    Get
      Return _Chart
    End Get
  End Property

  ''' <summary>Common extensions for audio files, which Windows or Zenratro are able to enumerate grades for.</summary>
  Private Shared ReadOnly AudioExtensions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
      ".mp3", ".mp2", ".flac", ".ogg", ".oga", ".opus",
      ".m4a", ".mp4", ".m4b", ".aac",                        ' MPEG-4 AAC/ALAC audio
      ".ac3", ".wma", ".wav", ".aiff", ".aif", ".aifc",
      ".wv", ".ape", ".mpc", ".tak"
  }
  ''' <summary>The sizes of the icon's images, largest first.</summary>
  Private Shared ReadOnly IconSizes As Integer() = {CoverFromEdge, 128, 64, 48, 32, 16}
  ''' <summary>Usual base names for cover-art files, checked in order of preference.</summary>
  Private Shared ReadOnly CoverNames As String() = {"cover", "front"}
  ''' <summary>Base file names that, even with image extensions, do not count as album cover-art.</summary>
  Private Shared ReadOnly NotACover As String() = {"folder", "albumart", "albumartsmall"}
  ''' <summary>File extensions for image files.</summary>
  Private Shared ReadOnly ImageExtensions As String() = {".jpg", ".jpeg", ".png", ".bmp", ".gif"}

  ''' <summary>
  ''' The order of these Add calls fixes each grade's slice index, which Add, ReadTally and
  ''' WriteMetadata all rely on.
  ''' </summary>
  Public Sub New()
    _Chart.Add(Color.Gold, "XQ")
    _Chart.Add(Color.Silver, "HQ")
    _Chart.Add(Color.Black, "SQ")
    _Chart.Add(Color.SandyBrown, "LQ")
  End Sub

  Public Sub Add(Grade As SuperAudio.AudioQuality, Optional Count As Single = 1)
    ' Slices are indexed by the AudioQuality value, so the enum's numeric values must equal the
    ' list positions of the slices added in the constructor, in that order.
    _Chart.Slices(Grade).Value += Count
  End Sub
  Public Sub AddBitrate(Kbps As Integer)
    If Kbps <= 0 Then Exit Sub
    Add(QualityOf(Kbps))
  End Sub

  ''' <summary>Adds a file's quality to our tally.</summary>
  ''' <param name="File">The audio file to consider.</param>
  Public Sub AddTrack(File As FileInfo)
    ' Any failure to open or read one file drops only that file; counts gathered so far are kept.
    Try
      ' Open the song file to read its tags:
      Using Data = TagLib.File.Create(File.FullName)
        ' Add this file's grade:
        Dim Kbps = BitrateOf(File, Data.Properties)
        ' A non-positive bitrate leaves the file out of the tally altogether.
        If Kbps <= 0 Then Exit Sub
        Dim SampleRate As Integer = 0, BitsPerSample As Integer = 0
        ' Without audio properties, sample rate and bit depth are passed as 0.
        If Data.Properties IsNot Nothing Then
          SampleRate = Data.Properties.AudioSampleRate
          BitsPerSample = Data.Properties.BitsPerSample
        End If
        Add(QualityOf(Kbps, LosslessKind(File, Data.Properties), SampleRate, BitsPerSample))
      End Using
    Catch Ex As Exception
      ' Ignore all file errors.
    End Try
  End Sub
  Public Sub AddSubfolderTallies(Folder As IO.DirectoryInfo)
    ' Enumerate folders:
    Dim Subfolders As IEnumerable(Of IO.DirectoryInfo)
    Try
      ' ToList forces the listing inside the Try, so a failure to enumerate ends here instead of
      ' escaping from the loop below.
      Subfolders = Folder.EnumerateDirectories().ToList
    Catch Ex As Exception
      Exit Sub
    End Try

    ' Add subfolders to me:
    For Each Subfolder In Subfolders
      ' Only subfolders that already hold a stored tally contribute. Their files are not re-read,
      ' so a subfolder's counts are only as current as its own desktop.ini.
      Dim SubTally = ReadTally(Subfolder)
      If SubTally Is Nothing Then Continue For
      For Each Grade As SuperAudio.AudioQuality In [Enum].GetValues(GetType(SuperAudio.AudioQuality))
        ' Counts are summed grade by grade, so nested folders roll up into this one.
        _Chart.Slices(Grade).Value += SubTally.Chart.Slices(Grade).Value
      Next
    Next
  End Sub

  Public ReadOnly Property Total As Single
    Get
      Return Chart.Total
    End Get
  End Property
  Public Overrides Function ToString() As String
    Return Chart.ToString
  End Function

#Region "File Handling"

  ''' <summary>Returns whether this is a common music file format.</summary>
  ''' <param name="File">The file to test.</param>
  Public Shared Function IsAudioFile(File As FileInfo) As Boolean
    Return AudioExtensions.Contains(File.Extension)
  End Function
  ''' <summary>Generates a tally of highly, normally, or substandard quality files in this folder.</summary>
  ''' <param name="Folder">The directory to enumerate.</param>
  ''' <param name="IncludeSubfolders">Whether to add the stored tallies of sub-directories as well.</param>
  Public Shared Function GradeFolder(Folder As IO.DirectoryInfo, Optional IncludeSubfolders As Boolean = False) As QualityTally
    Dim R As New QualityTally

    ' Enumerate files at this level:
    Try
      ' EnumerateFiles is lazy, so an access error partway through stops the scan but keeps the
      ' files already counted.
      For Each File As FileInfo In Folder.EnumerateFiles
        If Not IsAudioFile(File) Then Continue For
        R.AddTrack(File)
      Next
    Catch Ex As Exception
      ' Ignore any access errors.
    End Try

    ' Enumerate directories at this level to add their tallies:
    If IncludeSubfolders Then R.AddSubfolderTallies(Folder)
    Return R
  End Function
  ''' <summary>Retrieves a stored quality tally from a folder's metadata file.</summary>
  ''' <param name="Folder">A folder whose desktop.ini will be checked for tally data.</param>
  Public Shared Function ReadTally(Folder As DirectoryInfo) As QualityTally
    Dim DesktopPath = IO.Path.Combine(Folder.FullName, DesktopIni)
    If Not IO.File.Exists(DesktopPath) Then Return Nothing
    Try
      Using DesktopFile As New Settings(DesktopPath)
        ' Read in file counts per quality grade:
        Dim Result As New QualityTally
        ' A desktop.ini with no positive count in the tally section yields Nothing, so it is not
        ' mistaken for an empty tally.
        Dim AnyData = False
        For Each Grade As SuperAudio.AudioQuality In [Enum].GetValues(GetType(SuperAudio.AudioQuality))
          Dim Count As Single
          ' Missing keys default to "0"; unparsable, zero or negative counts are ignored.
          If Single.TryParse(DesktopFile.GetValue(TallySection, Grade.ToString, "0"), Count) AndAlso Count > 0 Then
            Result.Chart.Slices(Grade).Value += Count
            AnyData = True
          End If
        Next

        ' Return this salvaged tally:
        Return If(AnyData, Result, Nothing)
      End Using
    Catch Ex As Exception
      Return Nothing
    End Try
  End Function
  ''' <summary>Updates a special desktop.ini file and Folder.ico image.</summary>
  ''' <param name="Folder">The folder to create the metadata and icon file in.</param>
  Public Sub Stamp(Folder As IO.DirectoryInfo)
    ' Ensure there is at least one file counted, or else there is no point in writing a file and setting it as a folder icon.
    If Total = 0 Then Exit Sub
    ' The icon is written before desktop.ini points at it, and attributes are applied last, once
    ' both files exist.
    SaveIcon(IO.Path.Combine(Folder.FullName, IconFile), Folder)
    WriteMetadata(Folder)
    ApplyAttributes(Folder)
  End Sub
  ''' <summary>Writes the folder's metadata file, holding the quality tally.</summary>
  ''' <param name="Folder">The folder to write desktop.ini into.</param>
  Private Sub WriteMetadata(Folder As IO.DirectoryInfo)
    Using DesktopFile As New Settings(IO.Path.Combine(Folder.FullName, DesktopIni))
      ' Write the quality distribution:
      DesktopFile.SetValue(".ShellClassInfo", "IconResource", "Folder.ico,0")
      DesktopFile.SetValue(".ShellClassInfo", "InfoTip", ToString)    ' Show the quality distribution.
      For Each Grade As SuperAudio.AudioQuality In [Enum].GetValues(GetType(SuperAudio.AudioQuality))
        ' Counts are stored as whole numbers, so fractional weights are rounded by CInt.
        DesktopFile.SetValue(TallySection, Grade.ToString, CInt(Chart.Slices(Grade).Value).ToString)
      Next
      DesktopFile.Save(False)
    End Using
  End Sub
  ''' <summary>Gives correct system attributes to the Folder.ico file and its folder.</summary>
  ''' <param name="Folder">A folder whose files to rationalize.</param>
  Private Shared Sub ApplyAttributes(Folder As IO.DirectoryInfo)
    Try
      ' Hide the icon file:
      Dim IconPath = IO.Path.Combine(Folder.FullName, IconFile)
      ' Setting Hidden replaces every other attribute on the icon file.
      If IO.File.Exists(IconPath) Then IO.File.SetAttributes(IconPath, FileAttributes.Hidden)
      ' The shell only honors a folder's desktop.ini when the folder is read-only or a system folder:
      Folder.Refresh()
      ' The Refresh above makes this OR work on the folder's current attributes rather than cached
      ' ones, so existing flags are kept.
      Folder.Attributes = Folder.Attributes Or FileAttributes.System
    Catch Ex As Exception
      ' Ignore any access errors.
    End Try
  End Sub
  ''' <summary>Writes an ICO file into this folder.</summary>
  ''' <param name="IconPath">The full path of the icon file to drop.</param>
  ''' <param name="Folder">The audio folder whose cover art may be used in the icon.</param>
  Private Sub SaveIcon(IconPath As String, Folder As IO.DirectoryInfo)
    ' Render the icon's images:
    Dim Pictures As New List(Of Bitmap)
    Dim Cover = CoverArt(Folder)
    Try
      For Each Size In IconSizes
        ' Sizes of 256 pixels and up show the cover when one is found; smaller sizes always show
        ' the chart. With the current IconSizes, only the first image can be a cover.
        If Size >= CoverFromEdge AndAlso Cover IsNot Nothing Then Pictures.Add(CoverFrame(Cover, Size)) Else Pictures.Add(DirectCast(Chart.Image(New Size(Size, Size), Chart.Overlay), Bitmap))
      Next
      ' Clear the attributes of an existing icon so it can be overwritten:
      If File.Exists(IconPath) Then File.SetAttributes(IconPath, FileAttributes.Normal)
      ' Save the icon:
      Using Writer As New IconStreamWriter(IconPath)
        For Each Pic In Pictures
          Writer.Add(Pic)
        Next
        Writer.Write()
      End Using
    Finally
      ' The cover and every rendered image are disposed even when writing the icon fails.
      Cover?.Dispose()
      For Each Pic In Pictures
        Pic.Dispose()
      Next
    End Try
  End Sub
  ''' <summary>Draws the cover art to a smaller, square frame.</summary>
  ''' <param name="Cover">The cover-art full view.</param>
  ''' <param name="Edge">The width and height of the square bitmap.</param>
  Private Shared Function CoverFrame(Cover As Image, Edge As Integer) As Bitmap
    Dim Result As New Bitmap(Edge, Edge, PixelFormat.Format32bppArgb)
    Result.SetResolution(96, 96)
    Using G As Graphics = Graphics.FromImage(Result)
      G.InterpolationMode = InterpolationMode.HighQualityBicubic
      G.PixelOffsetMode = PixelOffsetMode.HighQuality
      G.CompositingQuality = CompositingQuality.HighQuality
      ' This crops the centre square of the cover. A 600×400 cover uses the 400×400 region
      ' starting at x=100, y=0.
      Dim Shortest As Integer = Math.Min(Cover.Width, Cover.Height)
      G.DrawImage(Cover, New Rectangle(0, 0, Edge, Edge), (Cover.Width - Shortest) \ 2, (Cover.Height - Shortest) \ 2, Shortest, Shortest, GraphicsUnit.Pixel)
    End Using
    Return Result
  End Function
  ''' <summary>Retrieves a cover-art image from this folder.</summary>
  ''' <param name="Folder">The folder to search within.</param>
  ''' <remarks>
  ''' Does not recurse into sub-folders.
  ''' Ignores image files whose names are contained in NotACover.
  ''' Takes the first image file named as in CoverNames, in that order.
  ''' If none are found, takes the largest image file.
  ''' </remarks>
  Private Shared Function CoverArt(Folder As IO.DirectoryInfo) As Image
    Dim Result As Image
    Try
      ' Enumerate image files in this folder, preferring file names of 'cover' or 'front' specifically:
      Dim ImageFiles = Folder.EnumerateFiles().
        Where(Function(F As IO.FileInfo) ImageExtensions.Contains(F.Extension, StringComparer.OrdinalIgnoreCase)).
        Where(Function(F As IO.FileInfo) Not NotACover.Contains(IO.Path.GetFileNameWithoutExtension(F.Name), StringComparer.OrdinalIgnoreCase)).
        ToList
      If ImageFiles.Count = 0 Then Return Nothing
      Dim Best As IO.FileInfo = Nothing
      For Each CoverName In CoverNames
        ' CoverNames order wins over directory order, so "cover" is taken over "front" wherever
        ' each appears in the listing.
        Best = ImageFiles.FirstOrDefault(Function(F) String.Equals(IO.Path.GetFileNameWithoutExtension(F.Name), CoverName, StringComparison.OrdinalIgnoreCase))
        If Best IsNot Nothing Then Exit For
      Next
      ' If none are found in preference order, just take the largest image:
      If Best Is Nothing Then Best = ImageFiles.OrderByDescending(Function(F) F.Length).First
      ' The bytes are read into memory and copied into a new Bitmap, so no stream or lock on the
      ' file outlives this call.
      Using MemoryStream As New IO.MemoryStream(IO.File.ReadAllBytes(Best.FullName))
        Using Loaded As Image = Image.FromStream(MemoryStream)
          Result = New Bitmap(Loaded)
        End Using
      End Using
    Catch Ex As Exception
      Result = Nothing
    End Try

    Return Result
  End Function

#End Region
#Region "Assets"

  ''' <summary>The shimmer texture laid faintly over each chart.</summary>
  Private Shared ReadOnly Property Shimmer As Image
    Get
      ' The texture is loaded once and cached. If the resource is missing or fails to load, it
      ' stays Nothing and the load is retried on the next access.
      If _Shimmer Is Nothing Then
        Try
          Using Resource = GetType(QualityTally).Assembly.GetManifestResourceStream("TelnoTix.Shimmer.jpg")
            If Resource IsNot Nothing Then
              Using Teaser As Image = Image.FromStream(Resource)
                _Shimmer = New Bitmap(Teaser)
              End Using
            End If
          End Using
        Catch Ex As Exception
          _Shimmer = Nothing
        End Try
      End If
      Return _Shimmer
    End Get
  End Property

#End Region

End Class
