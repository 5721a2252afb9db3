''' <summary>
''' Everything MailStore knows after it has put a Message in the mailbox:
''' where it came down, whether it was already there, and what was read out
''' of it on the way, so that mail is not read a second time just to find
''' out what was just written to disk.
''' </summary>
Public Class StoreResult
    ''' <summary>Whether the Message found a home.</summary>
    Public Property Ok As Boolean = False
    ''' <summary>Where the Message was kept, relative to the mailbox folder.</summary>
    Public Property RelativePath As String = ""
    ''' <summary>
    ''' These default to 0, "" and False, never Nothing, so callers can compare with "" and 0
    ''' directly.
    ''' </summary>
    Public Property Bytes As Long = 0
    Public Property Sha As String = ""
    Public Property MessageId As String = ""
    Public Property ThreadKey As String = ""
    Public Property HasAttachment As Boolean = False
    Public Property TextBody As String = ""
    Public Property Trouble As String = ""
    ''' <summary>True when the Message was already let in, and nothing was created at all.</summary>
    Public Property Already As Boolean = False
End Class
