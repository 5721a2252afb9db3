Imports MimeKit

''' <summary>Helpers for parsing RFC 5322 address-line strings (“To”, “Cc”, etc.).</summary>
Public NotInheritable Class MailAddresses
    ''' <summary>
    ''' Only shared helpers; the class is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub
    ''' <summary>Mailboxes from an address-line string.</summary>
    Public Shared Function Listed(Line As String) As List(Of String)
        Dim Out As New List(Of String)
        ' A blank or Nothing line gives an empty list without calling the parser.
        If String.IsNullOrWhiteSpace(Line) Then Return Out
        Try
            ' Mailboxes also yields members of named groups. If the line fails to parse, the
            ' exception is swallowed and the list comes back empty.
            For Each Mailbox As MailboxAddress In InternetAddressList.Parse(Line).Mailboxes
                If Not String.IsNullOrWhiteSpace(Mailbox.Address) Then
                    ' Addresses are trimmed and lowercased so they compare case-insensitively.
                    ' Duplicates are kept.
                    Out.Add(Mailbox.Address.Trim().ToLowerInvariant())
                End If
            Next
        Catch ex As Exception
        End Try
        Return Out
    End Function
    ''' <summary>Mailboxes with display names, as name/address pairs.</summary>
    Public Shared Function Named(Line As String) As List(Of KeyValuePair(Of String, String))
        Dim Out As New List(Of KeyValuePair(Of String, String))
        If String.IsNullOrWhiteSpace(Line) Then Return Out
        Try
            For Each Mailbox As MailboxAddress In InternetAddressList.Parse(Line).Mailboxes
                If Not String.IsNullOrWhiteSpace(Mailbox.Address) Then
                    ' Key is the display name, or the raw address when there is none. Value is the
                    ' trimmed address, which keeps its case, unlike Listed.
                    Out.Add(New KeyValuePair(Of String, String)(
                        If(String.IsNullOrWhiteSpace(Mailbox.Name), Mailbox.Address, Mailbox.Name), Mailbox.Address.Trim()))
                End If
            Next
        Catch ex As Exception
        End Try
        Return Out
    End Function
    ''' <summary>First address of an address-line string, or an empty string if none.</summary>
    Public Shared Function First(Line As String) As String
        ' The result is trimmed and lowercased because it comes from Listed.
        Dim Every As List(Of String) = Listed(Line)
        If Every.Count > 0 Then Return Every(0)
        Return ""
    End Function
    ''' <summary>The single mailbox held by an address-line string, or Nothing.</summary>
    Public Shared Function Only(Line As String) As MailboxAddress
        If String.IsNullOrWhiteSpace(Line) Then Return Nothing
        Try
            ' When the line holds several mailboxes, only the first is returned.
            Return InternetAddressList.Parse(Line).Mailboxes.FirstOrDefault()
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>Renders an address-line string from name/address pairs.</summary>
    Public Shared Function Written(Whom As IEnumerable(Of KeyValuePair(Of String, String))) As String
        Try
            Dim List As New InternetAddressList()
            ' Nothing is treated as an empty sequence, which renders as an empty line.
            For Each Pair As KeyValuePair(Of String, String) In If(Whom, System.Linq.Enumerable.Empty(Of KeyValuePair(Of String, String))())
                If Not String.IsNullOrWhiteSpace(Pair.Value) Then
                    ' Pairs are read in the same order Named produces them: Key is the name, Value
                    ' is the address. A Nothing name becomes "", and pairs with a blank address
                    ' are skipped, as is a pair whose address MimeKit refuses, so the rest are kept.
                    Try
                        List.Add(CType(New MailboxAddress(If(Pair.Key, ""), Pair.Value.Trim()), InternetAddress))
                    Catch ex As ParseException
                    End Try
                End If
            Next
            Return List.ToString()
        Catch ex As Exception
        End Try
        Return ""
    End Function
End Class
