''' <summary>Where a known domain was learned from.</summary>
Public Enum KnownFrom
    Yours
    Book
    Allowed
    Written
    Brand
End Enum

''' <summary>A domain the user knows, and why.</summary>
Public Class KnownDomain
    Public Property Domain As String = ""
    Public Property From As KnownFrom
    ''' <summary>Whether the known domain itself is written with accents.</summary>
    Public Property Accented As Boolean

    ''' <summary>A phrase saying why the domain is known, e.g. "is in your contacts".</summary>
    Public ReadOnly Property Clause As String
        Get
            Select Case From
                Case KnownFrom.Yours : Return "is your own domain"
                Case KnownFrom.Book : Return "is in your contacts"
                Case KnownFrom.Allowed : Return "is on your allowlist"
                Case KnownFrom.Written : Return "is a domain you have written to"
                Case Else : Return "is a well-known brand"
            End Select
        End Get
    End Property
End Class

''' <summary>The registrable domains a sender's domain is read against, by their folded skeletons.</summary>
Public Class LookalikeVocabulary

    Private ReadOnly Exact As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly BySkeleton As New Dictionary(Of String, KnownDomain)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>Learns the registrable domain of an address, host or bare domain; blanks are ignored, and the first source learned wins.</summary>
    Public Sub Learn(AddressOrHost As String, From As KnownFrom)
        Dim Host As String = DomainFold.HostOf(AddressOrHost)
        If Host = "" OrElse Not Host.Contains("."c) Then Return
        Dim Reg As String = DomainFold.Registrable(Host)
        Exact.Add(Reg)
        Dim Flags As New FoldFlags()
        Dim Skeleton As String = DomainFold.Canon(Reg, Flags)
        If Not BySkeleton.ContainsKey(Skeleton) Then BySkeleton(Skeleton) = New KnownDomain With {.Domain = Reg, .From = From, .Accented = Flags.Accent}
    End Sub

    ''' <summary>Whether the host's registrable domain is itself known.</summary>
    Public Function Knows(Host As String) As Boolean
        Return Exact.Contains(DomainFold.Registrable(DomainFold.HostOf(Host)))
    End Function

    ''' <summary>The known domain a reading folds to, or Nothing.</summary>
    Public Function Match(Reading As String) As KnownDomain
        Dim Found As KnownDomain = Nothing
        BySkeleton.TryGetValue(DomainFold.Canon(Reading, New FoldFlags()), Found)
        Return Found
    End Function

    ''' <summary>True when the skeleton's readings match more than one known domain, so that it can't be said which it imitates.</summary>
    Public Function Muddled(Skeleton As String) As Boolean
        Return DomainFold.Variants(Skeleton, New FoldFlags()).Select(Function(V) Match(V.Text)).
            Where(Function(Hit) Hit IsNot Nothing).Select(Function(Hit) Hit.Domain).Distinct(StringComparer.OrdinalIgnoreCase).Count() > 1
    End Function

    ''' <summary>The vocabulary, one known domain a line, with why it is known.</summary>
    Public Function Described() As String
        Return String.Join(vbCrLf, BySkeleton.Values.OrderBy(Function(K) K.Domain, StringComparer.OrdinalIgnoreCase).Select(Function(K) K.Domain & " " & K.Clause))
    End Function

End Class
