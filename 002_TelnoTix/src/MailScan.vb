''' <summary>
''' Writes down how a mail collection went: how much was waiting, how much was
''' stored, how many came from senders not known yet, and why anything was
''' turned away.
''' </summary>
Public Class ScanReport
    ''' <summary>
    ''' Stored plus Refused is less than Found when the check is stopped partway.
    ''' </summary>
    Public Property Found As Integer = 0
    Public Property Stored As Integer = 0
    Public Property Refused As Integer = 0
    Public Property Strangers As Integer = 0
    Public Property Trouble As String = ""
    Public ReadOnly Property Ok As Boolean
        Get
            ' Only Trouble decides Ok, so a cancelled check still counts as Ok.
            Return Trouble = ""
        End Get
    End Property
End Class

''' <summary>
''' A mail collection: asking the port what is waiting, sorting each sender,
''' and having the mailbox keep every message the port reads home.
''' </summary>
Public Class MailScan

    Private ReadOnly Box As Mailbox
    Private ReadOnly Port As IMailPort
    Private ReadOnly Filter As SpamFilter

    Public Sub New(ByVal NewBox As Mailbox, ByVal NewPort As IMailPort, ByVal NewFilter As SpamFilter)
        Box = NewBox
        Port = NewPort
        Filter = NewFilter
    End Sub

    ''' <summary>
    ''' The collection walk. The Port is first asked only for its summaries, so
    ''' we know what is waiting (and how many) before a single message is
    ''' read. Each summary is sorted and noted; then the messages are
    ''' collected one at a time, each kept by the mailbox as it comes in.
    ''' </summary>
    Public Function Check(Optional ByVal Saying As Action(Of String) = Nothing, Optional ByVal Stopping As Threading.CancellationToken = Nothing) As ScanReport
        Dim Report As New ScanReport()
        If Box Is Nothing OrElse Port Is Nothing Then
            Report.Trouble = "This mailbox has no way to reach its server."
            Return Report
        End If
        If Not Port.IsConfigured Then
            Report.Trouble = "This mailbox has not been told where its mail lives."
            Return Report
        End If

        Try
            MailStore.Tidy(Box.Root)

            Told(Saying, "Looking for new mail...")
            Dim Waiting As List(Of MailSummary) = Port.Summaries(Box.Index.KnownUids())
            Report.Found = Waiting.Count
            If Waiting.Count = 0 Then
                Told(Saying, "No new mail.")
                Return Report
            End If

            ' Every summary is classified and noted before any message is collected. So
            ' Strangers counts all waiting senders, even if collecting is stopped later.
            For Each Summary As MailSummary In Waiting
                If Stopping.IsCancellationRequested Then Exit For
                ' Received is the local time of this check, not any date from the server.
                Summary.Received = Date.Now
                Filter.Classify(Summary)
                If Summary.Basket = MailBasket.Unknown Then Report.Strangers += 1
                Box.Noted(Summary)
            Next

            Dim Read As Integer = 0
            For Each Summary As MailSummary In Waiting
                If Stopping.IsCancellationRequested Then Exit For
                Read += 1
                Told(Saying, ("Collecting " & Read.ToString()) + " of " & Waiting.Count.ToString() & "...")
                Dim Uid As String = Summary.Uid
                Dim Result As StoreResult = Box.Keep(Summary, Function(Into) Port.Collect(Uid, Into))
                ' A failed keep is counted and the walk goes on to the next message.
                If Result.Ok Then
                    Report.Stored += 1
                Else
                    Report.Refused += 1
                End If
            Next
            Told(Saying, Summed(Report))
            Return Report
        Catch ex As Exception
            ' Counts made before the failure stay in the report, but Summed then reports only
            ' the trouble.
            Report.Trouble = ex.Message
            Told(Saying, "Could not check mail: " & ex.Message)
            Return Report
        End Try
    End Function

    ''' <summary>
    ''' A sentence for a checking trip, whatever it did: nothing, trouble,
    ''' good, or some of it good.
    ''' </summary>
    Public Shared Function Summed(ByVal Report As ScanReport) As String
        If Report Is Nothing Then Return ""
        If Not Report.Ok Then Return "Could not check mail: " & Report.Trouble
        If Report.Found = 0 Then Return "No new mail."
        ' Stored 3, Strangers 1, Refused 1 gives "3 new messages collected, 1 from senders you
        ' do not know yet. 1 could not be collected and is still on the server."
        Dim Sentence As String = Report.Stored.ToString() & If(Report.Stored = 1, " new message", " new messages") & " collected"
        If Report.Strangers > 0 Then Sentence += ", " & Report.Strangers.ToString() & " from senders you do not know yet"
        If Report.Refused > 0 Then Sentence += ". " & Report.Refused.ToString() & If(Report.Refused = 1, " could not be collected and is still on the server", " could not be collected and are still on the server")
        Return Sentence & "."
    End Function

    ''' <summary>
    ''' The filter a mailbox judges with, built from the account and the
    ''' contact list found near it. A contact list that cannot be found or
    ''' read is simply left out.
    ''' </summary>
    Public Shared Function Filtering(ByVal Known As MailAccount) As SpamFilter
        Dim Book As ContactList = Nothing
        Try
            ' Without an account, or with no contact path, Book stays Nothing and the filter
            ' is built anyway.
            If Known IsNot Nothing Then
                Dim Path As String = MailJudgement.ContactsNear(Known.Root)
                If Path <> "" Then
                    Book = New ContactList(Path)
                    Book.Load()
                End If
            End If
        Catch ex As Exception
            ' A list that failed partway is left out whole, not judged by half.
            Book = Nothing
        End Try
        Return New MailJudgement(Known, Book).Filter
    End Function

    Private Shared Sub Told(ByVal Saying As Action(Of String), ByVal What As String)
        'A listener that fails is ignored rather than stop the mail that still has to come in.
        Try
            If Saying IsNot Nothing Then Saying(What)
        Catch ex As Exception
        End Try
    End Sub
End Class
