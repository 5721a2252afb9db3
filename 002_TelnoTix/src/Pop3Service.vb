Imports System.IO
Imports System.Text
Imports MailKit
Imports MailKit.Net.Pop3
Imports MailKit.Security
Imports MimeKit
Imports MimeKit.Utils

''' <summary>
''' <para>Access to a POP3 mail server: reads message headers, streams
''' single messages and deletes messages.</para>
'''
''' <para>A POP3 server names its messages by number, and those numbers
''' change after any delete. So <see cref="DeleteMessages"/> and
''' <see cref="Collect"/> take the server's UIDL names and look up each
''' message's current number themselves, inside a connection they own.</para>
''' </summary>
Public Class Pop3Service

    Public Property Host As String = ""
    Public Property Port As Integer = 995
    Public Property UseSsl As Boolean = True
    Public Property Username As String = ""
    Public Property Password As String = ""

    Public ReadOnly Property IsConfigured As Boolean
        Get
            ' A password is not required here; an empty one is sent to the server as it is.
            Return Host.Length > 0 AndAlso Username.Length > 0
        End Get
    End Property

    ''' <summary>
    ''' <c>True</c> when the server supports UIDL and so can name its
    ''' messages; <c>False</c> when it cannot.
    ''' </summary>
    Public Function HasUids() As Boolean
        ' Capabilities are read only after a full connect and login, so this check costs a
        ' whole session.
        Using Client = Connected()
            Dim Answer = Client.Capabilities.HasFlag(Pop3Capabilities.UIDL)
            Client.Disconnect(True)
            Return Answer
        End Using
    End Function

    ''' <summary>
    ''' The caller owns the returned client and must disconnect and dispose it. A failed connect
    ''' or login disposes it here.
    ''' </summary>
    Private Function Connected() As Pop3Client
        Dim Client As New Pop3Client()
        Try
            ' With UseSsl off, TLS is used only if the server offers STARTTLS; otherwise the
            ' session runs unencrypted.
            Client.Connect(Host, Port,
                           If(UseSsl, SecureSocketOptions.SslOnConnect,
                                      SecureSocketOptions.StartTlsWhenAvailable))
            Client.Authenticate(Username, Password)
        Catch
            Client.Dispose()
            Throw
        End Try
        Return Client
    End Function

    ''' <summary>
    ''' One summary for each message in the mailbox whose UID is not in
    ''' <paramref name="Known"/>. The server numbers on the summaries are
    ''' only valid for the session in which they were read.
    ''' </summary>
    Public Function FetchSummaries(Optional Known As ICollection(Of String) = Nothing) As List(Of MailSummary)
        Dim Summaries As New List(Of MailSummary)

        Using Client = Connected()
            Dim Uids As IList(Of String) = Nothing
            ' Without UIDL, Uids stays Nothing, every summary gets an empty Uid, and none is
            ' skipped by Known.
            If Client.Capabilities.HasFlag(Pop3Capabilities.UIDL) Then
                Uids = Client.GetMessageUids()
            End If

            For Index = 0 To Client.Count - 1
                ' A UID list shorter than Count leaves the rest with an empty Uid, and an
                ' empty Uid is never checked against Known.
                Dim Uid = If(Uids IsNot Nothing AndAlso Index < Uids.Count, Uids(Index), "")
                If Uid <> "" AndAlso Known IsNot Nothing AndAlso Known.Contains(Uid) Then
                    Continue For
                End If

                ' Headers only - the body stays on the server here.
                Dim Headers = Client.GetMessageHeaders(Index)

                ' ServerIndex is valid only within this session. The Message-ID loses spaces
                ' and angle brackets, so "<abc@host>" becomes "abc@host".
                Dim Summary As New MailSummary() With {
                    .ServerIndex = Index,
                    .Uid = Uid,
                    .MessageId = NullSafe(Headers(HeaderId.MessageId)).Trim().Trim("<"c, ">"c),
                    .Subject = NullSafe(Headers(HeaderId.Subject)),
                    .ToLine = NullSafe(Headers(HeaderId.[To])),
                    .CcLine = NullSafe(Headers(HeaderId.Cc))
                }

                ' When no single address comes back, FromAddress and FromName keep their
                ' defaults. An empty display name falls back to the address.
                Dim From = MailAddresses.Only(NullSafe(Headers(HeaderId.From)))
                If From IsNot Nothing Then
                    Summary.FromAddress = From.Address
                    Summary.FromName = If(String.IsNullOrEmpty(From.Name), From.Address, From.Name)
                End If

                Dim Sent As DateTimeOffset
                ' An unparseable or missing Date header leaves Date at its default.
                If DateUtils.TryParse(NullSafe(Headers(HeaderId.Date)), Sent) Then
                    Summary.[Date] = Sent.LocalDateTime
                End If

                ' A failed size lookup keeps the message in the list with Bytes = 0.
                Try
                    Summary.Bytes = Client.GetMessageSize(Index)
                Catch Ex As Exception
                    Summary.Bytes = 0
                End Try

                Summaries.Add(Summary)
            Next

            ' Disconnect(True) sends QUIT before the socket closes.
            Client.Disconnect(True)
        End Using

        Return Summaries
    End Function

    ''' <summary>
    ''' Streams the message named <paramref name="Uid"/> into
    ''' <paramref name="Into"/>. Its current server number is looked up
    ''' from the UID first. Returns the number of bytes copied, or
    ''' <c>-1</c> if the server no longer knows the UID.
    ''' </summary>
    Public Function Collect(Uid As String, Into As Stream) As Long
        ' An empty UID or a missing target gives the same -1 as an unknown UID.
        If String.IsNullOrWhiteSpace(Uid) OrElse Into Is Nothing Then Return -1

        Using Client = Connected()
            ' Whereabouts also returns -1 when the server has no UIDL.
            Dim Index = Whereabouts(Client, Uid)
            If Index < 0 Then
                Client.Disconnect(True)
                Return -1
            End If

            Dim Copied As Long = 0

            ' Straight to the target, chunk by chunk, without an
            ' intermediate in-memory copy.
            Using Source = Client.GetStream(Index, False)
                ' 81920 bytes stays below the 85000-byte limit of the .NET large object heap.
                Dim Buffer = New Byte(81919) {}
                Dim Count = Source.Read(Buffer, 0, Buffer.Length)
                While Count > 0
                    Into.Write(Buffer, 0, Count)
                    ' If a read or write throws partway, Into keeps the bytes already written.
                    Copied += Count
                    Count = Source.Read(Buffer, 0, Buffer.Length)
                End While
            End Using

            Client.Disconnect(True)
            Return Copied
        End Using
    End Function

    ''' <summary>
    ''' One message's body as text for a preview: the plain text part, else
    ''' the HTML part stripped of its tags.
    ''' </summary>
    ''' <param name="ServerIndex">The message's number on the server.</param>
    ''' <param name="Uid">The message's UID, when known. A summary's number holds only for the
    ''' session that read it, so the UID finds the message's current number.</param>
    Public Function FetchBody(ServerIndex As Integer, Optional Uid As String = "") As String
        Using Client = Connected()
            If Uid <> "" Then ServerIndex = Whereabouts(Client, Uid)
            ' This downloads the whole message, attachments included, although only text is
            ' returned.
            Dim Message = Client.GetMessage(ServerIndex)
            ' The message is already fully in memory, so the session can end before its parts
            ' are read.
            Client.Disconnect(True)
            If Not String.IsNullOrEmpty(Message.TextBody) Then Return Message.TextBody
            If Not String.IsNullOrEmpty(Message.HtmlBody) Then Return StripHtml(Message.HtmlBody)
            Return "(This message has no readable text part.)"
        End Using
    End Function

    ''' <summary>
    ''' Deletes from the server exactly those of its current messages whose
    ''' UID is among <paramref name="Uids"/>. The messages are marked with
    ''' DELE and the deletion is committed when the session ends with QUIT.
    ''' Servers without UIDL are refused.
    ''' </summary>
    Public Function DeleteMessages(Uids As IEnumerable(Of String)) As DeleteReport
        Dim Report As New DeleteReport()
        ' Duplicates collapse into one, and Nothing counts as no UIDs.
        Dim Uid As New HashSet(Of String)(If(Uids, Enumerable.Empty(Of String)()))
        ' Messages without a UID have an empty name, so "" must never match one of them.
        Uid.Remove("")
        If Uid.Count = 0 Then
            ' Nothing requested - no contact with the server.
            Report.Committed = True
            Return Report
        End If

        Try
            Using Client = Connected()
                ' Without UIDL the messages only have numbers, which are
                ' not safe enough to delete by.
                If Not Client.Capabilities.HasFlag(Pop3Capabilities.UIDL) Then
                    Client.Disconnect(True)
                    Report.Trouble =
                        "This server does not support UIDL, so its messages cannot " &
                        "be named safely enough to delete."
                    Return Report
                End If

                ' The numbers come from this session's own listing, so they are valid for DELE
                ' here.
                Dim Current = Client.GetMessageUids()

                For Index = 0 To Current.Count - 1
                    If Uid.Contains(Current(Index)) Then
                        ' POP3 does not renumber messages within a session, so later indexes
                        ' stay valid after each DELE.
                        Client.DeleteMessage(Index)
                        ' Requested UIDs that the server no longer lists never appear in
                        ' Asked.
                        Report.Asked.Add(Current(Index))
                    End If
                Next

                ' Per POP3, marked messages are removed only on QUIT. A session that ends
                ' without it keeps them all.
                Client.Disconnect(True)
                Report.Committed = True
            End Using
        Catch Ex As Exception
            ' The failure may come during QUIT, so Asked can list UIDs whose deletion was not
            ' committed.
            Report.Committed = False
            Report.Trouble = Ex.Message
        End Try

        Return Report
    End Function

    ' Looks up the current server number of a UID within a live session;
    ' -1 if the server does not know it or has no UIDL.
    Private Shared Function Whereabouts(Client As Pop3Client, Uid As String) As Integer
        If Not Client.Capabilities.HasFlag(Pop3Capabilities.UIDL) Then Return -1
        Dim Uids = Client.GetMessageUids()
        For Index = 0 To Uids.Count - 1
            ' UIDs are compared exactly, including case.
            If String.Equals(Uids(Index), Uid, StringComparison.Ordinal) Then Return Index
        Next
        Return -1
    End Function

    Private Shared Function NullSafe(Value As String) As String
        Return If(Value, "")
    End Function

    ' Very rough tag removal and entity decoding, enough for a preview to
    ' read as text instead of HTML code.
    Private Shared Function StripHtml(Html As String) As String
        Dim Out As New StringBuilder()
        Dim Inside = False
        For Each C In Html
            If C = "<"c Then
                Inside = True
            ElseIf C = ">"c Then
                Inside = False
            ElseIf Not Inside Then
                Out.Append(C)
            End If
        Next
        ' Entities are decoded only after the tags are gone, so an escaped "&lt;b&gt;" stays
        ' in the text as "<b>".
        Return System.Net.WebUtility.HtmlDecode(Out.ToString()).Trim()
    End Function

End Class
