''' <summary>TelnoTix contacts: vCard reading and writing, and the address book folder.</summary>
Public Class ContactTests

    ''' <summary>
    ''' The data is kept as text so the same photo can go into both cards and be compared, once
    ''' decoded, with PhotoBytes.
    ''' </summary>
    Private Const Photo As String = "iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAADUlEQVR42mNk+M9QDwADhgGAWjR9awAAAABJRU5ErkJggg=="

    ''' <summary>
    ''' Ann's card uses escaped commas and semicolons, a continuation line starting with spaces, an
    ''' inline data PHOTO and an X- property. CheckAnn therefore covers unescaping, unfolding and
    ''' keeping unknown lines.
    ''' </summary>
    Private Shared ReadOnly Version4 As String = String.Join(vbCrLf, {
        "BEGIN:VCARD", "VERSION:4.0", "UID:urn:uuid:1", "FN:Ann Example", "N:Example;Ann;Marie;Dr.;PhD",
        "ORG:Widgets\, Inc.;Sales", "TEL;TYPE=work,voice;PREF=1:+1 555 0100", "EMAIL;TYPE=home:ann@example.com",
        "ADR;TYPE=work:;;1 Main St;Springfield;;12345;USA", "CATEGORIES:Friends,Work", "NOTE:Met at the fair\; liked",
        "  the tea", "PHOTO:data:image/png;base64," & Photo, "X-SPOUSE;TYPE=x:Bob", "END:VCARD"})

    ''' <summary>
    ''' Carl's card has no FN, so his display name must come from N. His PHOTO uses the 3.0
    ''' ENCODING=b form.
    ''' </summary>
    Private Shared ReadOnly Version3 As String = String.Join(vbCrLf, {
        "BEGIN:VCARD", "VERSION:3.0", "N:Smith;Carl;;;", "TEL;TYPE=CELL:555-0199", "EMAIL;TYPE=INTERNET,WORK:carl@example.net",
        "PHOTO;ENCODING=b;TYPE=PNG:" & Photo, "X-CUSTOM:kept", "END:VCARD"})

    Private Shared Sub CheckAnn(Ann As Contact)
        Assert.Equal("Ann Example", Ann.DisplayName)
        Assert.Equal(("Example", "Ann", "Dr."), (Ann.Family, Ann.Given, Ann.Prefix))
        Assert.Equal("Widgets, Inc.", Ann.Organisation)
        Assert.Equal("+1 555 0100", Ann.Phones.Single().Value)
        Assert.Contains("work", Ann.Phones.Single().Kinds)
        Assert.Equal("ann@example.com", Ann.Emails.Single().Value)
        Assert.Equal("Springfield", Ann.Addresses.Single().Locality)
        Assert.Equal({"Friends", "Work"}, Ann.Categories)
        ' Unfolding drops the line break and one leading space. The line "  the tea" therefore
        ' rejoins as " the tea" after "liked".
        Assert.Equal("Met at the fair; liked the tea", Ann.Note)
        Assert.Equal(Convert.FromBase64String(Photo), Ann.PhotoBytes)
        Assert.Equal("X-SPOUSE", Ann.Extras.Single().Name)
    End Sub

    <Fact>
    Public Sub ReadsAndWritesBothVersions()
        ' Two cards in one text come back as two contacts, in order.
        Dim Cards = VCard.Parse(Version4 & vbCrLf & Version3)
        Assert.Equal(2, Cards.Count)
        CheckAnn(Cards(0))
        Dim Carl = Cards(1)
        Assert.Equal("3.0", Carl.ReadFrom)
        Assert.Equal("Carl Smith", Carl.DisplayName)
        Assert.Equal("carl@example.net", Carl.Emails.Single().Value)
        Assert.NotNull(Carl.PhotoBytes)

        ' Writing and reading again must keep Ann's fields, Carl's unknown line exactly, and his
        ' phone.
        Dim Again = VCard.Parse(VCard.Written(Cards))
        CheckAnn(Again(0))
        Assert.Equal("X-CUSTOM:kept", Again(1).Extras.Single().Line)
        Assert.Equal("555-0199", Again(1).Phones.Single().Value)

        ' An emoji is two UTF-16 halves; wherever the fold falls, the saved card gives it back whole.
        Dim Saved = Path.Combine(ScratchFolder(), "emoji.vcf")
        ' Padding of 64 to 72 moves the emoji across the point where a long line is folded. A fold
        ' between the two halves of the pair would then show up as a changed note.
        For Pad = 64 To 72
            Dim Note = New String("a"c, Pad) & Char.ConvertFromUtf32(&H1F600) & " end"
            Dim Card = VCard.Parse(String.Join(vbCrLf, {"BEGIN:VCARD", "VERSION:4.0", "FN:Emoji", "NOTE:" & Note, "END:VCARD"})).Single()
            File.WriteAllText(Saved, VCard.WrittenOne(Card))
            Assert.Equal(Note, VCard.ReadFile(Saved).Single().Note)
        Next
    End Sub

    <Fact>
    Public Sub ContactListLoadsAFolder()
        Dim Folder = ScratchFolder()
        File.WriteAllText(Path.Combine(Folder, "ann.vcf"), Version4)
        File.WriteAllText(Path.Combine(Folder, "carl.vcf"), Version3)
        ' Only .vcf files count: notes.txt holds a valid card but must not add a third contact.
        File.WriteAllText(Path.Combine(Folder, "notes.txt"), Version3)
        Dim Book As New ContactList(Folder)
        Book.Load()
        Assert.Equal({"Ann Example", "Carl Smith"}, Book.Contacts.Select(Function(C) C.DisplayName))
        ' An empty path and a missing file both give an empty list instead of throwing.
        Assert.Empty(VCard.ReadFile(""))
        Assert.Empty(VCard.ReadFile(Path.Combine(Folder, "missing.vcf")))
    End Sub

End Class
