''' <summary>TelnoTix spam judgement: the filter a mailbox judges with, its marks and look-alike sender domains.</summary>
Public Class SpamTests

    ''' <summary>
    ''' Fills in only the sender and subject, which is all the filter and rules here read.
    ''' </summary>
    Private Shared Function From(Address As String, Optional Subject As String = "Hello") As MailSummary
        Return New MailSummary With {.FromAddress = Address, .Subject = Subject}
    End Function

    ''' <summary>
    ''' Classify records its verdict in the summary's Basket, and that verdict is returned.
    ''' </summary>
    Private Shared Function Judged(Filter As SpamFilter, Summary As MailSummary) As MailBasket
        Filter.Classify(Summary)
        Return Summary.Basket
    End Function

    <Fact>
    Public Sub MailboxFilterFilesMarkedContactsAndStrangers()
        Dim Root = ScratchFolder()
        Dim Box = Path.Combine(Root, "Mail", "Home")
        Dim Contacts = Path.Combine(Root, "Contacts")
        Directory.CreateDirectory(Box)
        Directory.CreateDirectory(Contacts)
        File.WriteAllText(Path.Combine(Contacts, "ann.vcf"), "BEGIN:VCARD" & vbCrLf & "VERSION:4.0" & vbCrLf & "FN:Ann" & vbCrLf & "EMAIL:ann@friends.org" & vbCrLf & "END:VCARD")
        Dim Account As New MailAccount(Box) With {.Address = "me@home.net"}
        Account.Save()
        ' ContactsNear finds the Contacts folder two levels above the mailbox, from Root/Mail/Home
        ' to Root/Contacts.
        Assert.Equal(Contacts, MailJudgement.ContactsNear(Box))

        Using Store As New Settings(Account.SpamPath)
            Call New SpamMarks(Store).Accuse(SpamMark.Address, "seller@junk.biz")
        End Using
        ' The account's filter sends a marked address to Spam, a contact to Inbox, and anyone else
        ' to Unknown.
        Dim Filter = MailScan.Filtering(Account)
        Assert.Equal(MailBasket.Spam, Judged(Filter, From("seller@junk.biz")))
        Assert.Equal(MailBasket.Inbox, Judged(Filter, From("ann@friends.org")))
        Assert.Equal(MailBasket.Unknown, Judged(Filter, From("someone@elsewhere.com")))

        Dim Stranger = From("pushy@ads.example")
        ' Teaching True files the sender as spam. Teaching False undoes that, back to Unknown
        ' rather than Inbox, because the sender is still not a contact.
        Filter.Teach(Stranger, True)
        Assert.Equal(MailBasket.Spam, Judged(Filter, From("pushy@ads.example")))
        Filter.Teach(Stranger, False)
        Assert.Equal(MailBasket.Unknown, Judged(Filter, From("pushy@ads.example")))
    End Sub

    <Fact>
    Public Sub LookalikeDomainsAreAccused()
        ' Nothing is passed for the first three arguments, and only the settings file is given.
        Dim Rule As New LookalikeRule(Nothing, Nothing, Nothing, New Settings(Path.Combine(ScratchFolder(), "spam.ini")))
        Dim Accused = Function(Address As String) Rule.Evaluate(From(Address))
        ' The digit 1 standing in for the letter l earns the Loudest score, and "rn" standing in
        ' for "m" is caught the same way.
        Dim One = Accused("service@paypa1.com")
        Assert.Equal(LookalikeRule.Loudest, One.Score)
        Assert.Contains("paypa1.com is written to look like paypal.com", One.Reason)
        Assert.Contains("look like amazon.com", Accused("deals@arnazon.com").Reason)
        ' A single Cyrillic letter in place of a Latin p also scores Loudest, and the reason names
        ' the swap; with one swap only, it never says "twice".
        Dim Cyrillic = Accused("help@раypal.com")
        Assert.Equal(LookalikeRule.Loudest, Cyrillic.Score)
        Assert.Contains("Cyrillic р for p;", Cyrillic.Reason)
        Assert.DoesNotContain("twice", Cyrillic.Reason)
        ' A domain that differs by an accent alone scores exactly 1.0.
        Dim Accent = Accused("orders@amazón.com")
        Assert.Equal(1.0, Accent.Score)
        Assert.Contains("differ only by an accent", Accent.Reason)
        ' A punycode domain has its form named in the reason.
        Assert.Contains("punycode", Accused("help@xn--pypal-4ve.com").Reason)
        ' The genuine domain and an unrelated one both return the shared Neutral instance, checked
        ' by reference.
        Assert.Same(SpamRuleResult.Neutral, Accused("service@paypal.com"))
        Assert.Same(SpamRuleResult.Neutral, Accused("news@gardening.org"))

        ' Marking a look-alike sender as not spam pardons its domain, subdomains included.
        Rule.Learn(From("service@paypa1.com"), False)
        Assert.Same(SpamRuleResult.Neutral, Accused("billing@mail.paypa1.com"))
        Assert.Contains("paypa1.com", Rule.Pardoned)
    End Sub

    <Fact>
    Public Sub SpamMarksAccuseExcuseMatchAndSuggest()
        Dim Marks As New SpamMarks(New Settings(Path.Combine(ScratchFolder(), "spam.ini")))
        ' Domain marks take an address or a bare domain and compare case-insensitively, so a
        ' second accusal of the same domain returns False.
        Assert.True(Marks.Accuse(SpamMark.Domain, "x@bad.example"))
        Assert.False(Marks.Accuse(SpamMark.Domain, "BAD.example"))
        Assert.True(Marks.Accuse(SpamMark.Subject, "lottery"))
        ' A domain mark matches subdomains, but not a domain that only ends in the same text, such
        ' as notbad.example.
        Assert.Equal(SpamMark.Domain, Marks.Matched("a@mail.bad.example", "").Kind)
        Assert.Null(Marks.Matched("a@notbad.example", ""))
        ' A subject mark matches a word anywhere in the subject, whatever its case.
        Assert.Equal("lottery", Marks.Matched("a@ok.example", "You won the Lottery").What)
        Assert.True(Marks.Excuse(SpamMark.Domain, "bad.example"))
        Assert.Null(Marks.Matched("a@bad.example", ""))
        ' Suggested trims the address; SuggestedDomain drops the host name but keeps a two-part
        ' suffix such as co.uk.
        Assert.Equal("ann@x.org", SpamMarks.Suggested(" ann@x.org "))
        Assert.Equal("example.co.uk", SpamMarks.SuggestedDomain("ann@mail.example.co.uk"))
    End Sub

End Class
