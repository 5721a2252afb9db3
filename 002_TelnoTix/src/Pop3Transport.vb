''' <summary>
''' The <see cref="IMailPort"/> of a POP3 mailbox, through <see cref="Pop3Service"/>.
''' </summary>
Public Class Pop3Transport
    Implements IMailPort

    ''' <summary>
    ''' Every member passes its work straight to this service, which decides configuration, fetching
    ''' and collecting.
    ''' </summary>
    Private ReadOnly Service As Pop3Service

    Public Sub New(ByVal Service As Pop3Service)
        Me.Service = Service
    End Sub

    Public ReadOnly Property IsConfigured As Boolean Implements IMailPort.IsConfigured
        Get
            Return Service.IsConfigured
        End Get
    End Property

    Public Function Summaries(ByVal Known As ICollection(Of String)) As List(Of MailSummary) Implements IMailPort.Summaries
        ' The known UIDs go through unchanged.
        Return Service.FetchSummaries(Known)
    End Function

    Public Function Collect(ByVal Uid As String, ByVal Into As System.IO.Stream) As Long Implements IMailPort.Collect
        Return Service.Collect(Uid, Into)
    End Function

End Class
