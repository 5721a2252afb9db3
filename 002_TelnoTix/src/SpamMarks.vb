''' <summary>
''' One spam mark that matched a message, and why.
''' </summary>
Public Class SpamMarkHit

    ''' <summary>
    ''' The kind of mark: address, domain or subject.
    ''' </summary>
    Public Property Kind As SpamMark = SpamMark.Address

    ''' <summary>
    ''' The marked value that matched.
    ''' </summary>
    Public Property What As String = ""

    ''' <summary>
    ''' A readable explanation of the match.
    ''' </summary>
    Public ReadOnly Property Because As String
        Get
            Select Case Kind
                Case SpamMark.Domain
                    Return What & " is a domain you marked as spam"
                Case SpamMark.Subject
                    Return "the subject has """ & What & """ in it, which you marked as spam"
                Case Else
                    Return What & " is a sender you marked as spam"
            End Select
        End Get
    End Property
End Class

''' <summary>
''' The senders, domains and subject words the user marked as spam, kept
''' in the <c>[Spam]</c> section of the settings, one key per kind,
''' separated by semicolons.
''' </summary>
Public Class SpamMarks

    Private Const SectionName = "Spam"
    Private ReadOnly Store As Settings
    ''' <summary>
    ''' All three kinds compare case-insensitively, so "Spam" and "SPAM" are one mark.
    ''' </summary>
    Private ReadOnly Senders As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Places As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Words As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    ''' <param name="Marks">
    ''' The settings the marks are read from and saved to.
    ''' </param>
    Public Sub New(Marks As Settings)
        Store = Marks
        Recall()
    End Sub

    ' True when no marks of any kind exist.
    Public ReadOnly Property Empty As Boolean
        Get
            Return (Senders.Count + Places.Count + Words.Count) = 0
        End Get
    End Property

    ' The marks of one kind, sorted alphabetically.
    Public Function Listed(Kind As SpamMark) As IEnumerable(Of String)
        Return Kept(Kind).OrderBy(Function(S) S)
    End Function

    Private Function Kept(Kind As SpamMark) As HashSet(Of String)
        Select Case Kind
            Case SpamMark.Domain : Return Places
            Case SpamMark.Subject : Return Words
            Case Else : Return Senders
        End Select
    End Function

    Private Shared Function KeyFor(Kind As SpamMark) As String
        Select Case Kind
            Case SpamMark.Domain : Return "Domains"
            Case SpamMark.Subject : Return "Subjects"
            Case Else : Return "Addresses"
        End Select
    End Function

    ''' <summary>
    ''' Marks <paramref name="What"/> as spam. For a domain mark an address
    ''' is reduced to its host. Returns <c>True</c> only if the mark was
    ''' new, otherwise <c>False</c>.
    ''' </summary>
    Public Function Accuse(Kind As SpamMark, What As String) As Boolean
        If String.IsNullOrWhiteSpace(What) Then Return False
        Dim Value = What.Trim()
        ' A domain given without "@" is kept as typed.
        If Kind = SpamMark.Domain AndAlso Value.Contains("@") Then
            Value = DomainFold.HostOf(Value)
        End If
        If Value = "" Then Return False
        ' The semicolon separates marks in the settings, so "a;b" is stored as "a b".
        Value = Value.Replace(";", " ").Trim()
        If Value = "" Then Return False
        ' An existing mark, in any case, returns False and triggers no save.
        If Not Kept(Kind).Add(Value) Then Return False
        Persist(Kind)
        Return True
    End Function

    ''' <summary>
    ''' Removes exactly the mark <paramref name="What"/>. Returns
    ''' <c>True</c> only if it was marked.
    ''' </summary>
    Public Function Excuse(Kind As SpamMark, What As String) As Boolean
        If String.IsNullOrWhiteSpace(What) Then Return False
        ' The value is not reduced to a host or cleaned of semicolons, so it must be given in
        ' its stored form.
        If Not Kept(Kind).Remove(What.Trim()) Then Return False
        Persist(Kind)
        Return True
    End Function

    ''' <summary>
    ''' "Not spam": removes the mark that matches the message.
    ''' </summary>
    ''' <returns>The removed mark, or <c>Nothing</c> if none matched.</returns>
    Public Function Pardon(FromAddress As String, Subject As String) As SpamMarkHit
        Dim Hit = Matched(FromAddress, Subject)
        If Hit Is Nothing Then Return Nothing
        ' Only the first matching mark is removed. Other marks that match may still flag the
        ' message.
        Excuse(Hit.Kind, Hit.What)
        Return Hit
    End Function

    ''' <summary>
    ''' The first mark that matches: the sender address itself, a marked
    ''' domain equal to the sender's host or a parent of it, or a marked
    ''' word contained in the subject. <c>Nothing</c> if none matches.
    ''' </summary>
    Public Function Matched(FromAddress As String, Subject As String) As SpamMarkHit
        Dim Address = If(FromAddress, "").Trim()
        ' The order is address, then domain, then subject word. It decides which mark Pardon
        ' removes.
        If Address <> "" AndAlso Senders.Contains(Address) Then
            Return New SpamMarkHit With {.Kind = SpamMark.Address, .What = Address}
        End If

        If Address <> "" AndAlso Places.Count > 0 Then
            Dim Host = DomainFold.HostOf(Address)
            If Host <> "" Then
                ' HashSet order is unspecified, so when several domains match, any one of them
                ' may be returned.
                For Each Place In Places
                    ' "mail.example.com" matches the mark "example.com". The leading "." keeps
                    ' "badexample.com" from matching it.
                    If String.Equals(Host, Place, StringComparison.OrdinalIgnoreCase) OrElse
                       Host.EndsWith("." & Place, StringComparison.OrdinalIgnoreCase) Then
                        Return New SpamMarkHit With {.Kind = SpamMark.Domain, .What = Place}
                    End If
                Next
            End If
        End If

        Dim Line = If(Subject, "")
        If Line <> "" Then
            For Each Word In Words
                ' This is a substring match. The word "win" also matches "Winter".
                If Line.IndexOf(Word, StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                    Return New SpamMarkHit With {.Kind = SpamMark.Subject, .What = Word}
                End If
            Next
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' The sender address suggested for an address mark.
    ''' </summary>
    Public Shared Function Suggested(FromAddress As String) As String
        Return If(FromAddress, "").Trim()
    End Function

    ''' <summary>
    ''' The registrable domain of the sender's host, suggested for a domain
    ''' mark; empty if the address has no host.
    ''' </summary>
    Public Shared Function SuggestedDomain(FromAddress As String) As String
        Dim Host = DomainFold.HostOf(If(FromAddress, ""))
        If Host = "" Then Return ""
        Return DomainFold.Registrable(Host)
    End Function

    ' Loads all marks from the settings.
    Private Sub Recall()
        For Each Kind In {SpamMark.Address, SpamMark.Domain, SpamMark.Subject}
            ' Clearing first keeps a repeated load from merging with old marks.
            Kept(Kind).Clear()
            ' Without settings, marks live in memory only.
            If Store Is Nothing Then Continue For
            ' A failure while reading one kind leaves it empty or partly filled and does not
            ' stop the other kinds.
            Try
                For Each Value In Store.GetValue(SectionName, KeyFor(Kind), "").Split({";"c}, StringSplitOptions.None)
                    If Value.Trim().Length > 0 Then Kept(Kind).Add(Value.Trim())
                Next
            Catch
            End Try
        Next
    End Sub

    ' Saves the marks of one kind, sorted alphabetically and joined with
    ' semicolons.
    Private Sub Persist(Kind As SpamMark)
        If Store Is Nothing Then Return
        ' A failed save is swallowed. The mark stays in memory and Accuse still returns True.
        Try
            Store.SetValue(SectionName, KeyFor(Kind), String.Join(";", Kept(Kind).OrderBy(Function(S) S)))
            Store.Save(False)
        Catch
        End Try
    End Sub

End Class
