''' <summary>
''' Where a message is filed. The numbers are stored in the index and the journal, so they never change.
''' </summary>
Public Enum MailBasket
    Unknown = 0
    Inbox = 1
    Sent = 2
    Drafts = 3
    Outbox = 4
    Deleted = 5
    Spam = 6
End Enum
