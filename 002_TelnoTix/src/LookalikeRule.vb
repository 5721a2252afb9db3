''' <summary>
''' Detects domain look-alike deception: a sender domain that does not
''' borrow a known name outright, but is written to <em>look</em> like one
''' (<c>paypa1.com</c>, <c>arnazon.com</c>).
''' </summary>
''' <remarks>
'''   <para>On every message the sender's registrable domain (see
'''   <see cref="DomainFold.Registrable"/>) is folded with
'''   <see cref="DomainFold"/> and its readings are looked up in
'''   <see cref="LookalikeVocabulary"/>. A reading that matches a known domain
'''   other than the sender's own is reported: swapped letters, invisible
'''   characters, letters from another script, other letterforms, or only an
'''   accent.</para>
'''   <para>A domain the user has marked as not spam is forgiven and never
'''   checked again.</para>
''' </remarks>
Public Class LookalikeRule
    Implements ISpamRule, ILearningRule

    ''' <summary>The <c>[Lookalike]</c> section: <c>Seeds</c> the brand list,
    ''' <c>Forgiven</c> the domains the user has let go of, <c>LogVocabulary</c>
    ''' whether the composed vocabulary is written down.</summary>
    Private Const SectionName As String = "Lookalike"

    ''' <summary>The weight of a look-alike verdict.</summary>
    Public Const Loudest As Double = 4.5

    ''' <summary>The well-known brand domains used when the settings name none.
    ''' A <c>[Lookalike] Seeds</c> entry replaces the list.</summary>
    Public Const Seeds As String =
        "paypal.com amazon.com costco.com apple.com microsoft.com google.com " &
        "chase.com wellsfargo.com bankofamerica.com netflix.com ebay.com walmart.com " &
        "docusign.com fedex.com usps.com coinbase.com intuit.com adobe.com dropbox.com linkedin.com"

    ''' <summary>The known domains the sender's domain is read against.</summary>
    Private ReadOnly Words As LookalikeVocabulary

    ''' <summary>Where <see cref="Learn"/> writes back to (the user's
    ''' settings), or <b>Nothing</b> when the rule was handed a ready-made
    ''' vocabulary.</summary>
    Private ReadOnly Store As Settings

    ''' <summary>The registrable domains the user has let go of; they are
    ''' never checked.</summary>
    Private ReadOnly Forgiven As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>The vocabulary as written down when <c>LogVocabulary</c> is on.</summary>
    Private _Told As String = ""

    ''' <summary>The vocabulary as written down, or <b>Empty</b> when
    ''' <c>LogVocabulary</c> is off.</summary>
    Public ReadOnly Property Told As String
        Get
            Return Me._Told
        End Get
    End Property

    ''' <summary>Gathers the vocabulary from the user's own data and reads the
    ''' forgiven domains from the settings.</summary>
    ''' <param name="Book">The user's contact list, or <b>Nothing</b>.</param>
    ''' <param name="Trusted">The user's allowlist, or <b>Nothing</b>.</param>
    ''' <param name="Account">The user's own mailbox, or <b>Nothing</b>.</param>
    ''' <param name="Marks">The settings holding the <b>[Lookalike]</b> section,
    '''      or <b>Nothing</b> for the <see cref="Seeds"/>.</param>
    Public Sub New(ByVal Book As ContactList,
                   ByVal Trusted As Allowlist,
                   ByVal Account As MailAccount,
                   ByVal Marks As Settings)
        ' Store is set before Recall runs, because Recall reads the forgiven domains from Store
        ' and leaves the set empty when Store is Nothing.
        Me.Store = Marks
        Me.Words = Gathered(Book, Trusted, Account, Marks)
        Me.Recall()

        ' A failure while describing the vocabulary leaves Told empty, and construction still
        ' completes.
        Try
            ' Only the exact text "1" turns logging on; "true" or "yes" leave Told empty.
            If Marks IsNot Nothing AndAlso
               Marks.GetValue(SectionName, "LogVocabulary", "0") = "1" Then
                Me._Told = Me.Words.Described()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>Reads against the given vocabulary and writes nothing
    ''' back.</summary>
    Public Sub New(ByVal Known As LookalikeVocabulary)
        ' A Nothing vocabulary becomes an empty one, so Words is never Nothing.
        Me.Words = If(Known, New LookalikeVocabulary())
        ' Without a Store, Learn still forgives within this instance, but Persist writes nothing,
        ' so the pardon ends with the instance.
        Me.Store = Nothing
    End Sub

    ''' <summary>The vocabulary read against the sender, as
    ''' <see cref="LookalikeVocabulary.Described"/> gives it.</summary>
    Public Function Watching() As String
        Return Me.Words.Described()
    End Function

    ''' <summary>The vocabulary of known domains: the user's own, the contacts',
    ''' the allowlist's, those the user has written to, and the brand seeds.</summary>
    Private Shared Function Gathered(ByVal Book As ContactList,
                                     ByVal Trusted As Allowlist,
                                     ByVal Account As MailAccount,
                                     ByVal Marks As Settings) As LookalikeVocabulary
        ' Each source below is read in its own Try, so a source that throws loses only its own
        ' entries and the later sources are still learned.
        Dim Known As New LookalikeVocabulary()

        ' The user's own address and hosts.
        Try
            If Account IsNot Nothing Then
                For Each OwnName As String In {Account.Address,
                                               Account.Host,
                                               Account.SmtpHost}
                    Known.Learn(OwnName, KnownFrom.Yours)
                Next
            End If
        Catch ex As Exception
        End Try

        ' The addresses in the contact list.
        Try
            If Book IsNot Nothing Then
                For Each Person As Contact In Book.Contacts
                    For Each F As ContactField In Person.Emails
                        Known.Learn(F.Value, KnownFrom.Book)
                    Next
                Next
            End If
        Catch ex As Exception
        End Try

        ' The allowlist entries.
        Try
            If Trusted IsNot Nothing Then
                For Each T As String In Trusted.Items
                    Known.Learn(T, KnownFrom.Allowed)
                Next
            End If
        Catch ex As Exception
        End Try

        ' Everyone the user has sent mail to.
        Try
            If Account IsNot Nothing Then
                Using Written As New MailIndex(Account.IndexPath, False)
                    ' Only the Sent basket is read: domains the user has written to count as
                    ' known, not domains that merely wrote in.
                    For Each R As MailRow In Written.Rows(MailBasket.Sent, "")
                        ' To and Cc recipients both count as written to.
                        For Each S As String In {R.ToLine, R.CcLine}
                            For Each Recipient As String In MailAddresses.Listed(S)
                                Known.Learn(Recipient, KnownFrom.Written)
                            Next
                        Next
                    Next
                End Using
            End If
        Catch ex As Exception
        End Try

        ' The brand seeds, from the settings or the defaults.
        Try
            ' A Seeds entry in the settings replaces the default list rather than adding to it.
            ' Doubled separators, such as ", ", yield empty entries that are still passed to
            ' Learn.
            For Each Entry As String In (If(Marks IsNot Nothing,
                                             Marks.GetValue(SectionName, "Seeds", Seeds),
                                             Seeds)).Split(" "c, ";"c, ","c)
                ' Trim removes tabs or line breaks, which none of the three separators split on.
                Known.Learn(Entry.Trim(), KnownFrom.Brand)
            Next
        Catch ex As Exception
        End Try
        Return Known
    End Function

    Public ReadOnly Property Name As String Implements ISpamRule.Name
        Get
            Return "Look-alike"
        End Get
    End Property

    ''' <summary>The verdict on the sender of the message at hand.</summary>
    ''' <param name="Summary">The message the engine is looking at.</param>
    ''' <returns>Neutral for a known or forgiven domain or one that imitates
    '''   nothing; otherwise a spam verdict with its reason.</returns>
    Public Function Evaluate(ByVal Summary As MailSummary) As SpamRuleResult Implements ISpamRule.Evaluate
        ' Any exception yields Neutral, so a failure while folding never marks a message as spam.
        Try
            If Summary Is Nothing Then Return SpamRuleResult.Neutral

            Dim Host As String = DomainFold.HostOf(Summary.FromAddress)
            If Host = "" Then Return SpamRuleResult.Neutral

            Dim Reg As String = DomainFold.Registrable(Host)
            ' Knows is asked about the full host, but Forgiven holds registrable domains, so
            ' forgiving one domain also clears every subdomain under it.
            If Me.Words.Knows(Host) OrElse Me.Forgiven.Contains(Reg) Then Return SpamRuleResult.Neutral

            Dim Marks As New FoldFlags()
            ' Canon runs on the whole host only to fill Marks, and the text it returns is
            ' discarded. Marks feeds the invisible-character check below even when Reg is too
            ' short to be matched.
            DomainFold.Canon(Host, Marks)
            Dim Foreign As String = DomainFold.IntruderScript(Host)

            ' Only names long enough to imitate something are matched.
            If DomainFold.FirstLabel(Reg).Length >= 4 Then
                Dim Flags As New FoldFlags()
                ' Flags is kept apart from Marks. It describes only Reg, and it is what Variants
                ' and Accused receive.
                Dim Skeleton As String = DomainFold.Canon(Reg, Flags)

                ' When Muddled accepts the skeleton, no reading is tried, and only the
                ' invisible-character and mixed-script checks below can still fire.
                If Not Me.Words.Muddled(Skeleton) Then
                    For Each Reading As FoldVariant In DomainFold.Variants(Reg, Flags)
                        Dim Hit As KnownDomain = Me.Words.Match(Reading.Text)
                        ' The first reading that matches wins. A match on the sender's own
                        ' registrable domain, compared ignoring case, is skipped and the loop goes
                        ' on.
                        If Hit IsNot Nothing AndAlso
                           Not String.Equals(Hit.Domain, Reg, StringComparison.OrdinalIgnoreCase) Then

                            Return Accused(Reg, Reading, Flags, Hit)
                        End If
                    Next
                End If
            End If

            ' Order sets the weight. A domain with both invisible characters and mixed scripts
            ' gets only the invisible verdict, 2, never the mixed-script 1.
            If Marks.Invisible Then
                Return SpamRuleResult.Spam(2,
                                           "the sender's domain contains " & Hiding(Marks) &
                                           ", which hides part of how it is spelled")
            End If

            If Foreign <> "" Then
                Return SpamRuleResult.Spam(1,
                                           "the sender's domain mixes Latin and " & Foreign &
                                           " letters inside one word")
            End If

            Return SpamRuleResult.Neutral

        Catch ex As Exception
            Return SpamRuleResult.Neutral
        End Try
    End Function

    ''' <summary>The verdict on a domain that reads as a known one it is not.</summary>
    ''' <param name="Reg">The sender's registrable domain.</param>
    ''' <param name="Reading">The reading that matched.</param>
    ''' <param name="Marks">What the fold found in the sender's domain.</param>
    ''' <param name="Hit">The known domain it matched.</param>
    Private Shared Function Accused(ByVal Reg As String,
                                     ByVal Reading As FoldVariant,
                                     ByVal Marks As FoldFlags,
                                     ByVal Hit As KnownDomain) As SpamRuleResult
        Dim Detail As String
        ' Every branch keeps the full 4.5 except the accent case and the plain same-reading case,
        ' which weigh 1.
        Dim Pull As Double = Loudest

        ' Only the first branch that applies writes the detail: swaps in the matching reading,
        ' then invisible characters, then another script, then other letterforms.
        If Reading.Swaps.Count > 0 Then
            Detail = Reg & " is written to look like " & Hit.Domain & " -- " &
                     Tallied(Reading.Swaps)

        ElseIf Marks.Invisible Then
            Detail = Hit.Domain & " here is not " & Hit.Domain & " -- there is " &
                     Hiding(Marks) & " inside the name"

        ElseIf Marks.NonLatin Then
            Detail = Hit.Domain & " here is not " & Hit.Domain & " -- " &
                     Tallied(Marks.Swaps)

        ElseIf Marks.Compatible Then
            Detail = Reg & " is written to look like " & Hit.Domain & ", in letterforms that are not the ordinary ones"

        Else
            ' Differing only by an accent is often the same company: a soft verdict.
            If Marks.Accent OrElse Hit.Accented Then
                Return SpamRuleResult.Spam(1, Reg & " and " & Hit.Domain & ", which " & Hit.Clause &
                                           ", differ only by an accent -- often the same company, occasionally not")
            End If

            Pull = 1
            Detail = Reg & " and " & Hit.Domain & " are spelled differently but read the same"
        End If

        ' For a hit on paypal.com this appends ". paypal.com " followed by its Clause, then ", and
        ' this is not it."
        Detail &= ". " & Hit.Domain & " " & Hit.Clause & ", and this is not it."

        If Marks.Puny Then Detail &= " The domain was written as punycode."

        Return SpamRuleResult.Spam(Pull, Detail)
    End Function

    ''' <summary>What is hidden in the name, named for a reader.</summary>
    Private Shared Function Hiding(ByVal Marks As FoldFlags) As String
        If Marks.Hidden.Count = 0 Then Return "an invisible character"
        Return String.Join(" and ", Marks.Hidden)
    End Function

    ''' <summary>The swaps made in a name, each named once with how often it
    ''' occurs.</summary>
    ''' <param name="Swaps">The swaps as the fold wrote them.</param>
    Private Shared Function Tallied(ByVal Swaps As List(Of String)) As String
        Dim Out As New List(Of String)()
        ' GroupBy keeps first-appearance order. Swaps {"a", "a", "b"} become "a, twice; b".
        For Each G In Swaps.GroupBy(Function(S) S)
            Out.Add(G.Key & Times(G.Count()))
        Next
        Return String.Join("; ", Out)
    End Function

    ''' <summary>How many times a swap occurs, as words.</summary>
    Private Shared Function Times(ByVal Many As Integer) As String
        Select Case Many
            ' Zero or one occurrence adds nothing; 5 gives ", 5 times".
            Case Is <= 1 : Return ""
            Case 2 : Return ", twice"
            Case 3 : Return ", three times"
            Case Else : Return ", " & Many.ToString() & " times"
        End Select
    End Function

    ''' <summary>A message marked as not spam forgives its sender's registrable
    ''' domain, which is saved to the settings (see <see cref="Pardoned"/>).</summary>
    ''' <param name="IsSpam">Whether the message was marked as spam; only
    '''   <b>False</b> is learned.</param>
    Public Sub Learn(ByVal Summary As MailSummary,
                     ByVal IsSpam As Boolean) Implements ILearningRule.Learn
        ' A spam mark teaches nothing; only a not-spam mark forgives.
        If IsSpam OrElse Summary Is Nothing Then Return
        Try
            Dim Reg As String = DomainFold.Registrable(DomainFold.HostOf(Summary.FromAddress))
            ' When the sender yields no registrable domain, nothing is forgiven or saved.
            If Reg = "" Then Return
            ' A domain already forgiven is not saved again.
            If Me.Forgiven.Add(Reg) Then Me.Persist()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>The forgiven registrable domains, sorted.</summary>
    Public ReadOnly Property Pardoned As IEnumerable(Of String)
        Get
            ' OrderBy here uses the default, culture-sensitive string comparison, not ordinal.
            Return Me.Forgiven.OrderBy(Function(D) D)
        End Get
    End Property

    ''' <summary>Reads the forgiven domains from the settings.</summary>
    Private Sub Recall()
        ' Clearing first makes a repeated Recall replace the set rather than merge into it.
        Me.Forgiven.Clear()
        If Me.Store Is Nothing Then Return
        Try
            ' ";" is the separator Persist writes. The set ignores case, so "PayPal.com" and
            ' "paypal.com" are kept once.
            For Each Entry As String In Me.Store.GetValue(SectionName, "Forgiven", "").Split(";"c)
                Dim Reg As String = Entry.Trim()
                If Reg.Length > 0 Then Me.Forgiven.Add(Reg)
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>Saves the forgiven domains to the settings.</summary>
    Private Sub Persist()
        If Me.Store Is Nothing Then Return
        Try
            ' Each new pardon rewrites and saves the whole list. If saving throws, the domain
            ' stays forgiven in memory only.
            Me.Store.SetValue(SectionName, "Forgiven",
                              String.Join(";", Me.Forgiven.OrderBy(Function(D) D)))
            Me.Store.Save(False)
        Catch ex As Exception
        End Try
    End Sub
End Class
