''' <summary>
''' Carries what is known about one mail message: its identifiers, addresses, subject, dates, size,
''' basket, spam scoring and, once loaded, its body text. MailStore uses these values to fingerprint
''' the message, name its file and check the downloaded copy.
''' </summary>
Public Class MailSummary
    Public Property Print As String = ""
    Public Property Uid As String = ""
    Public Property ServerIndex As Integer
    Public Property MessageId As String = ""
    Public Property FromAddress As String = ""
    Public Property FromName As String = ""
    Public Property ToLine As String = ""
    Public Property CcLine As String = ""
    Public Property BccLine As String = ""
    Public Property Subject As String = ""
    ''' <summary>
    ''' Used in the fingerprint only when there is no Message-ID or UID; file naming uses Received
    ''' instead.
    ''' </summary>
    Public Property [Date] As Date
    Public Property Received As Date
    Public Property Bytes As Long
    Public Property Basket As MailBasket = MailBasket.Unknown
    Public Property SpamScore As Double = 0
    Public Property ScoreReason As String = ""
    ''' <summary>
    ''' Nothing means the body has not been loaded; an empty string still counts as loaded for
    ''' HasBody.
    ''' </summary>
    Public Property BodyText As String = Nothing
    Public ReadOnly Property HasBody As Boolean
        Get
            Return BodyText IsNot Nothing
        End Get
    End Property
    Public ReadOnly Property Deletable As Boolean
        Get
            ' Only messages with a UID count as deletable.
            Return Uid <> ""
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return $"{FromAddress} - {Subject}"
    End Function
End Class
