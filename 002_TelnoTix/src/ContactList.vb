''' <summary>An address book kept as a folder with one vCard file per <see cref="Contact"/>.</summary>
Public Class ContactList

  Private ReadOnly _Folder As String
  Private ReadOnly _Contacts As New List(Of Contact)

  Public Sub New(Folder As String)
    _Folder = Folder
  End Sub

  Public ReadOnly Property Contacts As IEnumerable(Of Contact)
    Get
      Return _Contacts
    End Get
  End Property

  ''' <summary>Reads every .vcf file in the folder, in name order.</summary>
  Public Sub Load()
    _Contacts.Clear()
    If Not IO.Directory.Exists(_Folder) Then Exit Sub
    For Each FilePath In IO.Directory.GetFiles(_Folder, "*.vcf").OrderBy(Function(F) F, StringComparer.OrdinalIgnoreCase)
      _Contacts.AddRange(VCard.ReadFile(FilePath))
    Next
  End Sub

End Class
