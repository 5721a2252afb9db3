Imports System.Globalization
Imports System.Text

''' <summary>What folding a domain found in it.</summary>
Public Class FoldFlags
    ''' <summary>Invisible characters were removed.</summary>
    Public Property Invisible As Boolean
    ''' <summary>Letters of another script were read as the Latin ones they look like.</summary>
    Public Property NonLatin As Boolean
    ''' <summary>Compatibility letterforms (fullwidth, styled) were read as plain ones.</summary>
    Public Property Compatible As Boolean
    ''' <summary>Accents were removed.</summary>
    Public Property Accent As Boolean
    ''' <summary>The domain was written as punycode.</summary>
    Public Property Puny As Boolean
    ''' <summary>The letters read as others, e.g. "Cyrillic р for p".</summary>
    Public ReadOnly Property Swaps As New List(Of String)
    ''' <summary>The invisible characters found, named for a reader.</summary>
    Public ReadOnly Property Hidden As New List(Of String)
End Class

''' <summary>One reading of a folded domain, with the look-alike letters it swapped.</summary>
Public Class FoldVariant
    Public Property Text As String = ""
    Public ReadOnly Property Swaps As New List(Of String)
End Class

''' <summary>
''' Folds domains to the skeleton they look like: punycode decoded, invisible characters dropped,
''' compatibility forms and look-alike letters of other scripts read as plain Latin, accents removed.
''' </summary>
Public NotInheritable Class DomainFold

    Private Sub New()
    End Sub

    ''' <summary>Suffixes of more than one label under which names are registered. No public-suffix list is at hand, so the common ones are kept here.</summary>
    Private Shared ReadOnly MultiLabelSuffixes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "co.uk", "org.uk", "ac.uk", "gov.uk", "me.uk", "ltd.uk", "plc.uk", "net.uk",
        "com.au", "net.au", "org.au", "edu.au", "gov.au", "co.nz", "org.nz", "net.nz",
        "co.jp", "ne.jp", "or.jp", "ac.jp", "co.kr", "or.kr", "co.in", "net.in", "org.in",
        "com.br", "net.br", "org.br", "com.mx", "com.ar", "com.cn", "net.cn", "org.cn",
        "com.hk", "com.sg", "com.tw", "com.tr", "co.za", "org.za", "co.il", "com.my", "co.id"}

    ''' <summary>Characters that show nothing, with the names a reader is given.</summary>
    Private Shared ReadOnly Invisibles As New Dictionary(Of Char, String) From {
        {ChrW(&H200B), "a zero-width space"}, {ChrW(&H200C), "a zero-width non-joiner"}, {ChrW(&H200D), "a zero-width joiner"},
        {ChrW(&H2060), "a word joiner"}, {ChrW(&HFEFF), "a zero-width no-break space"}, {ChrW(&HAD), "a soft hyphen"}}

    ''' <summary>Letters of other scripts that look like Latin ones.</summary>
    Private Shared ReadOnly Confusables As New Dictionary(Of Char, Char) From {
        {"а"c, "a"c}, {"е"c, "e"c}, {"о"c, "o"c}, {"р"c, "p"c}, {"с"c, "c"c}, {"у"c, "y"c}, {"х"c, "x"c},
        {"і"c, "i"c}, {"ј"c, "j"c}, {"ѕ"c, "s"c}, {"ԁ"c, "d"c}, {"һ"c, "h"c}, {"ӏ"c, "l"c}, {"ո"c, "n"c}, {"օ"c, "o"c},
        {"α"c, "a"c}, {"ο"c, "o"c}, {"ρ"c, "p"c}, {"ν"c, "v"c}, {"ι"c, "i"c}, {"κ"c, "k"c}, {"τ"c, "t"c}, {"υ"c, "u"c}}

    ''' <summary>Letters, or pairs of them, that are read as others.</summary>
    Private Shared ReadOnly LookAlikes As (Seen As String, Meant As String)() = {
        ("rn", "m"), ("vv", "w"), ("cl", "d"), ("1", "l"), ("0", "o"), ("5", "s"), ("3", "e"), ("l", "i"), ("i", "l")}

    ''' <summary>The host of an address (the text after "@"), or the text itself when it has none; trimmed and lower-cased.</summary>
    Public Shared Function HostOf(AddressOrHost As String) As String
        Dim Text As String = If(AddressOrHost, "").Trim().Trim("<"c, ">"c)
        Dim At As Integer = Text.LastIndexOf("@"c)
        If At >= 0 Then Text = Text.Substring(At + 1)
        Return Text.Trim().TrimEnd("."c).ToLowerInvariant()
    End Function

    ''' <summary>The registrable domain of a host (its eTLD+1), e.g. example.co.uk for mail.example.co.uk.</summary>
    Public Shared Function Registrable(Host As String) As String
        Dim Labels As String() = If(Host, "").Trim().TrimEnd("."c).ToLowerInvariant().Split("."c)
        If Labels.Length <= 2 Then Return String.Join(".", Labels)
        Dim Keep As Integer = If(MultiLabelSuffixes.Contains(Labels(Labels.Length - 2) & "." & Labels(Labels.Length - 1)), 3, 2)
        Return String.Join(".", Labels.Skip(Labels.Length - Keep))
    End Function

    ''' <summary>The first label of a domain.</summary>
    Public Shared Function FirstLabel(Domain As String) As String
        Dim Text As String = If(Domain, "")
        Dim Dot As Integer = Text.IndexOf("."c)
        Return If(Dot < 0, Text, Text.Substring(0, Dot))
    End Function

    ''' <summary>The folded skeleton of the text, with what was found written into Flags.</summary>
    Public Shared Function Canon(Text As String, Flags As FoldFlags) As String
        Dim Labels As New List(Of String)
        Dim Idn As New IdnMapping()
        For Each Label In If(Text, "").ToLowerInvariant().Split("."c)
            If Label.StartsWith("xn--") Then
                Try
                    Label = Idn.GetUnicode(Label)
                    Flags.Puny = True
                Catch ex As ArgumentException
                End Try
            End If
            Labels.Add(Label)
        Next

        Dim Out As New StringBuilder()
        For Each Ch As Char In String.Join(".", Labels)
            Dim Name As String = Nothing
            If Invisibles.TryGetValue(Ch, Name) Then
                Flags.Invisible = True
                If Not Flags.Hidden.Contains(Name) Then Flags.Hidden.Add(Name)
            Else
                Out.Append(Ch)
            End If
        Next

        Dim Plain As String = Out.ToString().Normalize(NormalizationForm.FormKC).ToLowerInvariant()
        If Plain <> Out.ToString().Normalize(NormalizationForm.FormC) Then Flags.Compatible = True

        Out.Clear()
        For Each Ch As Char In Plain
            Dim Latin As Char
            If Confusables.TryGetValue(Ch, Latin) Then
                Flags.NonLatin = True
                Flags.Swaps.Add($"{ScriptOf(Ch)} {Ch} for {Latin}")
                Out.Append(Latin)
            Else
                Out.Append(Ch)
            End If
        Next

        Dim Result As New StringBuilder()
        For Each Ch As Char In Out.ToString().Normalize(NormalizationForm.FormD)
            If CharUnicodeInfo.GetUnicodeCategory(Ch) = UnicodeCategory.NonSpacingMark Then
                Flags.Accent = True
            Else
                Result.Append(Ch)
            End If
        Next
        Return Result.ToString().Normalize(NormalizationForm.FormC)
    End Function

    ''' <summary>The name of a non-Latin script mixed into a Latin label of the host, or "".</summary>
    Public Shared Function IntruderScript(Host As String) As String
        For Each Label In If(Host, "").Split("."c)
            Dim HasLatin As Boolean = Label.Any(Function(Ch) Ch < ChrW(&H250) AndAlso Char.IsLetter(Ch))
            Dim Other As String = Label.Where(Function(Ch) Char.IsLetter(Ch)).Select(Function(Ch) ScriptOf(Ch)).FirstOrDefault(Function(S) S <> "Latin")
            If HasLatin AndAlso Other IsNot Nothing Then Return Other
        Next
        Return ""
    End Function

    Private Shared Function ScriptOf(Ch As Char) As String
        Select Case AscW(Ch)
            Case < &H250 : Return "Latin"
            Case &H370 To &H3FF : Return "Greek"
            Case &H400 To &H52F : Return "Cyrillic"
            Case &H530 To &H58F : Return "Armenian"
            Case Else : Return "other"
        End Select
    End Function

    ''' <summary>
    ''' The readings of a registrable domain: its skeleton, then the skeleton with each kind of look-alike
    ''' letters read as the ones they imitate (rn as m, vv as w, 1 as l, 0 as o, …), then with all of them at once.
    ''' Flags are those the caller's own Canon of Reg filled; they are left as they are, so no swap is listed twice.
    ''' </summary>
    Public Shared Iterator Function Variants(Reg As String, Flags As FoldFlags) As IEnumerable(Of FoldVariant)
        Dim Skeleton As String = Canon(Reg, New FoldFlags())
        Dim Label As String = FirstLabel(Skeleton), Rest As String = Skeleton.Substring(Label.Length)
        Yield New FoldVariant With {.Text = Skeleton}

        Dim All As New FoldVariant With {.Text = Label}
        For Each Pair In LookAlikes
            Dim Found As Integer = (Label.Length - Label.Replace(Pair.Seen, "").Length) \ Pair.Seen.Length
            If Found = 0 Then Continue For
            Dim One As New FoldVariant With {.Text = Label.Replace(Pair.Seen, Pair.Meant) & Rest}
            For I = 1 To Found
                One.Swaps.Add($"""{Pair.Seen}"" in place of ""{Pair.Meant}""")
            Next
            Yield One
            If All.Text.Contains(Pair.Seen) Then
                Found = (All.Text.Length - All.Text.Replace(Pair.Seen, "").Length) \ Pair.Seen.Length
                All.Text = All.Text.Replace(Pair.Seen, Pair.Meant)
                For I = 1 To Found
                    All.Swaps.Add($"""{Pair.Seen}"" in place of ""{Pair.Meant}""")
                Next
            End If
        Next
        If All.Swaps.Count > 0 Then
            All.Text &= Rest
            Yield All
        End If
    End Function

End Class
