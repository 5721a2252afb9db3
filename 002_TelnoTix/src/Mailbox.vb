' Ties a mailbox folder on disk to its MailAccount and a MailIndex database. Messages are stored
' through MailStore and recorded in the index, and every basket move or flag change is also
' appended to a tab-separated journal file. Rebuild can therefore rebuild the index from the .eml
' files alone and then replay the journal over it. Open must run before anything else: it reads
' the account, opens the index, tidies the store and rebuilds when the index holds no messages.
' Most failures are swallowed and reported as Nothing, False, "" or 0, while MailRow and MailMark
' describe one index row and its flag bits.
Imports MimeKit

Public Class Mailbox
    Implements IDisposable

    ''' <summary>
    ''' These are the kind tags in the journal's second column; Replayed acts only on lines whose
    ''' kind equals one of them exactly.
    ''' </summary>
    Private Const FlagKind As String = "flag"
    Private Const BasketKind As String = "basket"

    Private _Root As String = ""

    Private _Account As MailAccount
    Private _Index As MailIndex

    Public ReadOnly Property Root As String
        Get
            Return _Root
        End Get
    End Property

    Public ReadOnly Property Account As MailAccount
        Get
            Return _Account
        End Get
    End Property

    Public ReadOnly Property Index As MailIndex
        Get
            Return _Index
        End Get
    End Property

    ''' <summary>
    ''' Private, so instances come only from Open, which Make also goes through.
    ''' </summary>
    Private Sub New(ByVal FolderPath As String, ByVal Known As MailAccount, ByVal Book As MailIndex)
        _Root = FolderPath
        _Account = Known
        _Index = Book
    End Sub

    ''' <summary>
    ''' Returns Nothing when the account can't be read or any step throws. The index is opened
    ''' before Tidy runs, and a rebuild happens only when Empty reports zero messages.
    ''' </summary>
    Public Shared Function Open(ByVal FolderPath As String) As Mailbox
        Try
            Dim Known As MailAccount = MailAccount.Read(FolderPath)
            If Known Is Nothing Then Return Nothing
            Dim Book As New MailIndex(Known.IndexPath, True)
            Dim Box As New Mailbox(FolderPath, Known, Book)

            MailStore.Tidy(FolderPath)

            If Box.Empty() Then Box.Rebuild()
            Return Box
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fills a blank Id and Machine before saving, and returns Nothing for a Nothing account or a
    ''' failed Save. CreateDirectory leaves existing folders as they are, so running this on a
    ''' folder that already exists doesn't fail.
    ''' </summary>
    Public Shared Function Make(ByVal FolderPath As String, ByVal Known As MailAccount) As Mailbox
        Try
            If Known Is Nothing Then Return Nothing
            System.IO.Directory.CreateDirectory(FolderPath)

            If Known.Id = "" Then Known.Id = MailAccount.Fresh()
            If Known.Machine = "" Then Known.Machine = Environment.MachineName
            If Known.Save() = False Then Return Nothing
            For Each Folder As String In {"Messages", "Sent", "Drafts", "Outbox"}
                System.IO.Directory.CreateDirectory(System.IO.Path.Combine(FolderPath, Folder))
            Next

            Return Mailbox.Open(FolderPath)
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Sums the per-basket counts; for example, counts of 0 and 0 give 0, which returns True. An
    ''' exception returns False, so Open then skips the rebuild.
    ''' </summary>
    Public Function Empty() As Boolean
        Try
            Return Me.Index.Counts().Values.Sum() = 0
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Records a summary with no stored file: the path is "" and the present argument is False.
    ''' Print and Received are filled first so that the index row and the journal line share the
    ''' same key.
    ''' </summary>
    Public Function Noted(ByVal Summary As MailSummary) As String
        If Summary Is Nothing Then Return ""
        If Summary.Print = "" Then Summary.Print = MailStore.Printed(Summary)
        If Summary.Received = Nothing Then Summary.Received = DateTime.Now
        Me.Index.Remember(Summary, "", False, "", "")
        Wrote(Summary.Print, BasketKind, CInt(Summary.Basket).ToString())
        Return Summary.Print
    End Function

    ''' <summary>
    ''' The summary is remembered once before the write so that a failed write can store its Trouble
    ''' text on the row found by Print. On success it is remembered again with path, hash and thread
    ''' key, and Trouble is cleared.
    ''' </summary>
    Public Function Keep(ByVal Summary As MailSummary, ByVal Fill As Func(Of System.IO.Stream, Long)) As StoreResult
        If Summary Is Nothing Then Return New StoreResult With {.Trouble = "No message."}
        If Summary.Print = "" Then Summary.Print = MailStore.Printed(Summary)
        If Summary.Received = Nothing Then Summary.Received = DateTime.Now
        Me.Index.Remember(Summary, "", False, "", "")

        Dim Result As StoreResult = MailStore.Written(Me.Root, Summary, Summary.Print, Summary.Basket, Fill)
        If Not Result.Ok Then
            Me.Index.Run("UPDATE Messages SET Trouble = @1 WHERE Print = @0", Summary.Print, Result.Trouble)
            Return Result
        End If

        ' The store result overrides MessageId only when the result's value is non-empty, and
        ' fills BodyText only when the summary had none.
        If Result.MessageId <> "" Then Summary.MessageId = Result.MessageId
        If String.IsNullOrEmpty(Summary.BodyText) Then Summary.BodyText = Result.TextBody
        Me.Index.Remember(Summary, Result.RelativePath, True, Result.Sha, Result.ThreadKey)
        Me.Index.Run("UPDATE Messages SET Trouble = '' WHERE Print = @0", Summary.Print)

        If Result.HasAttachment Then Me.Index.Mark(Summary.Print, MailMark.HasAttachment, True)
        Wrote(Summary.Print, BasketKind, CInt(Summary.Basket).ToString())
        Return Result
    End Function

    ''' <summary>
    ''' Returns the full path of the stored file, or "" when the row is missing, has no path or its
    ''' file is gone. A missing file also calls Index.Lost for that Print.
    ''' </summary>
    Public Function Whereabouts(ByVal Print As String) As String
        Try
            Dim Row As MailRow = Me.Index.Row(Print)
            If Row Is Nothing OrElse Row.Path = "" Then Return ""

            Dim FullPath As String = System.IO.Path.Combine(Me.Root, Row.Path)
            If System.IO.File.Exists(FullPath) = False Then
                Me.Index.Lost(Print)
                Return ""
            End If
            Return FullPath
        Catch ex As Exception
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Appends a journal line in the form "bit=1" or "bit=0"; for example, Mark(p,
    ''' MailMark.Flagged, True) writes p, flag and "2=1" separated by tabs.
    ''' </summary>
    Public Sub Mark(ByVal Print As String, ByVal Bit As Integer, ByVal [On] As Boolean)
        Me.Index.Mark(Print, Bit, [On])
        Wrote(Print, FlagKind, Bit.ToString() & "=" & If([On], "1", "0"))
    End Sub

    Public Sub Move(ByVal Print As String, ByVal Into As MailBasket)
        Me.Index.Move(Print, Into)
        Wrote(Print, BasketKind, CInt(Into).ToString())
    End Sub

    ''' <summary>
    ''' Removes only the index row: no journal line is written and no file is touched here. Returns
    ''' False for a blank Print or an exception.
    ''' </summary>
    Public Function Forget(ByVal Print As String) As Boolean
        Try
            If String.IsNullOrWhiteSpace(Print) Then Return False
            Me.Index.Drop(Print)
            Return True
        Catch ex As Exception
        End Try
        Return False
    End Function

    Public ReadOnly Property JournalPath As String
        Get
            ' The journal sits in the mailbox root beside the basket folders.
            Return System.IO.Path.Combine(Me.Root, "Zenratro Mailbox.flags")
        End Get
    End Property

    ''' <summary>
    ''' Writes one line per change with UTF-8 encoding. Errors are ignored, so a failed journal
    ''' write doesn't undo the index change that came before it.
    ''' </summary>
    Private Sub Wrote(ByVal Print As String, ByVal Kind As String, ByVal Value As String)
        Try
            If Print = "" Then Return
            System.IO.File.AppendAllText(Me.JournalPath, Print & vbTab & Kind & vbTab & Value & vbCrLf, System.Text.Encoding.UTF8)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Clears the Messages, People and Words tables, then adopts every .eml file under each basket
    ''' folder, subfolders included. It then replays the journal so that later moves and flags
    ''' reapply over the baskets taken from the folders. If an exception stops the work partway, the
    ''' count reached so far is returned.
    ''' </summary>
    Public Function Rebuild() As Integer
        Dim Added As Integer = 0
        Try
            Me.Index.Run("DELETE FROM Messages")
            Me.Index.Run("DELETE FROM People")
            Me.Index.Run("DELETE FROM Words")

            ' Deleted is scanned even though Make creates no folder for it; any missing folder is
            ' skipped.
            For Each Basket As MailBasket In {MailBasket.Inbox, MailBasket.Sent, MailBasket.Drafts, MailBasket.Outbox, MailBasket.Deleted}
                Dim Dir As String = System.IO.Path.Combine(Me.Root, MailStore.Folder(Basket))
                If System.IO.Directory.Exists(Dir) = False Then Continue For
                For Each FullPath As String In System.IO.Directory.EnumerateFiles(Dir, "*.eml", System.IO.SearchOption.AllDirectories)
                    If Me.Adopted(FullPath, Basket) Then Added += 1
                Next
            Next

            Me.Replayed()
        Catch ex As Exception
        End Try
        Return Added
    End Function

    ''' <summary>
    ''' Builds a summary from the message headers and the file's details, with Received taken from
    ''' the file's last write time. A missing From leaves the sender fields unset, and a load or
    ''' index failure returns False.
    ''' </summary>
    Public Function Adopted(ByVal FullPath As String, ByVal Basket As MailBasket) As Boolean
        Try
            Dim Mime As MimeMessage
            Using Reader As New System.IO.FileStream(FullPath, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)
                Mime = MimeMessage.Load(Reader)
            End Using
            If Mime Is Nothing Then Return False

            Dim File As New System.IO.FileInfo(FullPath)
            Dim From As MailboxAddress = Mime.From.Mailboxes.FirstOrDefault()
            Dim Summary As New MailSummary With {
                .MessageId = (Mime.MessageId & "").Trim().Trim("<"c, ">"c),
                .Subject = Mime.Subject & "",
                .ToLine = Mime.To.ToString(),
                .CcLine = Mime.Cc.ToString(),
                .Date = Mime.Date.LocalDateTime,
                .Received = File.LastWriteTime,
                .Bytes = File.Length,
                .Basket = Basket
            }
            If From IsNot Nothing Then
                Summary.FromAddress = From.Address
                Summary.FromName = If(String.IsNullOrEmpty(From.Name), From.Address, From.Name)
            End If

            ' Kept in its own Try so that a failure reading the body leaves BodyText unset but
            ' still adopts the message.
            Try
                Summary.BodyText = Mime.TextBody
            Catch ex As Exception
            End Try
            Summary.Print = MailStore.Printed(Summary)

            ' With root C:\Box and file C:\Box\Sent\a.eml, this gives Sent\a.eml. That relies on
            ' FullPath beginning with Root, which holds because Rebuild enumerates files under
            ' Root.
            Dim Rel As String = FullPath.Substring(Me.Root.Length).TrimStart(System.IO.Path.DirectorySeparatorChar)
            ' The thread key for an adopted file is its Message-Id, stripped of angle brackets and
            ' lowercased.
            Dim Upper As String = (Mime.MessageId & "").Trim().Trim("<"c, ">"c).ToLowerInvariant()
            Me.Index.Remember(Summary, Rel, True, MailStore.Hashed(FullPath), Upper)
            If Mime.Attachments IsNot Nothing AndAlso Mime.Attachments.Any() Then
                Me.Index.Mark(Summary.Print, MailMark.HasAttachment, True)
            End If
            Return True
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Applies lines in file order, so the last basket line for a Print decides its basket. Lines
    ''' are skipped when they don't have exactly three tab-separated parts, have a blank Print, hold
    ''' an unparsable number or carry an unknown kind.
    ''' </summary>
    Private Sub Replayed()
        Try
            If System.IO.File.Exists(Me.JournalPath) = False Then Return
            For Each Raw As String In System.IO.File.ReadAllLines(Me.JournalPath, System.Text.Encoding.UTF8)
                Dim Parts As String() = Raw.Split(ControlChars.Tab)
                If Parts.Length <> 3 Then Continue For

                Dim Print As String = Parts(0)
                If Print = "" Then Continue For
                If Parts(1) = BasketKind Then
                    Dim Into As Integer
                    If Integer.TryParse(Parts(2), Into) Then Me.Index.Move(Print, CType(Into, MailBasket))
                ElseIf Parts(1) = FlagKind Then
                    Dim Item As String() = Parts(2).Split("="c)
                    Dim Bit As Integer
                    If Item.Length = 2 AndAlso Integer.TryParse(Item(0), Bit) Then
                        Me.Index.Mark(Print, Bit, Item(1) = "1")
                    End If
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Errors from disposing the index are ignored.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Me.Index.Dispose()
        Catch ex As Exception
        End Try
        GC.SuppressFinalize(Me)
    End Sub
End Class

''' <summary>
''' One index row; Flags holds MailMark bits combined together.
''' </summary>
Public Class MailRow
    Public Property Id As Long
    Public Property Print As String = ""
    Public Property ServerUid As String = ""
    Public Property Basket As MailBasket = MailBasket.Inbox
    Public Property Path As String = ""
    Public Property Present As Boolean = False
    Public Property FromName As String = ""
    Public Property FromAddress As String = ""
    Public Property ToLine As String = ""
    Public Property CcLine As String = ""
    Public Property Subject As String = ""
    Public Property Sent As DateTime
    Public Property Received As DateTime
    Public Property Bytes As Long
    Public Property Flags As Integer
    Public Property SpamScore As Double
    Public Property SpamReason As String = ""
    Public Property ServerState As Integer

    ''' <summary>
    ''' For example, Flags 5 (Read plus Answered) gives True, and Flags 2 gives False.
    ''' </summary>
    Public ReadOnly Property Read As Boolean
        Get
            Return (Me.Flags And MailMark.Read) <> 0
        End Get
    End Property
End Class

''' <summary>
''' Each value is a distinct power of two, so marks combine with Or; Read Or Flagged is 3.
''' </summary>
Public NotInheritable Class MailMark
    Public Const Read As Integer = 1
    Public Const Flagged As Integer = 2
    Public Const Answered As Integer = 4
    Public Const Forwarded As Integer = 8
    Public Const HasAttachment As Integer = 16
    Public Const RemoteAllowed As Integer = 32
    Public Const Draft As Integer = 64

    Private Sub New()
    End Sub
End Class
