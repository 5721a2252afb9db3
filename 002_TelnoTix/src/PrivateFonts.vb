Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Text
Imports System.IO

''' <summary>Loads fonts that live beside the program (an
''' executable's folder, say) -- where ordinary font-finding cannot
''' look -- so a real font can be had without installing any.</summary>
Public NotInheritable Class PrivateFonts

    ''' <summary>The private font gathering, kept for the life of
    ''' the application so the loaded faces stay alive to draw
    ''' with.</summary>
    Private Shared ReadOnly Loaded As New PrivateFontCollection()

    ''' <summary>Each known font file's family, found only the
    ''' first time it is asked for.</summary>
    Private Shared ReadOnly Known As New Dictionary(Of String, FontFamily)(StringComparer.OrdinalIgnoreCase)

    Private Sub New()
    End Sub

    ''' <summary>The family in an actual font file at
    ''' <paramref name="FullPath"/> (a TTF, an OTF), or Nothing if
    ''' the file is not there or is not a font.</summary>
    Public Shared Function Load(ByVal FullPath As String) As FontFamily
        If String.IsNullOrWhiteSpace(FullPath) Then Return Nothing
        Dim Found As FontFamily = Nothing
        ' The cache ignores path case. Only successes are cached, so a failing path is tried
        ' again on every call.
        If Known.TryGetValue(FullPath, Found) Then Return Found
        Try
            If Not File.Exists(FullPath) Then Return Nothing
            ' AddFontFile does not return what it added, and the collection is not kept in the
            ' order fonts were added, so the family names before and after show what arrived.
            Dim Before As List(Of String) = Loaded.Families.Select(Function(F) F.Name).ToList()
            Loaded.AddFontFile(FullPath)
            ' No new name arrives either when the file's family name is already in the
            ' collection. That case returns Nothing too.
            Dim Family As FontFamily = Loaded.Families.FirstOrDefault(Function(F) Not Before.Contains(F.Name))
            If Family Is Nothing Then Return Nothing
            Known(FullPath) = Family
            Return Family
        Catch Ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>A font built from the file at
    ''' <paramref name="FullPath"/> in the requested size and
    ''' style, falling back to a plain face when the file will not
    ''' give one.</summary>
    Public Shared Function From(ByVal FullPath As String, ByVal Size As Single, ByVal Wanted As FontStyle, ByVal FallbackFamily As String) As Font
        Dim Family As FontFamily = Load(FullPath)
        If Family IsNot Nothing Then
            Try
                ' The style is adjusted first because New Font throws when the family lacks
                ' the requested style.
                Return New Font(Family, Size, StyleFor(Family, Wanted))
            Catch Ex As Exception
            End Try
        End If
        Try
            ' The fallback keeps the wanted style. If that fails, the default UI family in its
            ' regular style is used.
            Return New Font(FallbackFamily, Size, Wanted)
        Catch Ex As Exception
            Return New Font(SystemFonts.DefaultFont.FontFamily, Size)
        End Try
    End Function

    ''' <summary>The <paramref name="Wanted"/> style if this family
    ''' carries it, otherwise the plainest style it does carry.</summary>
    Public Shared Function StyleFor(ByVal Family As FontFamily, ByVal Wanted As FontStyle) As FontStyle
        If Family Is Nothing Then Return Wanted
        If Family.IsStyleAvailable(Wanted) Then Return Wanted
        ' Tried in this order. Example: Bold Italic wanted from a family carrying only Bold
        ' gives Bold.
        For Each Style As FontStyle In New FontStyle() {FontStyle.Regular, FontStyle.Bold, FontStyle.Italic, FontStyle.Bold Or FontStyle.Italic}
            If Family.IsStyleAvailable(Style) Then Return Style
        Next
        ' When nothing is reported, Regular is returned anyway. The Font constructor in From
        ' may then throw, which is caught there.
        Return FontStyle.Regular
    End Function

End Class
