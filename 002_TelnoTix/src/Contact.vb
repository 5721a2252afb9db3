''' <summary>One person or organisation in an address book, as a vCard holds it.</summary>
Public Class Contact

  ''' <summary>The vCard version the card was read from, e.g. "4.0".</summary>
  Public Property ReadFrom As String = ""
  Public Property Uid As String = ""
  ''' <summary>The vCard KIND: individual, group, org or location.</summary>
  Public Property Kind As String = ""
  Public Property FormattedName As String = ""
  Public Property Family As String = ""
  Public Property Given As String = ""
  Public Property Additional As String = ""
  Public Property Prefix As String = ""
  Public Property Suffix As String = ""
  Public Property Nickname As String = ""
  Public Property Organisation As String = ""
  Public Property Department As String = ""
  Public Property Title As String = ""
  Public Property Role As String = ""
  Public Property Birthday As String = ""
  Public Property Anniversary As String = ""
  Public Property Gender As String = ""
  Public Property Note As String = ""
  ''' <summary>The photo's type word, e.g. "JPEG".</summary>
  Public Property PhotoType As String = ""
  ''' <summary>The photo's address when it is linked rather than embedded.</summary>
  Public Property Photo As String = ""
  ''' <summary>The embedded photo, or Nothing.</summary>
  Public Property PhotoBytes As Byte()
  ''' <summary>When the card was last changed, or Nothing when it doesn't say.</summary>
  Public Property Revision As Date?

  Public ReadOnly Property Phones As New List(Of ContactField)
  Public ReadOnly Property Emails As New List(Of ContactField)
  Public ReadOnly Property Urls As New List(Of ContactField)
  Public ReadOnly Property Addresses As New List(Of ContactAddress)
  Public ReadOnly Property Categories As New List(Of String)
  ''' <summary>The properties the reader doesn't know, kept so that they survive a round trip.</summary>
  Public ReadOnly Property Extras As New List(Of ContactExtra)

  ''' <summary>The name to show: the formatted name, or else the name parts, the nickname, the organisation or the first e-mail.</summary>
  Public ReadOnly Property DisplayName As String
    Get
      If FormattedName.Trim() <> "" Then Return FormattedName.Trim()
      Dim Parts As String = String.Join(" ", {Prefix, Given, Additional, Family, Suffix}.Select(Function(P) P.Trim()).Where(Function(P) P <> ""))
      If Parts <> "" Then Return Parts
      If Nickname.Trim() <> "" Then Return Nickname.Trim()
      If Organisation.Trim() <> "" Then Return Organisation.Trim()
      Return If(Emails.Count > 0, Emails(0).Value, "")
    End Get
  End Property

  ''' <summary>Adds a category unless the card already has it.</summary>
  Public Sub AddCategory(Name As String)
    Dim Trimmed As String = If(Name, "").Trim()
    If Trimmed <> "" AndAlso Not Categories.Contains(Trimmed, StringComparer.OrdinalIgnoreCase) Then Categories.Add(Trimmed)
  End Sub

End Class
