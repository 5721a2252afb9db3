Imports System.Globalization

''' <summary>
''' Language names and their ISO 639-2 codes (three letters, as ffprobe gives them), from .NET's neutral cultures.
''' </summary>
Public Module Languages

    ''' <summary>The bibliographic codes that differ from the terminology codes .NET gives.</summary>
    Private ReadOnly Bibliographic As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"alb", "sqi"}, {"arm", "hye"}, {"baq", "eus"}, {"bur", "mya"}, {"chi", "zho"}, {"cze", "ces"}, {"dut", "nld"},
        {"fre", "fra"}, {"geo", "kat"}, {"ger", "deu"}, {"gre", "ell"}, {"ice", "isl"}, {"mac", "mkd"}, {"mao", "mri"},
        {"may", "msa"}, {"per", "fas"}, {"rum", "ron"}, {"slo", "slk"}, {"tib", "bod"}, {"wel", "cym"}}

    Private ReadOnly Cultures As List(Of CultureInfo) =
        CultureInfo.GetCultures(CultureTypes.NeutralCultures).
            Where(Function(C) C.Name <> "" AndAlso C.ThreeLetterISOLanguageName.Length = 3 AndAlso Not C.EnglishName.StartsWith("Unknown")).ToList()

    ''' <summary>The culture a language name or code stands for, or Nothing.</summary>
    Private Function CultureFor(NameOrCode As String) As CultureInfo
        Dim Wanted As String = If(NameOrCode, "").Trim()
        If Wanted = "" Then Return Nothing
        Dim Terminology As String = Nothing
        If Bibliographic.TryGetValue(Wanted, Terminology) Then Wanted = Terminology
        Return Cultures.FirstOrDefault(Function(C) Wanted.Equals(C.EnglishName, StringComparison.OrdinalIgnoreCase) OrElse
                                                   Wanted.Equals(C.NativeName, StringComparison.OrdinalIgnoreCase) OrElse
                                                   Wanted.Equals(C.ThreeLetterISOLanguageName, StringComparison.OrdinalIgnoreCase) OrElse
                                                   Wanted.Equals(C.TwoLetterISOLanguageName, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>The three-letter code of a language name (or code), or "".</summary>
    Public Function CodeOf(Name As String) As String
        Dim Found = CultureFor(Name)
        Return If(Found Is Nothing, "", Found.ThreeLetterISOLanguageName)
    End Function

    ''' <summary>The English name of a language code, or "" for one that isn't known.</summary>
    Public Function Named(Code As String) As String
        Dim Found = CultureFor(Code)
        Return If(Found Is Nothing, "", Found.EnglishName)
    End Function

    ''' <summary>The language a file's name gives, as in "film.en.srt" or "film.English.srt"; "" when it gives none.</summary>
    Public Function Guess(FilePath As String) As String
        Dim Parts As String() = IO.Path.GetFileNameWithoutExtension(If(FilePath, "")).Split("."c)
        If Parts.Length < 2 Then Return ""
        Return Named(Parts(Parts.Length - 1))
    End Function

    ''' <summary>The language names, sorted, for a list to choose from.</summary>
    Public ReadOnly Property Names As List(Of String)
        Get
            Return Cultures.Select(Function(C) C.EnglishName).Distinct().OrderBy(Function(N) N, StringComparer.CurrentCultureIgnoreCase).ToList()
        End Get
    End Property

End Module
