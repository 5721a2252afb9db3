''' <summary>
''' The senders and domains the user trusts, kept in a mailbox's "Zenratro Allowlist.ini" in the same
''' form as <see cref="SpamMarks"/>: an <c>[Allowlist]</c> section with <c>Addresses</c> and
''' <c>Domains</c>, separated by semicolons.
''' </summary>
Public Class Allowlist

    Private Const SectionName As String = "Allowlist"
    Private ReadOnly Kept As New List(Of String)

    ''' <summary>Reads the allowlist file; a missing file is an empty list.</summary>
    Public Sub New(FilePath As String)
        If String.IsNullOrEmpty(FilePath) OrElse Not IO.File.Exists(FilePath) Then Return
        Using Store As New Settings(FilePath)
            For Each Key In {"Addresses", "Domains"}
                For Each Value In Store.GetValue(SectionName, Key, "").Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
                    If Value.Trim() <> "" Then Kept.Add(Value.Trim())
                Next
            Next
        End Using
    End Sub

    ''' <summary>The trusted addresses and domains.</summary>
    Public ReadOnly Property Items As IEnumerable(Of String)
        Get
            Return Kept
        End Get
    End Property

End Class
