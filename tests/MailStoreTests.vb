''' <summary>TelnoTix's mailbox accounts, kept passwords and message store with its SQLite index.</summary>
Public Class MailStoreTests

    ''' <summary>
    ''' Builds a minimal message; the date is fixed and the Message-ID random unless Id is given, so
    ''' repeated calls give distinct messages.
    ''' </summary>
    Friend Shared Function Message(From As String, Subject As String, Optional Id As String = Nothing) As MimeMessage
        Dim Made As New MimeMessage()
        Made.From.Add(MailboxAddress.Parse(From))
        Made.To.Add(MailboxAddress.Parse("me@example.org"))
        Made.Subject = Subject
        Made.MessageId = If(Id, Guid.NewGuid().ToString("N") & "@example.org")
        Made.Date = New DateTimeOffset(2024, 3, 5, 10, 0, 0, TimeSpan.Zero)
        Made.Body = New TextPart("plain") With {.Text = "Hello about " & Subject}
        Return Made
    End Function

    Friend Shared Function Keep(Box As Mailbox, Made As MimeMessage, Optional Basket As MailBasket = MailBasket.Inbox) As StoreResult
        ' Received is fixed in March 2024, and the store names its folders by it, as
        ' StoreNamesFiles shows.
        Dim Summary As New MailSummary With {.MessageId = Made.MessageId, .FromAddress = Made.From.Mailboxes.First().Address,
                                             .Subject = Made.Subject, .Date = Made.Date.LocalDateTime, .Basket = Basket,
                                             .Received = New Date(2024, 3, 5, 11, 0, 0)}
        ' The store hands a stream to the writer callback, which returns the number of bytes it
        ' wrote, measured from the starting position.
        Return Box.Keep(Summary, Function(Into)
                                     Dim Start = Into.Position
                                     Made.WriteTo(Into)
                                     Return Into.Position - Start
                                 End Function)
    End Function

    <Fact>
    Public Sub AccountMarkerRoundTrips()
        Dim Folder = ScratchFolder()
        Assert.Null(MailAccount.Read(Folder))
        Assert.Equal("", MailAccount.TransportOf(Folder))
        Dim Account As New MailAccount(Folder) With {.Address = "me@example.org", .DisplayName = "Me", .Host = "pop.example.org", .Port = 1110,
            .Ssl = False, .Username = "me", .SmtpHost = "smtp.example.org", .SmtpPort = 25, .SmtpSecurity = "None", .LeaveOnServer = False,
            .GraceDays = 3, .SweepBatch = 9, .Transport = "gmail", .Machine = "box"}
        Assert.True(Account.Save())
        Assert.True(MailAccount.Marks(Folder))
        Dim Back = MailAccount.Read(Folder)
        ' Every readable, non-indexed public property is compared, so a new property that Save and
        ' Read do not both carry fails here.
        For Each Field In GetType(MailAccount).GetProperties().Where(Function(P) P.CanRead AndAlso P.GetIndexParameters().Length = 0)
            Assert.Equal(Field.GetValue(Account), Field.GetValue(Back))
        Next
        ' Saving Transport as gmail makes TransportOf report GmailTransport.
        Assert.Equal(MailAccount.GmailTransport, MailAccount.TransportOf(Folder))
    End Sub

    <Fact>
    Public Sub PasswordsAreKeptAndForgotten()
        Dim Account As New MailAccount(ScratchFolder()) With {.Id = MailAccount.Fresh()}
        Assert.False(Account.SignedIn())
        Assert.True(Account.Remember("s3cret pass"))
        Assert.True(Account.SignedIn())
        Assert.Equal("s3cret pass", Account.Secret())
        Assert.True(Account.SignOut())
        Assert.False(Account.SignedIn())
        Assert.Equal("", Account.Secret())
    End Sub

    <Fact>
    Public Sub MailboxKeepsMarksMovesAndRebuilds()
        Dim Folder = ScratchFolder()
        Using Box = Mailbox.Make(Folder, New MailAccount(Folder) With {.Address = "me@example.org"})
            Assert.NotNull(Box)
            Assert.True(MailAccount.Marks(Folder))
            ' Make also writes the account marker and creates the Sent folder.
            Assert.True(Directory.Exists(Path.Combine(Folder, "Sent")))

            Dim First = Message("ann@example.com", "Lunch")
            Dim Kept = Keep(Box, First)
            Assert.True(Kept.Ok)
            Assert.StartsWith(Path.Combine("Messages", "2024", "03"), Kept.RelativePath)
            Assert.True(Keep(Box, Message("bob@example.com", "Report")).Ok)
            ' Keeping the same message again is reported as Already and writes no second file,
            ' leaving two .eml files.
            Assert.True(Keep(Box, First).Already)
            Assert.Equal(2, Directory.GetFiles(Path.Combine(Folder, "Messages"), "*.eml", SearchOption.AllDirectories).Length)

            ' The print depends only on the Message-ID, so a bare summary finds the kept message.
            Dim Print = MailStore.Printed(New MailSummary With {.MessageId = First.MessageId})
            Assert.Equal(Path.Combine(Folder, Kept.RelativePath), Box.Whereabouts(Print))
            Box.Mark(Print, MailMark.Flagged, True)
            Box.Move(Print, MailBasket.Spam)
            Assert.Equal(MailBasket.Spam, Box.Index.Row(Print).Basket)
            ' Moving changes the basket of the existing row, so the total stays 2.
            Assert.Equal(2, Box.Index.Counts().Values.Sum())

            Dim Waiting As New MailSummary With {.Uid = "uid-9", .FromAddress = "x@example.net", .Subject = "Pending", .Basket = MailBasket.Inbox}
            Box.Noted(Waiting)
            Assert.Equal(3, Box.Index.Counts().Values.Sum())
            ' A noted summary adds an index row without a file, and its uid is not counted as
            ' known.
            Assert.DoesNotContain("uid-9", Box.Index.KnownUids())
            Assert.True(Box.Forget(Waiting.Print))
        End Using

        ' With the index file deleted, Open must rebuild it from the stored messages, keeping the
        ' flag and the Spam basket set before.
        File.Delete(MailAccount.Read(Folder).IndexPath)
        Using Box = Mailbox.Open(Folder)
            Dim Print = Box.Index.Rows(MailBasket.Spam, "").Single().Print
            Assert.Equal(MailMark.Flagged, Box.Index.Row(Print).Flags And MailMark.Flagged)
            ' Rows filters by basket and a search text; Report matches one inbox message.
            Assert.Single(Box.Index.Rows(MailBasket.Inbox, "Report"))
            File.Delete(Box.Whereabouts(Print))
            Assert.Equal("", Box.Whereabouts(Print))
            ' Once the file is gone, Whereabouts returns an empty string and the row is no longer
            ' Present.
            Assert.False(Box.Index.Row(Print).Present)
        End Using
    End Sub

    <Fact>
    Public Sub StoreNamesFiles()
        Dim Summary As New MailSummary With {.MessageId = "<ABC@host>", .FromName = "Ann: ""A""", .Subject = "Hi/there?", .Received = New Date(2023, 12, 31, 23, 59, 0)}
        Dim Print = MailStore.Printed(Summary)
        ' Case and surrounding spaces in the Message-ID, and the subject, do not change the print.
        Assert.Equal(Print, MailStore.Printed(New MailSummary With {.MessageId = " <abc@host> ", .Subject = "other"}))
        Assert.Equal(64, Print.Length)
        Dim Name = MailStore.Named("/mail", Summary, Print, MailBasket.Inbox)
        ' Files go under Messages by the year and month of Received and are named from its minute,
        ' here 2023-12-31 2359.
        Assert.StartsWith(Path.Combine("Messages", "2023", "12", "2023-12-31 2359"), Name)
        ' The first 8 characters of the print, in brackets, end the name despite the colon,
        ' quotes, slash and question mark in sender and subject.
        Assert.EndsWith("[" & Print.Substring(0, 8) & "].eml", Name)
        Summary.FromName = New String("n"c, 40)
        Summary.Subject = New String("s"c, 60)
        ' Even a 40-character sender and a 60-character subject leave the bracketed print at the
        ' end.
        Assert.EndsWith("[" & Print.Substring(0, 8) & "].eml", MailStore.Named("/mail", Summary, Print, MailBasket.Inbox))
        ' Drafts are kept flat, with no year or month folders, and with no sender or subject the
        ' name is only the minute and the print.
        Assert.Equal(Path.Combine("Drafts", "2023-12-31 2359 [" & Print.Substring(0, 8) & "].eml"), MailStore.Named("/mail", New MailSummary With {.Received = Summary.Received}, Print, MailBasket.Drafts))
        Assert.Equal("Spam", MailStore.Folder(MailBasket.Spam))
        Assert.Equal("Messages", MailStore.Folder(MailBasket.Unknown))
        Dim Ann As New KeyValuePair(Of String, String)("Ann", "ann@home.test")
        ' An address with a doubled @ is dropped, so the written list equals Ann's alone.
        Assert.Equal(MailAddresses.Written({Ann}), MailAddresses.Written({Ann, New KeyValuePair(Of String, String)("Bad", "bad@@home")}))
        Assert.Contains("ann@home.test", MailAddresses.Written({Ann}))
    End Sub

End Class
