Imports System.Drawing
Imports System.Drawing.Text
Imports System.IO

''' <summary>
''' Information about a font file.
''' </summary>
Public Class FontFileInfo

    Public ReadOnly DisplayName As String
    Public ReadOnly IsSystemFont As Boolean

    Public ReadOnly AvailableStyles As IReadOnlyList(Of FontStyle)
    ''' <summary>
    ''' Mutable selection for callers, where 0 is FontStyle.Regular.
    ''' </summary>
    Public FontStyle As FontStyle = 0

    Public ReadOnly Families As IReadOnlyList(Of FontFamily)
    Public ReadOnly FontFamily As FontFamily

    Public Tag As String = String.Empty

    ''' <summary>
    ''' Returns file information.
    ''' </summary>
    Public ReadOnly Property FileInfo As System.IO.FileInfo
        Get
            Return MyInfo
        End Get
    End Property

    ''' <summary>
    ''' Returns the full path of the file.
    ''' </summary>
    Public ReadOnly Property FullName As String
        Get
            Return MyInfo.FullName
        End Get
    End Property

    ''' <summary>
    ''' Returns the extension of the file.
    ''' </summary>
    Public ReadOnly Property Extension As String
        Get
            Return MyInfo.Extension
        End Get
    End Property

    Private ReadOnly MyInfo As System.IO.FileInfo
    ''' <summary>
    ''' FontFamily is taken from this collection, so the collection has to live as long as this
    ''' instance.
    ''' </summary>
    Private ReadOnly MyFonts As New PrivateFontCollection()

    ''' <summary>
    ''' Create an instance.
    ''' </summary>
    ''' <param name="Info">Font file to read.</param>
    Public Sub New(ByVal Info As System.IO.FileInfo)

        MyInfo = Info

        ' Prendi la prima famiglia del file
        MyFonts.AddFontFile(MyInfo.FullName)
        ' A file that loads without any family is rejected, so FontFamily is always set after
        ' construction.
        If MyFonts.Families.Length = 0 Then
            MyFonts.Dispose()
            Throw New Exception("No font families found in file: " & MyInfo.FullName)
        End If
        Families = MyFonts.Families

        ' Only the first family is kept, which matters for .ttc and .otc collections that hold
        ' several.
        FontFamily = MyFonts.Families(0)

        ' This must run before BuildDisplayName, which reads AvailableStyles.
        AvailableStyles = DetectStyles( FontFamily)

        DisplayName = BuildDisplayName( FontFamily)
    End Sub

    Public Sub New(ByVal Path As String)
        Me.New(New System.IO.FileInfo(Path))
    End Sub

    Private Function BuildDisplayName(ByVal Family As FontFamily) As String
        Dim styles = String.Join(", ", AvailableStyles.Select(Function(s) s.ToString()))
        Return $"{Family.Name} ({styles})"
    End Function

    ''' <summary>
    ''' Detect the available text styles for a font family.
    ''' </summary>
    Private Function DetectStyles(ByVal Family As FontFamily) As List(Of FontStyle)
        Dim list As New List(Of FontStyle)

        ' Each enum value is tested on its own, so combinations such as Bold with Italic never
        ' appear in the list.
        For Each f As FontStyle In [Enum].GetValues(GetType(FontStyle))
            If Family.IsStyleAvailable(f) Then
                list.Add(f)
            End If
        Next

        Return list
    End Function

    ''' <summary>
    ''' Returns a font with the chosen size and style.
    ''' </summary>
    Public Function GetPreviewFont(ByVal Size As Single, ByVal Style As FontStyle) As Font
        ' The caller owns the returned Font and is responsible for disposing it.
        Return New Font(FontFamily, Size, Style)
    End Function

End Class
