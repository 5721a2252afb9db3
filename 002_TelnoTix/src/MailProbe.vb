Imports System.IO
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' Knocks on a mail server's door and gets a voice back. It opens a plain
''' connection, or, when asked for TLS, does the real handshake, because that
''' handshake is where a certificate either checks out or complains - and it
''' complains by name.
''' It sends nothing but a QUIT; it only asks a hostname "are you still
''' breathing, and do you know who I am".
''' </summary>
Public NotInheritable Class MailProbe

    ''' <summary>
    ''' Milliseconds. 10000 gives ten seconds for the connect wait and ten more for reading the
    ''' greeting.
    ''' </summary>
    Private Const Patience As Integer = 10000

    ''' <summary>
    ''' Only the shared members are used, so no instance can be made.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Finds out whether Host will talk, and whether its certificate tells the
    ''' truth. Ssl asks for a TLS handshake from the start - IMAPS on 993 and
    ''' SMTPS on 465 both greet in TLS, there is no plain line to speak first.
    ''' </summary>
    Public Shared Function Knock(ByVal Host As String, ByVal Port As Integer, ByVal Ssl As Boolean) As ProbeResult
        Dim Answer As New ProbeResult()
        If String.IsNullOrWhiteSpace(Host) Then
            Answer.Trouble = "No server has been named."
            Return Answer
        End If

        Dim Socket As New TcpClient()
        Try
            ' BeginConnect with WaitOne puts a limit on the connect, which TcpClient.Connect
            ' does not have. On timeout the pending attempt is dropped when Finally closes the
            ' socket.
            Dim Begun As IAsyncResult = Socket.BeginConnect(Host, Port, Nothing, Nothing)
            If Not Begun.AsyncWaitHandle.WaitOne(Patience) Then
                Answer.Trouble = (Host & " did not answer on port ") + Port.ToString() & "."
                Return Answer
            End If
            ' Rethrows a refused or unresolved connect, which the Catch turns into Trouble.
            Socket.EndConnect(Begun)
            Answer.Reached = True

            If Not Ssl Then
                'Nothing promised, nothing checked: there is no certificate to fool.
                Answer.Certified = True
                ' Set before reading, so a server that never greets ends Spoken after Patience
                ' instead of blocking.
                Socket.ReceiveTimeout = Patience
                Answer.Greeting = Spoken(Socket.GetStream())
                Return Answer
            End If

            Dim Errors As SslPolicyErrors = SslPolicyErrors.None
            ' Returning True lets the handshake finish even for a bad certificate, so the card
            ' and greeting can still be read. The errors are only recorded, and Errors is
            ' valid only after AuthenticateAsClient returns.
            Dim Complains As RemoteCertificateValidationCallback =
                Function(Sender As Object, Cert As X509Certificate, Chain As X509Chain, Found As SslPolicyErrors) As Boolean
                    Errors = Found
                    Return True
                End Function

            ' leaveInnerStreamOpen is False, so disposing Guarded also closes the network
            ' stream.
            Using Guarded As New SslStream(Socket.GetStream(), False, Complains)
                'server_name goes out in the handshake itself, so a server carrying several names can answer with the right certificate.
                Guarded.AuthenticateAsClient(Host)
                Guarded.ReadTimeout = Patience

                ' Read_ must run before Better, which picks names out of GoodFor.
                Read_(Guarded, Answer)
                Answer.Greeting = Spoken(Guarded)

                ' Certified must be set before Better, which returns empty for a certified
                ' server.
                Answer.Certified = Errors = SslPolicyErrors.None
                Answer.Instead = Better(Host, Answer)
                If Not Answer.Certified Then
                    If Errors.HasFlag(SslPolicyErrors.RemoteCertificateNameMismatch) Then
                        ' GoodFor may be empty, and then the sentence stops at the name.
                        Answer.Trouble = $"The certificate {Host} presents is not made out to that name." & If(Answer.GoodFor = "", "", " It is good for " & Answer.GoodFor & ".")
                    Else
                        Answer.Trouble = "The server's certificate could not be trusted: " & Errors.ToString()
                    End If
                End If
                Return Answer
            End Using
        Catch ex As Exception
            ' Reached stays True when the failure came after the connect, so a caller can tell
            ' "never reached" from "reached, then failed".
            Answer.Trouble = ex.Message
            Return Answer
        Finally
            ' Close has its own Try so that a failure there cannot replace the answer already
            ' built.
            Try
                Socket.Close()
            Catch ex As Exception
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Writes down when the certificate stops being good and the names it is
    ''' allowed to speak for. A certificate that cannot be read leaves both
    ''' as they were.
    ''' </summary>
    Private Shared Sub Read_(ByVal Guarded As SslStream, ByVal Answer As ProbeResult)
        Try
            ' With no certificate, Expires and GoodFor keep their earlier values.
            If Guarded.RemoteCertificate Is Nothing Then Return
            Using Card As New X509Certificate2(Guarded.RemoteCertificate)
                Answer.Expires = Card.NotAfter
                For Each Extension As X509Extension In Card.Extensions
                    If Extension.Oid IsNot Nothing AndAlso Extension.Oid.Value = "2.5.29.17" Then 'subjectAltName
                        ' Stripping the "DNS Name=" prefixes leaves a comma-separated list,
                        ' such as "mail.example.org, example.org". Better and Covered split
                        ' that list on commas.
                        Answer.GoodFor = Extension.Format(False).Replace("DNS Name=", "").Trim()
                    End If
                Next
                ' Without one, the subject's common name is the name the card speaks for.
                If Answer.GoodFor = "" Then Answer.GoodFor = Card.GetNameInfo(X509NameType.DnsName, False)
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' When the certificate did not fit Host, what else should be tried. The
    ''' first choice is the server's own introduction - a box that announces
    ''' itself as mail.example.org and carries a certificate for it was only
    ''' knocked on under the wrong door, and one knock under the right door
    ''' settles it. After that, the first usable name on the card itself.
    ''' </summary>
    Private Shared Function Better(ByVal Host As String, ByVal Answer As ProbeResult) As String
        ' A card made out to Host failed for another reason, which no other name mends.
        If Answer.Certified OrElse Covered(Answer.GoodFor, Host) Then Return ""

        'The greeting is an unprotected paragraph: a name out of it promises nothing until the retry's handshake settles it.
        Dim Named As String = Announced(Answer.Greeting)
        ' The announced name must differ from Host and be on the card. Otherwise a retry under
        ' it would fail the same way.
        If Named <> "" AndAlso Not Named.Equals(Host, StringComparison.OrdinalIgnoreCase) AndAlso Covered(Answer.GoodFor, Named) Then Return Named

        For Each Part As String In (Answer.GoodFor & "").Split(","c)
            Dim Candidate As String = Part.Trim()
            ' Wildcard entries are skipped because no one can connect to "*". The first
            ' remaining name that is not Host wins.
            If Candidate <> "" AndAlso Not Candidate.StartsWith("*", StringComparison.Ordinal) AndAlso Not Candidate.Equals(Host, StringComparison.OrdinalIgnoreCase) Then Return Candidate
        Next
        Return ""
    End Function

    ''' <summary>
    ''' The name a server gives itself in its greeting.
    ''' ESMTP replies "220 mail.example.org ESMTP Postfix";
    ''' IMAP greets "* OK [CAPABILITY ...] Dovecot ready." When no name is
    ''' found, the answer is empty.
    ''' </summary>
    Private Shared Function Announced(ByVal Greeting As String) As String
        Dim line As String = (Greeting & "").Trim()
        If line = "" Then Return ""

        'Addresses first: "<postmaster@mail.example.org>" out of a SMTP error, or bare out of a bounce.
        Dim open As Integer = line.IndexOf("<"c)
        If open >= 0 Then
            Dim closed As Integer = line.IndexOf(">"c, open)
            If closed > open Then
                Dim inside As String = line.Substring(open + 1, closed - open - 1)
                Dim at As Integer = inside.LastIndexOf("@"c)
                If at >= 0 Then
                    Dim domain As String = inside.Substring(at + 1).Trim()
                    If Hostlike(domain) Then Return domain
                End If
            End If
        End If

        'IMAP keeps the address out of those brackets ("[CAPABILITY IMAP4rev1 ...]"), so a hostname of its own has to turn up in the greeting.
        For Each Word As String In line.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            Dim Candidate As String = Word.Trim()
            If Hostlike(Candidate) Then Return Candidate
        Next
        Return ""
    End Function

    ''' <summary>Is it a name on the internet, or merely a word that met a dot.</summary>
    Private Shared Function Hostlike(ByVal Named As String) As Boolean
        If String.IsNullOrEmpty(Named) Then Return False
        'The shortest name taken here holds four characters ("a.io"); anything longer than 253 is a paragraph in a disguise.
        If Named.Length < 4 OrElse Named.Length > 253 Then Return False
        Dim Labels() As String = Named.Split("."c)
        If Labels.Length < 2 Then Return False
        For Each Label As String In Labels
            ' An empty label rejects leading, trailing and doubled dots.
            If Label = "" OrElse Label.StartsWith("-", StringComparison.Ordinal) OrElse Label.EndsWith("-", StringComparison.Ordinal) Then Return False
            For Each Letter As Char In Label
                If Not Char.IsLetterOrDigit(Letter) AndAlso Letter <> "-"c Then Return False
            Next
        Next
        Dim Zone As String = Labels(Labels.Length - 1)
        If Zone.Length < 2 Then Return False
        For Each Letter As Char In Zone
            If Not Char.IsLetter(Letter) Then Return False
        Next
        Return True
    End Function

    ''' <summary>Does the card mean this name, or might this name have been meant all along.</summary>
    Private Shared Function Covered(ByVal GoodFor As String, ByVal Named As String) As Boolean
        For Each Part As String In (GoodFor & "").Split(","c)
            Dim Candidate As String = Part.Trim()
            If Candidate = "" Then Continue For
            If Candidate.Equals(Named, StringComparison.OrdinalIgnoreCase) Then Return True
            'A one-label wildcard stands for exactly one: *.example.org holds mail.example.org, never bare example.org nor mail.x.example.org.
            If Candidate.StartsWith("*.", StringComparison.Ordinal) Then
                Dim Rest As String = Candidate.Substring(1)
                If Named.EndsWith(Rest, StringComparison.OrdinalIgnoreCase) Then
                    ' For "*.example.org", Rest is ".example.org". mail.example.org leaves
                    ' Head "mail", which is accepted. mail.x.example.org leaves "mail.x",
                    ' which is refused.
                    Dim Head As String = Named.Substring(0, Named.Length - Rest.Length)
                    If Head <> "" AndAlso Head.IndexOf("."c) < 0 Then Return True
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Asks what the server sounds like, then says QUIT. A greeting that
    ''' never comes, or a line that breaks, leaves the answer empty.
    ''' </summary>
    Private Shared Function Spoken(ByVal Talking As Stream) As String
        Try
            Dim Buffer(1023) As Byte
            ' A single Read of at most 1024 bytes, so a greeting split across packets is cut
            ' at what came first.
            Dim Count As Integer = Talking.Read(Buffer, 0, Buffer.Length)
            Dim Voice As String = System.Text.Encoding.ASCII.GetString(Buffer, 0, Math.Max(0, Count)).Trim()
            ' QUIT goes after the read. Any failure, even after the greeting arrived, returns
            ' empty.
            Dim Bye() As Byte = System.Text.Encoding.ASCII.GetBytes("QUIT" & vbCrLf)
            Talking.Write(Bye, 0, Bye.Length)
            Talking.Flush()
            Return Voice
        Catch ex As Exception
            Return ""
        End Try
    End Function
End Class
