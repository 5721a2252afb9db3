''' <summary>A VCARD field with kinds or types, preferred or not.</summary>
Public Class ContactField

  ''' <summary>The kinds or types of this field, in lower case, e.g. "home" or "work".</summary>
  Public Property Kinds As New List(Of String)
  ''' <summary>The text of this field.</summary>
  Public Property Value As String = ""
  ''' <summary>Whether this field is marked as preferred.</summary>
  Public Property Preferred As Boolean = False

  ''' <summary>An empty field.</summary>
  Public Sub New()
  End Sub
  ''' <summary>A field with a value and kinds.</summary>
  ''' <param name="NewValue">The text of this field.</param>
  ''' <param name="NewKinds">The kinds or types of this field; "pref" marks it as preferred.</param>
  Public Sub New(NewValue As String, ParamArray NewKinds As String())
    ' A null value becomes an empty string.
    Value = If(NewValue, "")
    For Each Kind In NewKinds
      AddKind(Kind)
    Next
  End Sub

  ''' <summary>Adds a kind or type to this field, or marks it as preferred.</summary>
  ''' <param name="Word">The kind or type to add.</param>
  Public Sub AddKind(Word As String)
    If String.IsNullOrWhiteSpace(Word) Then Exit Sub
    ' Kinds are trimmed and lower-cased, so "Home" and " home " count as one kind, and repeats are
    ' dropped.
    Dim Kind = Word.Trim.ToLowerInvariant
    ' "pref" sets Preferred and is never stored among Kinds.
    If Kind = "pref" Then
      Preferred = True
      Exit Sub
    End If
    If Not Kinds.Contains(Kind) Then Kinds.Add(Kind)
  End Sub

  ''' <summary>The kinds of this field to show to a reader, separated by commas.</summary>
  Public Overridable ReadOnly Property Label As String
    Get
      ' "voice", "internet" and "x400" are left out of the label but kept in Kinds.
      Return String.Join(", ", Kinds.Where(Function(K) K <> "voice" AndAlso K <> "internet" AndAlso K <> "x400"))
    End Get
  End Property

  Public Overrides Function ToString() As String
    Return Value
  End Function

End Class
