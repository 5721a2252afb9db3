''' <summary>
''' TelnoTix POP3 collection, deletion and probing, against Debian's dovecot, started by each test on 127.0.0.1:
''' one instance in plain text, one with TLS and a self-signed certificate for localhost.
''' </summary>
Public Class Pop3Tests
    Implements IDisposable

    ''' <summary>
    ''' Each instance gets its own scratch folder, passwd file, maildir and two free ports. NewMail
    ''' is the maildir's "new" folder, where Deliver drops messages for the server to hand out.
    ''' </summary>
    Private ReadOnly Folder As String = ScratchFolder()
    Private ReadOnly PlainPort As Integer = FreePort()
    Private ReadOnly TlsPort As Integer = FreePort()
    Private ReadOnly Servers As New List(Of Process)
    Private ReadOnly NewMail As String = Path.Combine(Folder, "home", "me", "Maildir", "new")

    Public Sub New()
        Directory.CreateDirectory(NewMail)
        Directory.CreateDirectory(Path.Combine(Folder, "home", "me", "Maildir", "cur"))
        Directory.CreateDirectory(Path.Combine(Folder, "home", "me", "Maildir", "tmp"))
        ' One passwd-file user named "me" with a plain-text password and its home in the scratch
        ' folder; the doubled braces yield the literal {PLAIN} scheme inside the interpolated
        ' string.
        File.WriteAllText(Path.Combine(Folder, "passwd"), $"me:{{PLAIN}}secret:65534:65534::{Path.Combine(Folder, "home", "me")}::" & vbLf)
        ' A self-signed certificate naming localhost both as common name and as subjectAltName,
        ' for the TLS instance.
        Shell("openssl", $"req -x509 -newkey rsa:2048 -nodes -days 30 -subj /CN=localhost -addext subjectAltName=DNS:localhost -keyout ""{Folder}/key.pem"" -out ""{Folder}/cert.pem""")
        ' The plain instance turns TLS off and listens on PlainPort. The TLS instance requires
        ' TLS, disables the plain listener with port 0, and serves implicit TLS on TlsPort.
        Start("plain", $"ssl = no{vbLf}service pop3-login {{{vbLf} inet_listener pop3 {{{vbLf}  port = {PlainPort}{vbLf} }}{vbLf}}}")
        Start("tls", $"ssl = required{vbLf}ssl_cert = <{Folder}/cert.pem{vbLf}ssl_key = <{Folder}/key.pem{vbLf}service pop3-login {{{vbLf} inet_listener pop3 {{{vbLf}  port = 0{vbLf} }}{vbLf} inet_listener pop3s {{{vbLf}  port = {TlsPort}{vbLf}  ssl = yes{vbLf} }}{vbLf}}}")
        ' Both listeners must accept connections before any test talks to them.
        WaitForPort(PlainPort)
        WaitForPort(TlsPort)
    End Sub

    ''' <summary>
    ''' Gives each instance its own config, run, state and log paths under a named folder, so
    ''' several servers can run side by side. Plaintext auth is allowed so the plain instance
    ''' accepts a login without TLS. The server runs in the foreground, and Dispose stops it with
    ''' Kill.
    ''' </summary>
    Private Sub Start(Name As String, Extra As String)
        Dim Base = Path.Combine(Folder, Name)
        Directory.CreateDirectory(Base)
        Dim Config = Path.Combine(Base, "dovecot.conf")
        File.WriteAllText(Config, String.Join(vbLf, {
            $"base_dir = {Base}/run", $"state_dir = {Base}/state", $"log_path = {Base}/dovecot.log", "protocols = pop3", "listen = 127.0.0.1",
            "disable_plaintext_auth = no", "auth_mechanisms = plain login", $"mail_location = maildir:~/Maildir",
            $"passdb {{{vbLf} driver = passwd-file{vbLf} args = scheme=PLAIN {Folder}/passwd{vbLf}}}",
            $"userdb {{{vbLf} driver = passwd-file{vbLf} args = {Folder}/passwd{vbLf}}}", Extra, ""}))
        Servers.Add(Process.Start(New ProcessStartInfo("/usr/sbin/dovecot", $"-F -c ""{Config}""") With {.UseShellExecute = False, .RedirectStandardError = True, .RedirectStandardOutput = True}))
    End Sub

    ''' <summary>
    ''' Runs a program to completion and reads both of its output streams, so a full pipe cannot
    ''' stall it.
    ''' </summary>
    Private Shared Sub Shell(Exe As String, Arguments As String)
        Using P = Process.Start(New ProcessStartInfo(Exe, Arguments) With {.UseShellExecute = False, .RedirectStandardError = True, .RedirectStandardOutput = True})
            P.StandardError.ReadToEndAsync()
            P.StandardOutput.ReadToEnd()
            P.WaitForExit()
        End Using
    End Sub

    ''' <summary>Leaves a message on the server.</summary>
    Private Sub Deliver(From As String, Subject As String)
        ' The message is written straight into the maildir, then chown gives the whole home tree
        ' to the uid and gid from the passwd line, so the server can read and move it.
        Dim Made = MailStoreTests.Message(From, Subject)
        Made.WriteTo(Path.Combine(NewMail, $"{Guid.NewGuid():N}.eml.host"))
        Shell("chown", $"-R 65534:65534 ""{Path.Combine(Folder, "home")}""")
    End Sub

    ''' <summary>
    ''' Errors from servers that have already exited are swallowed, so cleanup still reaches every
    ''' server.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each Server In Servers
            Try
                Server.Kill()
                Server.WaitForExit()
            Catch
            End Try
        Next
    End Sub

    ''' <summary>
    ''' The account is saved and read back before the password is remembered, so tests use the
    ''' account as stored. Only the default password matches the passwd file; any other makes the
    ''' login fail.
    ''' </summary>
    Private Function Account(Box As String, Optional Password As String = "secret") As MailAccount
        Dim Made As New MailAccount(Box) With {.Address = "me@home.test", .Host = "127.0.0.1", .Port = PlainPort, .Ssl = False, .Username = "me"}
        Made.Save()
        Made = MailAccount.Read(Box)
        Made.Remember(Password)
        Return Made
    End Function

    <Fact>
    Public Sub CollectsAndSortsNewMail()
        Deliver("ann@friends.test", "Lunch")
        Deliver("seller@junk.test", "Offer")
        Deliver("someone@else.test", "Question")
        Dim Contacts = Path.Combine(Folder, "Contacts")
        Directory.CreateDirectory(Contacts)
        ' A contact card for the first sender sits in a Contacts folder beside the mail folder, so
        ' that sender counts as known.
        File.WriteAllText(Path.Combine(Contacts, "ann.vcf"), "BEGIN:VCARD" & vbCrLf & "VERSION:4.0" & vbCrLf & "EMAIL:ann@friends.test" & vbCrLf & "END:VCARD")
        Dim BoxFolder = Path.Combine(Folder, "Mail")
        Dim Known = Account(BoxFolder)
        Using Marks As New Settings(Known.SpamPath)
            ' The seller's address is marked as spam in the account's spam settings before the
            ' scan.
            Call New SpamMarks(Marks).Accuse(SpamMark.Address, "seller@junk.test")
        End Using

        Using Box = Mailbox.Make(BoxFolder, Known)
            Dim Report = New MailScan(Box, Known.Opened(), MailScan.Filtering(Known)).Check()
            ' Three are found and stored, none refused, and one stranger: the sender with neither
            ' a contact card nor a spam mark. The spam goes to the Spam folder, the other two to
            ' Messages, and only the contact's message counts in Inbox.
            Assert.Equal((3, 3, 0, 1), (Report.Found, Report.Stored, Report.Refused, Report.Strangers))
            Assert.Equal("3 new messages collected, 1 from senders you do not know yet.", MailScan.Summed(Report))
            Assert.Single(Directory.GetFiles(Path.Combine(BoxFolder, "Spam"), "*.eml", SearchOption.AllDirectories))
            Assert.Equal(2, Directory.GetFiles(Path.Combine(BoxFolder, "Messages"), "*.eml", SearchOption.AllDirectories).Length)
            Assert.Equal(1, Box.Index.Counts()(MailBasket.Inbox))

            ' A second scan finds nothing new because the three messages were already collected.
            Dim Again = New MailScan(Box, Known.Opened(), MailScan.Filtering(Known)).Check()
            Assert.Equal("No new mail.", MailScan.Summed(Again))
        End Using
        Known.SignOut()
    End Sub

    <Fact>
    Public Sub AWrongPasswordIsTrouble()
        Deliver("ann@friends.test", "Lunch")
        Dim BoxFolder = Path.Combine(Folder, "Mail")
        Dim Known = Account(BoxFolder, "wrong")
        Using Box = Mailbox.Make(BoxFolder, Known)
            Dim Report = New MailScan(Box, Known.Opened(), MailScan.Filtering(Known)).Check()
            ' A failed login gives Ok as False, and the summary starts with the error prefix
            ' instead of a count.
            Assert.False(Report.Ok)
            Assert.StartsWith("Could not check mail: ", MailScan.Summed(Report))
        End Using
        Known.SignOut()
    End Sub

    <Fact>
    Public Sub DeletesMessagesByUid()
        For Each Subject In {"One", "Two", "Three"}
            Deliver("ann@friends.test", Subject)
        Next
        ' Talks to the plain server directly, without a MailAccount.
        Dim Service As New Pop3Service With {.Host = "127.0.0.1", .Port = PlainPort, .UseSsl = False, .Username = "me", .Password = "secret"}
        Assert.True(Service.HasUids())
        Dim Listed = Service.FetchSummaries()
        Dim Kept = Listed.Last()
        ' The last listed message is kept and the other two are deleted by UID; the report must
        ' show the deletion committed and list both UIDs asked for.
        Dim Going = Listed.Where(Function(S) S IsNot Kept).Select(Function(S) S.Uid).ToList()
        Dim Report = Service.DeleteMessages(Going)
        Assert.True(Report.Committed)
        Assert.Equal(2, Report.Asked.Count)
        Assert.Equal({Kept.Subject}, Service.FetchSummaries().Select(Function(S) S.Subject))
        ' Once the others are gone the kept message is index 0. The second call passes the index
        ' from the listing taken before the deletions, together with the UID.
        Assert.Contains("Hello about " & Kept.Subject, Service.FetchBody(0))
        Assert.Contains("Hello about " & Kept.Subject, Service.FetchBody(Kept.ServerIndex, Kept.Uid))
    End Sub

    <Fact>
    Public Sub ProbesServers()
        ' The plain server must be reachable and greet with "+OK".
        Dim Plain = MailProbe.Knock("127.0.0.1", PlainPort, False)
        Assert.True(Plain.Reached)
        Assert.StartsWith("+OK", Plain.Greeting)
        ' The certificate is self-signed, so it is not certified. It names localhost, expires
        ' within 25 to 31 days of now for a 30-day certificate, and Instead suggests localhost as
        ' the host name to use.
        Dim Tls = MailProbe.Knock("127.0.0.1", TlsPort, True)
        Assert.True(Tls.Reached)
        Assert.False(Tls.Certified)
        Assert.Contains("localhost", Tls.GoodFor)
        Assert.InRange(Tls.Expires, Date.Now.AddDays(25), Date.Now.AddDays(31))
        Assert.Equal("localhost", Tls.Instead)
        ' A second certificate names localhost only in its subject, with no subjectAltName, and
        ' Instead still suggests localhost.
        Shell("openssl", $"req -x509 -newkey rsa:2048 -nodes -days 30 -subj /CN=localhost/O=Zenratro -keyout ""{Folder}/bare.key"" -out ""{Folder}/bare.pem""")
        Dim BarePort = FreePort()
        Start("bare", $"ssl = required{vbLf}ssl_cert = <{Folder}/bare.pem{vbLf}ssl_key = <{Folder}/bare.key{vbLf}service pop3-login {{{vbLf} inet_listener pop3 {{{vbLf}  port = 0{vbLf} }}{vbLf} inet_listener pop3s {{{vbLf}  port = {BarePort}{vbLf}  ssl = yes{vbLf} }}{vbLf}}}")
        WaitForPort(BarePort)
        Assert.Equal("localhost", MailProbe.Knock("127.0.0.1", BarePort, True).Instead)
        ' A fresh free port has no listener, so the probe is not reached and Trouble carries a
        ' message.
        Dim Closed = MailProbe.Knock("127.0.0.1", FreePort(), False)
        Assert.False(Closed.Reached)
        Assert.NotEqual("", Closed.Trouble)
    End Sub

End Class
