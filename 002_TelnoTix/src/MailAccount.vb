Imports System.IO

''' <summary>One mailbox the user owns: who it is, how it is fetched and
''' sent from, and where its files are kept.
''' <list type="bullet">
'''   <item><description><c>Zenratro Mailbox.ini</c> -- the <i>marker</i>: the
'''   file that makes a folder a mailbox, holding its identity and server
'''   settings.</description></item>
'''   <item><description><c>Zenratro Mailbox.flags</c> -- the mailbox's
'''   journal.</description></item>
'''   <item><description><c>Zenratro Allowlist.ini</c>, <c>Zenratro Spam.ini</c>
'''   -- the mailbox's own allowlist and spam list.</description></item>
'''   <item><description>The index and the log are kept in the user's local
'''   application data, named after the mailbox's <see cref="Id"/>.</description></item>
''' </list>
''' <para>The password is not written to the folder; it is held by
'''   <see cref="Credentials"/>.</para></summary>
Public Class MailAccount

    ''' <summary>The marker file written into the folder of every mailbox.</summary>
    Public Const MarkerName As String = "Zenratro Mailbox.ini"

    ''' <summary>The journal file of a mailbox folder.</summary>
    Public Const JournalName As String = "Zenratro Mailbox.flags"

    ''' <summary>The <see cref="Transport"/> names.</summary>
    Public Const PopTransport As String = "POP"
    Public Const GmailTransport As String = "Gmail"

    Private Const MailboxSection As String = "Mailbox"
    Private Const ServerSection As String = "Server"
    Private Const CollectionSection As String = "Collection"

    ''' <summary>The folder the mailbox sits in; empty when none was given.</summary>
    Public ReadOnly Property Root As String = ""

    ''' <summary>The mailbox's fixed identity, used to name its password, index
    ''' and log.</summary>
    Public Property Id As String = ""

    ''' <summary>How the mailbox is fetched:
    ''' <see cref="MailAccount.PopTransport"/> or
    ''' <see cref="MailAccount.GmailTransport"/>.</summary>
    Public Property Transport As String = MailAccount.PopTransport

    ''' <summary>The address of the mailbox.</summary>
    Public Property Address As String = ""

    ''' <summary>The user's own name, shown on outgoing mail.</summary>
    Public Property DisplayName As String = ""

    ''' <summary>The computer this mailbox belongs to, or <b>Empty</b> for
    ''' any computer (see <see cref="Ours"/>).</summary>
    Public Property Machine As String = ""

    ''' <summary>The POP server.</summary>
    Public Property Host As String = ""

    ''' <summary>The port of the POP server; 995 by default.</summary>
    Public Property Port As Integer = 995

    ''' <summary>Whether the POP server is reached over SSL; on by default.</summary>
    Public Property Ssl As Boolean = True

    ''' <summary>The login name at the POP server.</summary>
    Public Property Username As String = ""

    ''' <summary>The SMTP server.</summary>
    Public Property SmtpHost As String = ""

    ''' <summary>The port of the SMTP server; 587 by default.</summary>
    Public Property SmtpPort As Integer = 587

    ''' <summary>The security of the SMTP connection: <c>StartTls</c>, <c>Ssl</c>
    ''' or <c>None</c>.</summary>
    Public Property SmtpSecurity As String = "StartTls"

    ''' <summary>Whether fetched messages are left on the server.</summary>
    Public Property LeaveOnServer As Boolean = True

    ''' <summary>The number of days of grace; 14 by default.</summary>
    Public Property GraceDays As Integer = 14

    ''' <summary>The number of messages handled in one sweep; 50 by default.</summary>
    Public Property SweepBatch As Integer = 50

    Public Sub New(ByVal FolderPath As String)
        ' Nothing becomes Empty, so Root is never Nothing and Save's empty test covers both.
        Me.Root = If(FolderPath, "")
    End Sub

    '' ────────── The folder: marker and identity ──────────

    ''' <summary>The path of the marker file for a mailbox folder.</summary>
    ''' <returns><b>Empty</b> when the path is not valid.</returns>
    Public Shared Function MarkerIn(ByVal FolderPath As String) As String
        Try
            ' Path.Combine throws on a Nothing path, and that case returns Empty.
            Return Path.Combine(FolderPath, MarkerName)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>Whether the folder bears a marker, and is hence a
    ''' mailbox.</summary>
    Public Shared Function Marks(ByVal FolderPath As String) As Boolean
        Try
            ' A blank path would otherwise combine into a relative path checked against the
            ' working directory.
            If String.IsNullOrWhiteSpace(FolderPath) Then Return False
            Return File.Exists(MarkerIn(FolderPath))
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>The transport named by a folder's marker, read without opening
    ''' the account.</summary>
    ''' <returns><see cref="GmailTransport"/> or <see cref="PopTransport"/>,
    '''   or <b>Empty</b> for a folder without a marker or with no known
    '''   transport.</returns>
    Public Shared Function TransportOf(ByVal FolderPath As String) As String
        Try
            Dim MarkerPath As String = MarkerIn(FolderPath)
            If MarkerPath = "" OrElse Not File.Exists(MarkerPath) Then Return ""
            Dim Ini As New IniFile(MarkerPath)
            ' The transport word is matched ignoring case and returned in its canonical spelling;
            ' "gmail" gives GmailTransport.
            Dim Word As String = Ini(MailboxSection, "Transport").Trim()
            If Word.Equals(GmailTransport, StringComparison.OrdinalIgnoreCase) Then Return GmailTransport
            If Word.Equals(PopTransport, StringComparison.OrdinalIgnoreCase) Then Return PopTransport
            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>Reads the mailbox in the folder from its marker.
    ''' <c>Nothing</c> if the folder is not a marked mailbox folder.</summary>
    Public Shared Function Read(ByVal FolderPath As String) As MailAccount
        Try
            Dim MarkerPath As String = MarkerIn(FolderPath)
            If MarkerPath = "" OrElse Not File.Exists(MarkerPath) Then Return Nothing

            Dim Ini As New IniFile(MarkerPath)
            Dim Account As New MailAccount(FolderPath) With {
                .Id = Ini(MailboxSection, "Id"),
                .Transport = Ini(MailboxSection, "Transport"),
                .Address = Ini(MailboxSection, "Address"),
                .DisplayName = Ini(MailboxSection, "DisplayName"),
                .Machine = Ini(MailboxSection, "Machine"),
                .Host = Ini(ServerSection, "Host"),
                .Ssl = Ini.BoolValue(ServerSection, "Ssl", True),
                .Username = Ini(ServerSection, "Username"),
                .SmtpHost = Ini(ServerSection, "SmtpHost"),
                .SmtpSecurity = Ini.ValueOr(ServerSection, "SmtpSecurity", "StartTls"),
                .GraceDays = Numbered(Ini(CollectionSection, "GraceDays"), 14),
                .SweepBatch = Numbered(Ini(CollectionSection, "SweepBatch"), 50)}
            Account.Port = Numbered(Ini(ServerSection, "Port"), 995)
            Account.SmtpPort = Numbered(Ini(ServerSection, "SmtpPort"), 587)
            ' Anything but "False" leaves the messages on the server.
            Account.LeaveOnServer = Not Ini(CollectionSection, "LeaveOnServer").Equals("False", StringComparison.OrdinalIgnoreCase)
            ' A marker without an Id gets a fresh one here, held only in memory until Save writes
            ' it. IndexPath, LogPath and Purpose all follow this Id.
            If Account.Id = "" Then Account.Id = Fresh()
            ' An empty Transport reads as POP.
            If Account.Transport = "" Then Account.Transport = PopTransport
            Return Account
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>Writes this mailbox's marker to its folder, creating an
    ''' identity if there is none. The password is not written.
    ''' <c>False</c> when there is no folder or writing fails.</summary>
    Public Function Save() As Boolean
        Try
            If Me.Root = "" Then Return False
            ' The Id is settled before the marker is written, so the file and this object name the
            ' same password, index and log.
            If Me.Id = "" Then Me.Id = MailAccount.Fresh()
            Directory.CreateDirectory(Me.Root)
            Dim Ini As New IniFile(MarkerIn(Me.Root))
            Ini(MailboxSection, "Id") = Me.Id
            Ini(MailboxSection, "Transport") = Me.Transport
            Ini(MailboxSection, "Address") = Me.Address
            Ini(MailboxSection, "DisplayName") = Me.DisplayName
            Ini(MailboxSection, "Machine") = Me.Machine
            ' Schema is always written as 1; Read does not look at it.
            Ini(MailboxSection, "Schema") = "1"
            Ini(ServerSection, "Host") = Me.Host
            Ini(ServerSection, "Port") = Me.Port.ToString()
            ' Boolean.ToString gives "True" or "False", which Read matches: Ssl through BoolValue,
            ' LeaveOnServer against "False" ignoring case.
            Ini(ServerSection, "Ssl") = Me.Ssl.ToString()
            Ini(ServerSection, "Username") = Me.Username
            Ini(ServerSection, "SmtpHost") = Me.SmtpHost
            Ini(ServerSection, "SmtpPort") = Me.SmtpPort.ToString()
            Ini(ServerSection, "SmtpSecurity") = Me.SmtpSecurity
            Ini(CollectionSection, "LeaveOnServer") = Me.LeaveOnServer.ToString()
            Ini(CollectionSection, "GraceDays") = Me.GraceDays.ToString()
            Ini(CollectionSection, "SweepBatch") = Me.SweepBatch.ToString()
            Return Ini.Save(False)
        Catch ex As Exception
            Return False
        End Try
    End Function

    '' ────────── The mailbox's files ──────────

    ''' <summary>The mailbox's index database, kept in the local application
    ''' data and named after its <see cref="Id"/>.</summary>
    Public ReadOnly Property IndexPath As String
        Get
            Return Path.Combine(MailAccount.Aside(), Me.Id & ".db")
        End Get
    End Property

    ''' <summary>The allowlist and spam list of the mailbox folder.</summary>
    Public ReadOnly Property AllowlistPath As String
        Get
            ' The allowlist and spam list sit in the mailbox folder, unlike the index and log,
            ' which are kept under Aside.
            Return Path.Combine(Root, "Zenratro Allowlist.ini")
        End Get
    End Property
    Public ReadOnly Property SpamPath As String
        Get
            Return Path.Combine(Root, "Zenratro Spam.ini")
        End Get
    End Property

    ''' <summary>The mailbox's log, kept beside its index.</summary>
    Public ReadOnly Property LogPath As String
        Get
            Return Path.Combine(MailAccount.Aside(), Me.Id & ".log")
        End Get
    End Property

    '' ────────── Password ──────────

    ''' <summary>The name the mailbox's password is kept under.</summary>
    Public ReadOnly Property Purpose As String
        Get
            ' Id "0123456789abcdef" gives "Mail_0123456789abcdef". Changing this format or the Id
            ' loses access to any password already kept.
            Return "Mail_" & Me.Id
        End Get
    End Property

    ''' <summary>The password of this mailbox, or <b>Empty</b>: the same as
    ''' <see cref="Credentials.Recall">Credentials.Recall(Purpose)</see>.</summary>
    Public Function Secret() As String
        Return Credentials.Recall(Me.Purpose)
    End Function

    ''' <summary>Keeps <paramref name="Password"/> as the mailbox's password:
    ''' the same as <see cref="Credentials.Keep"/> of <see cref="Purpose"/>.</summary>
    Public Function Remember(ByVal Password As String) As Boolean
        ' The Id is settled first, as Save does, so the password is kept under the name Save
        ' writes.
        If Me.Id = "" Then Me.Id = MailAccount.Fresh()
        Return Credentials.Keep(Me.Purpose, Password)
    End Function

    ''' <summary>Whether the password for this mailbox is held.</summary>
    Public Function SignedIn() As Boolean
        ' An empty Id answers False without asking Credentials, since every mailbox without an Id
        ' would share the name "Mail_".
        Return Me.Id <> "" AndAlso Credentials.Holds(Me.Purpose)
    End Function

    ''' <summary>Forgets the password of this mailbox.</summary>
    Public Function SignOut() As Boolean
        Return Credentials.Forget(Me.Purpose)
    End Function

    '' ────────── Connection ──────────

    ''' <summary>A new, unconnected <see cref="IMailPort">port</see> for a POP3
    ''' mailbox; <b>Nothing</b> for any other transport.</summary>
    Public Function Opened() As IMailPort
        ' The transport is compared ignoring case, so "pop" also opens. Gmail gets Nothing here.
        If Not Me.Transport.Equals(MailAccount.PopTransport, StringComparison.OrdinalIgnoreCase) Then Return Nothing
        Return New Pop3Transport(New Pop3Service With {
            .Host = Me.Host,
            .Port = Me.Port,
            .UseSsl = Me.Ssl,
            .Username = Me.Username,
            .Password = Me.Secret()})
    End Function

    ''' <summary>Whether the mailbox belongs to this computer: <b>True</b>
    ''' when no <see cref="Machine"/> is set.</summary>
    Public Function Ours() As Boolean
        If Me.Machine = "" Then Return True
        ' The machine name is compared ignoring case.
        Return Me.Machine.Equals(Environment.MachineName, StringComparison.OrdinalIgnoreCase)
    End Function

    '' ────────── Helpers ──────────

    ''' <summary>The local folder for every mailbox's index and log; created if
    ''' it does not exist.</summary>
    Private Shared Function Aside() As String
        Dim Site As String = Path.Combine(Environment.GetFolderPath(
            Environment.SpecialFolder.LocalApplicationData),
            "Zenratro", "Desktop Minder", "Mail")
        Try
            ' A failure to create the folder is ignored; the path is still returned, and the
            ' failure shows up later when the index or log is opened.
            Directory.CreateDirectory(Site)
        Catch ex As Exception
        End Try
        Return Site
    End Function

    ''' <summary>A new mailbox identity: 16 hexadecimal digits.</summary>
    Public Shared Function Fresh() As String
        ' Format "N" gives 32 lower-case hex digits without hyphens. The first 16 are kept, 64
        ' bits, e.g. "3f2a9c0e7b1d4a56".
        Return Guid.NewGuid().ToString("N").Substring(0, 16)
    End Function

    Private Shared Function Numbered(ByVal Said As String, ByVal Fallback As Integer) As Integer
        Dim N As Integer
        ' Empty or non-numeric text falls back to the default. Zero and negative numbers are
        ' accepted as written.
        Return If(Integer.TryParse(Said, N), N, Fallback)
    End Function

End Class
