''' <summary>
''' The spam filter a mailbox judges with: the user's marks (<see cref="TaughtRule"/>), look-alike
''' sender domains (<see cref="LookalikeRule"/>), and senders the user knows, who are filed in the inbox.
''' </summary>
Public Class MailJudgement

    Public ReadOnly Property Filter As New SpamFilter()

    ''' <param name="Account">The mailbox, or Nothing.</param>
    ''' <param name="Book">The user's contacts, or Nothing.</param>
    Public Sub New(Account As MailAccount, Book As ContactList)
        Dim Marks As Settings = If(Account Is Nothing, Nothing, New Settings(Account.SpamPath))
        Dim Trusted As Allowlist = If(Account Is Nothing, Nothing, New Allowlist(Account.AllowlistPath))
        Filter.AddRule(New TaughtRule(New SpamMarks(Marks)))
        Filter.AddRule(New LookalikeRule(Book, Trusted, Account, Marks))
        Filter.AddRule(New KnownSenders(Account, Book, Trusted))
    End Sub

    ''' <summary>
    ''' The contacts folder near a mailbox folder: the nearest folder named "Contacts" beside it or
    ''' beside one of the folders above it; "" when there is none.
    ''' </summary>
    Public Shared Function ContactsNear(Root As String) As String
        Try
            Dim Folder As IO.DirectoryInfo = New IO.DirectoryInfo(Root).Parent
            While Folder IsNot Nothing
                Dim Candidate As String = IO.Path.Combine(Folder.FullName, "Contacts")
                If IO.Directory.Exists(Candidate) Then Return Candidate
                Folder = Folder.Parent
            End While
        Catch ex As Exception
        End Try
        Return ""
    End Function

    ''' <summary>Scores a sender the user knows as ham: from the contacts, the allowlist, the user's own address or the Sent mail.</summary>
    Private Class KnownSenders
        Implements ISpamRule

        ''' <summary>The weight of a known sender; enough to outweigh a soft look-alike verdict.</summary>
        Private Const Weight As Double = 3

        Private ReadOnly Addresses As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly Domains As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(Account As MailAccount, Book As ContactList, Trusted As Allowlist)
            If Account IsNot Nothing AndAlso Account.Address <> "" Then Addresses(Account.Address.Trim()) = "is your own address"
            If Book IsNot Nothing Then
                For Each Person In Book.Contacts
                    For Each Email In Person.Emails
                        If Email.Value <> "" AndAlso Not Addresses.ContainsKey(Email.Value) Then Addresses(Email.Value) = "is in your contacts"
                    Next
                Next
            End If
            If Trusted IsNot Nothing Then
                For Each Item In Trusted.Items
                    If Item.Contains("@"c) Then
                        If Not Addresses.ContainsKey(Item) Then Addresses(Item) = "is on your allowlist"
                    Else
                        Domains.Add(DomainFold.HostOf(Item))
                    End If
                Next
            End If
            Try
                If Account IsNot Nothing AndAlso IO.File.Exists(Account.IndexPath) Then
                    Using Written As New MailIndex(Account.IndexPath, False)
                        For Each Row In Written.Rows(MailBasket.Sent, "")
                            For Each Recipient In MailAddresses.Listed(Row.ToLine).Concat(MailAddresses.Listed(Row.CcLine))
                                If Not Addresses.ContainsKey(Recipient) Then Addresses(Recipient) = "is someone you have written to"
                            Next
                        Next
                    End Using
                End If
            Catch ex As Exception
            End Try
        End Sub

        Public ReadOnly Property Name As String Implements ISpamRule.Name
            Get
                Return "Known"
            End Get
        End Property

        Public Function Evaluate(Summary As MailSummary) As SpamRuleResult Implements ISpamRule.Evaluate
            If Summary Is Nothing OrElse String.IsNullOrWhiteSpace(Summary.FromAddress) Then Return SpamRuleResult.Neutral
            Dim Address As String = Summary.FromAddress.Trim()
            Dim Why As String = Nothing
            If Addresses.TryGetValue(Address, Why) Then Return SpamRuleResult.Ham(Weight, Address & " " & Why)
            Dim Host As String = DomainFold.HostOf(Address)
            If Domains.Contains(Host) OrElse Domains.Contains(DomainFold.Registrable(Host)) Then Return SpamRuleResult.Ham(Weight, Host & " is on your allowlist")
            Return SpamRuleResult.Neutral
        End Function
    End Class

End Class
