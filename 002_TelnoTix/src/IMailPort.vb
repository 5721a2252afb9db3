''' <summary>
''' A way to reach a mailbox's server: what is waiting there, and each message read home.
''' </summary>
Public Interface IMailPort

    ''' <summary>Whether the port has been told where the mail lives.</summary>
    ReadOnly Property IsConfigured As Boolean

    ''' <summary>A summary of every waiting message whose UID is not in Known.</summary>
    Function Summaries(ByVal Known As ICollection(Of String)) As List(Of MailSummary)

    ''' <summary>Copies the message into the stream; the bytes written, or -1 when the message is gone.</summary>
    Function Collect(ByVal Uid As String, ByVal Into As System.IO.Stream) As Long

End Interface
