' Stores downloaded mail messages as ".eml" files under a root folder and reports what was stored.
' Printed turns a summary into a SHA-256 fingerprint, and Named builds a relative path from the
' basket, the arrival time, the sender, the subject and the first eight characters of that
' fingerprint. Written streams the message through a caller-supplied Fill into a ".part" file. It
' then checks the file's length, hash, MIME parse, identity and size against the summary, and
' moves it to the final name. Described, Telling and Threaded fill the StoreResult with the
' message id, attachment flag, thread key and body text, and Tidy removes leftover ".part" files.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports MimeKit

Public NotInheritable Class MailStore
    Public Const Suffix As String = ".eml"
    ''' <summary>
    ''' Appended to the full final name while writing, so an unfinished file never carries the final
    ''' name; Tidy searches for "*.part".
    ''' </summary>
    Public Const PartSuffix As String = ".part"

    ''' <summary>
    ''' Leading fingerprint characters kept in the file-name tag, so the tag is "[" plus 8 hex
    ''' characters plus "]", 10 characters in all.
    ''' </summary>
    Private Const PrintInName As Integer = 8
    Private Const LongestPath As Integer = 240
    Private Const LongestBase As Integer = 110
    ''' <summary>
    ''' Sender and subject are cut to these lengths before Safe cleans them, so the cleaned text can
    ''' come out shorter.
    ''' </summary>
    Private Const LongestFrom As Integer = 40
    Private Const LongestSubject As Integer = 60

    ''' <summary>
    ''' Only shared members exist, so the class cannot be instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Prefers the Message-ID (trimmed and lower-cased so case variants match), then the UID, then
    ''' a composite of date, sender, subject and size. The "mid:", "uid:" and "raw:" prefixes keep a
    ''' UID from hashing the same as an equal Message-ID text. The result is 64 lowercase hex
    ''' characters, or "" for Nothing.
    ''' </summary>
    Public Shared Function Printed(Summary As MailSummary) As String
        If Summary Is Nothing Then Return ""
        Dim Basis As String
        If Summary.MessageId <> "" Then
            Basis = "mid:" & Summary.MessageId.Trim().ToLowerInvariant()
        ElseIf Summary.Uid <> "" Then
            Basis = "uid:" & Summary.Uid
        Else
            Basis = "raw:" & Summary.Date.ToString("O") & "|" & Summary.FromAddress.ToLowerInvariant() & "|" & Summary.Subject & "|" & Summary.Bytes.ToString()
        End If
        Using Sha As SHA256 = SHA256.Create()
            Dim Raw() As Byte = Sha.ComputeHash(Encoding.UTF8.GetBytes(Basis))
            ' BitConverter gives "AB-CD-..." pairs; removing the dashes and lower-casing leaves
            ' plain lowercase hex.
            Return BitConverter.ToString(Raw).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    ' A relative path inside the mail root, without trying to touch the disk.
    Public Shared Function Named(Root As String, Summary As MailSummary, Print As String, Basket As MailBasket) As String
        ' An unset Received time falls back to the current time, so the name then depends on when
        ' this is called.
        Dim Came As Date = If(Summary.Received = Date.MinValue, Date.Now, Summary.Received)
        Dim Box As String = Folder(Basket)
        ' Drafts and Outbox stay flat; every other basket gets a year folder and then a two-digit
        ' month folder.
        Dim MonthFolder As String = If(Basket = MailBasket.Drafts OrElse Basket = MailBasket.Outbox,
            "", System.IO.Path.Combine(Came.ToString("yyyy"), Came.ToString("MM")))
        ' The time is written as "HHmm" with no colon, which Windows file names forbid.
        Dim Stamp As String = Came.ToString("yyyy-MM-dd HHmm")
        Dim Tag As String = "[" & Left_(Print, PrintInName) & "]"
        ' Prefers the display name and falls back to the address.
        Dim Who As String = Safe(Left_(If(Summary.FromName <> "", Summary.FromName, Summary.FromAddress), LongestFrom))
        Dim What As String = Safe(Left_(If(Summary.Subject, ""), LongestSubject))

        ' Tries shorter names until Root plus the name fits in 240 characters: first dropping the
        ' subject, then the sender too. A name over 110 characters is cut before its tag, so the
        ' tag always stays.
        For Each Attempt As String In New String() {Join_(Stamp, Who, What, Tag), Join_(Stamp, Who, "", Tag), Join_(Stamp, "", "", Tag)}
            ' The tag is removed, the rest is cut to LongestBase - Tag.Length - 1 (110 - 10 - 1 =
            ' 99), and " " plus the tag is added back. Join_ leaves a trailing space before the
            ' tag, and Left_ trims it, so exactly one space separates them.
            Dim Base As String = System.IO.Path.Combine(Box, MonthFolder, Left_(Attempt.Substring(0, Attempt.Length - Tag.Length), LongestBase - Tag.Length - 1) & " " & Tag & Suffix)
            Dim FullPath As String
            Try
                ' A combine that throws skips to the next, shorter attempt.
                FullPath = System.IO.Path.Combine(Root, Base)
            Catch ex As Exception
                Continue For
            End Try
            If FullPath.Length <= LongestPath Then Return Base
        Next
        ' Reached only when no attempt fits. It drops the month folder and is not checked against
        ' LongestPath.
        Return System.IO.Path.Combine(Box, Stamp & " " & Tag & Suffix)
    End Function

    ''' <summary>
    ''' Maps a basket to its top-level folder; any basket not listed, Unknown included, goes to
    ''' "Messages".
    ''' </summary>
    Public Shared Function Folder(Basket As MailBasket) As String
        Select Case Basket
            Case MailBasket.Sent : Return "Sent"
            Case MailBasket.Drafts : Return "Drafts"
            Case MailBasket.Outbox : Return "Outbox"
            Case MailBasket.Deleted : Return "Deleted"
            Case MailBasket.Spam : Return "Spam"
            Case Else : Return "Messages"
        End Select
    End Function

    ''' <summary>
    ''' Fill must write the message into the stream and return the byte count. A negative count
    ''' means the server no longer has the message, and 0 means nothing arrived. Ok with Already set
    ''' means the file existed before.
    ''' </summary>
    Public Shared Function Written(Root As String, Summary As MailSummary, Print As String, Basket As MailBasket, Fill As Func(Of Stream, Long)) As StoreResult
        Dim Answer As New StoreResult()
        If String.IsNullOrWhiteSpace(Root) OrElse Summary Is Nothing OrElse Fill Is Nothing Then
            Answer.Trouble = "Nothing to write, or nowhere to write it."
            Return Answer
        End If
        ' The existing-file check below only matches when Named produces the same name as on the
        ' earlier run.
        Dim Base As String = Named(Root, Summary, Print, Basket)
        Dim Full As String = System.IO.Path.Combine(Root, Base)
        Dim Part As String = Full & PartSuffix
        Try
            System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(Full))
            ' An existing file is reported as already stored, with its size, hash and parsed
            ' details, and Fill is never called.
            If System.IO.File.Exists(Full) Then
                Answer.Ok = True
                Answer.Already = True
                Answer.RelativePath = Base
                Answer.Bytes = New System.IO.FileInfo(Full).Length
                Answer.Sha = Hashed(Full)
                Described(Full, Answer)
                Return Answer
            End If

            Dim Count As Long
            ' FileMode.Create overwrites a stale ".part" of the same name; FileShare.None keeps
            ' other readers out while writing.
            Using Dest As New FileStream(Part, FileMode.Create, FileAccess.Write, FileShare.None)
                Count = Fill(Dest)
                If Count < 0 Then
                    ' The handle is released first, because the delete in Scrapped would fail
                    ' while the stream still holds the file.
                    Dest.Close()
                    Scrapped(Part)
                    Answer.Trouble = "The server no longer has this message."
                    Return Answer
                End If
                Dest.Flush()
                ' Flush(True) pushes the data to disk before the rename below makes the file look
                ' complete.
                Dest.Flush(True)
            End Using

            If Count = 0 Then
                Scrapped(Part)
                Answer.Trouble = "Nothing arrived."
                Return Answer
            End If

            Dim Info As New System.IO.FileInfo(Part)
            If Info.Length <> Count Then
                Scrapped(Part)
                Answer.Trouble = $"Wrote {Count} bytes but the file holds {Info.Length}."
                Return Answer
            End If

            Answer.Sha = Hashed(Part)
            Answer.Bytes = Info.Length
            ' Hashed returns "" when the file cannot be read.
            If Answer.Sha = "" Then
                Scrapped(Part)
                Answer.Trouble = "The file could not be read back."
                Return Answer
            End If

            ' Besides checking identity, this fills MessageId, HasAttachment, ThreadKey and
            ' TextBody on Answer.
            Dim Disagreement As String = Checked(Part, Summary, Answer)
            If Disagreement <> "" Then
                Scrapped(Part)
                Answer.Trouble = Disagreement
                Return Answer
            End If

            If Summary.Bytes > 0 Then
                ' The tolerance is 10% of the server's size, with a floor of 4096 bytes. For
                ' example, a server size of 100000 allows 10000, so 112000 arriving (12000 off) is
                ' rejected; a server size of 2000 still allows 4096.
                Dim Allowance As Long = Math.Max(4096L, CLng(Summary.Bytes * 0.1))
                If Math.Abs(Answer.Bytes - Summary.Bytes) > Allowance Then
                    Scrapped(Part)
                    Answer.Trouble = $"The server said {Summary.Bytes} bytes; {Answer.Bytes} arrived."
                    Return Answer
                End If
            End If

            Try
                ' A failed move is taken as another writer having stored the same name first, so
                ' that file is reported instead.
                System.IO.File.Move(Part, Full)
            Catch ex As IOException
                Scrapped(Part)
                Answer.Ok = True
                Answer.Already = True
                Answer.RelativePath = Base
                Answer.Bytes = New System.IO.FileInfo(Full).Length
                Answer.Sha = Hashed(Full)
                Described(Full, Answer)
                Return Answer
            End Try

            Answer.Ok = True
            Answer.RelativePath = Base
            Return Answer
        Catch ex As Exception
            ' Any other failure removes the partial file and reports the exception text, with Ok
            ' left False.
            Scrapped(Part)
            Answer.Trouble = ex.Message
            Return Answer
        End Try
    End Function

    ''' <summary>
    ''' Returns "" when the file is accepted, otherwise a reason. When both sides have a Message-ID,
    ''' only that decides. Otherwise the first From address is compared, and a check passes whenever
    ''' either side's value is empty.
    ''' </summary>
    Private Shared Function Checked(Part As String, Summary As MailSummary, Answer As StoreResult) As String
        Try
            Dim Message As MimeMessage
            Using Dest As New FileStream(Part, FileMode.Open, FileAccess.Read, FileShare.Read)
                Message = MimeMessage.Load(Dest)
            End Using
            If Message Is Nothing Then Return "It does not read as a message."
            If Message.Body Is Nothing Then Return "It has no body."

            Telling(Message, Answer)

            If Summary.MessageId <> "" AndAlso Answer.MessageId <> "" Then
                If Not String.Equals(Summary.MessageId, Answer.MessageId, StringComparison.OrdinalIgnoreCase) Then
                    Return $"This is a different message: expected <{Summary.MessageId}>, got <{Answer.MessageId}>."
                End If
                Return ""
            End If

            Dim Box As MailboxAddress = Message.From.Mailboxes.FirstOrDefault()
            Dim Got As String = If(Box Is Nothing, "", Box.Address)
            If Summary.FromAddress <> "" AndAlso Got <> "" Then
                If Not String.Equals(Summary.FromAddress, Got, StringComparison.OrdinalIgnoreCase) Then
                    Return $"This is a different message: expected it from {Summary.FromAddress}, got {Got}."
                End If
            End If
            Return ""
        Catch ex As Exception
            Return "It does not read as a message: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Best effort: a file that fails to open or parse leaves Answer's message fields unset.
    ''' </summary>
    Private Shared Sub Described(FullPath As String, Answer As StoreResult)
        Try
            Dim Message As MimeMessage
            Using Source As New FileStream(FullPath, FileMode.Open, FileAccess.Read, FileShare.Read)
                Message = MimeMessage.Load(Source)
            End Using
            If Message IsNot Nothing Then Telling(Message, Answer)
        Catch ex As Exception
        End Try
    End Sub

    Private Shared Sub Telling(Message As MimeMessage, Answer As StoreResult)
        ' Surrounding angle brackets are removed from the id before it is compared with the
        ' summary's.
        Answer.MessageId = If(Message.MessageId, "").Trim().Trim("<"c, ">"c)
        Answer.HasAttachment = (Message.Attachments IsNot Nothing AndAlso Message.Attachments.Any())
        Answer.ThreadKey = Threaded(Message)
        Try
            Answer.TextBody = If(Message.TextBody, "")
            ' When there is no plain-text part, the HTML body is reduced to text instead.
            If Answer.TextBody = "" AndAlso Not String.IsNullOrEmpty(Message.HtmlBody) Then Answer.TextBody = Stripped(Message.HtmlBody)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Builds a lower-cased thread key: the first References entry, else In-Reply-To, else the
    ''' message's own id. A reply that lists the first message's id first in References therefore
    ''' gets that message's key.
    ''' </summary>
    Private Shared Function Threaded(Message As MimeMessage) As String
        Try
            If Message.References IsNot Nothing AndAlso Message.References.Count > 0 Then
                Return Message.References(0).Trim().ToLowerInvariant()
            End If
            If Not String.IsNullOrWhiteSpace(Message.InReplyTo) Then
                Return Message.InReplyTo.Trim().Trim("<"c, ">"c).ToLowerInvariant()
            End If
            Return If(Message.MessageId, "").Trim().Trim("<"c, ">"c).ToLowerInvariant()
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Everything from a "&lt;" to the next "&gt;" is dropped, attribute values included; script
    ''' and style contents remain as text.
    ''' </summary>
    Private Shared Function Stripped(Html As String) As String
        Dim X As New StringBuilder()
        Dim Inside As Boolean = False
        For Each Ch As Char In Html
            If Ch = "<"c Then
                Inside = True
            ElseIf Ch = ">"c Then
                Inside = False
                ' Each closing bracket becomes a space so text from neighbouring tags does not run
                ' together: "<b>Hi</b>&amp;" gives "Hi &".
                X.Append(" "c)
            ElseIf Not Inside Then
                X.Append(Ch)
            End If
        Next
        ' Entities are decoded only after tags are removed, so an encoded "&lt;" becomes a literal
        ' "<" and is not taken as a tag.
        Return System.Net.WebUtility.HtmlDecode(X.ToString()).Trim()
    End Function

    ''' <summary>
    ''' Returns 64 lowercase hex characters, or "" on any failure; callers treat "" as unreadable.
    ''' </summary>
    Public Shared Function Hashed(FullPath As String) As String
        Try
            Using Source As New FileStream(FullPath, FileMode.Open, FileAccess.Read, FileShare.Read)
                Using Sha As SHA256 = SHA256.Create()
                    Return BitConverter.ToString(Sha.ComputeHash(Source)).Replace("-", "").ToLowerInvariant()
                End Using
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Deletes every ".part" file under Root, subfolders included. The count leaves out files that
    ''' could not be deleted, and a missing root gives 0.
    ''' </summary>
    Public Shared Function Tidy(Root As String) As Integer
        Dim Count As Integer = 0
        Try
            If Not System.IO.Directory.Exists(Root) Then Return 0
            For Each Part As String In System.IO.Directory.EnumerateFiles(Root, "*.part", System.IO.SearchOption.AllDirectories)
                Try
                    System.IO.File.Delete(Part)
                    Count += 1
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try
        Return Count
    End Function

    ''' <summary>
    ''' Failures are ignored, so cleanup never hides the original trouble message.
    ''' </summary>
    Private Shared Sub Scrapped(Part As String)
        Try
            If System.IO.File.Exists(Part) Then System.IO.File.Delete(Part)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Produces "Stamp Who -- What [tag]", leaving out an empty part together with its separator.
    ''' </summary>
    Private Shared Function Join_(Stamp As String, Who As String, What As String, Tag As String) As String
        Dim X As New StringBuilder(Stamp)
        If Who <> "" Then X.Append(" ").Append(Who)
        If What <> "" Then X.Append(" -- ").Append(What)
        X.Append(" ").Append(Tag)
        Return X.ToString()
    End Function

    ''' <summary>
    ''' Nothing becomes "". The text is trimmed, cut to Most characters, and trimmed again so a cut
    ''' never ends on a space.
    ''' </summary>
    Private Shared Function Left_(Value As String, Most As Integer) As String
        Dim Clean As String = If(Value, "").Trim()
        If Clean.Length <= Most Then Return Clean
        Return Clean.Substring(0, Most).Trim()
    End Function

    ''' <summary>
    ''' Invalid file-name characters and control characters become spaces, runs of spaces collapse,
    ''' and trailing dots go. On Windows, "Re: a/b..." becomes "Re a b".
    ''' </summary>
    Private Shared Function Safe(Value As String) As String
        Dim Banned() As Char = System.IO.Path.GetInvalidFileNameChars()
        Dim X As New StringBuilder()
        For Each Ch As Char In If(Value, "")
            If Array.IndexOf(Banned, Ch) >= 0 Then
                X.Append(" "c)
            ElseIf Ch < " "c Then
                X.Append(" "c)
            Else
                X.Append(Ch)
            End If
        Next
        Dim R As String = X.ToString()
        Do While R.Contains("  ")
            R = R.Replace("  ", " ")
        Loop
        Return R.Trim().TrimEnd("."c).Trim()
    End Function
End Class
