Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Keeps small secrets on disk for the current Windows user only. Each secret is encrypted
''' with DPAPI (tied to the Windows account) and extra-salted with the name it is filed under.
''' A secret may be read back with Recall(), or deleted with Forget() (or by removing its file).
''' A process running under another account sees only that account's own secrets.
''' The secrets are stored in %LOCALAPPDATA%\Zenratro\Credentials, one file per purpose,
''' named like "Registrar.cred".
''' </summary>
Public NotInheritable Class Credentials

    Private Sub New()
    End Sub

    ' Stores a secret under a purpose name such as "Registrar", encrypted for later
    ' retrieval with Recall(Purpose). An empty secret removes the stored one.
    Public Shared Function Keep(Purpose As String, Secret As String) As Boolean
        Try
            ' Cleaning can merge names, so Reg istrar and Registrar share one file. The salt keeps
            ' the cleaned name's letter case, so Recall must use the same case.
            Dim Called As String = Cleaned(Purpose)
            If Called = "" Then Return False
            ' An empty secret is never written, so an empty Recall result always means nothing
            ' recoverable.
            If String.IsNullOrEmpty(Secret) Then Return Forget(Purpose)
            Directory.CreateDirectory(Folder)
            ' Unprotect succeeds only for the same Windows account and the same salt bytes.
            Dim Encrypted() As Byte = ProtectedData.Protect(Encoding.UTF8.GetBytes(Secret), Salt(Called), DataProtectionScope.CurrentUser)
            Dim FilePath As String = Path.Combine(Folder, Called & Suffix)
            ' The secret is written to a .part file and then moved over the target. An existing
            ' .cred is therefore replaced whole or left as it was.
            Dim Temp As String = FilePath & ".part"
            File.WriteAllBytes(Temp, Encrypted)
            If File.Exists(FilePath) Then File.Replace(Temp, FilePath, Nothing) Else File.Move(Temp, FilePath)
            Return True
        Catch SomeEx As Exception
            Return False
        End Try
    End Function

    ' Returns the secret kept under the purpose, or an empty string if there is nothing recoverable.
    Public Shared Function Recall(Purpose As String) As String
        Try
            Dim Called As String = Cleaned(Purpose)
            If Called = "" Then Return ""
            Dim FilePath As String = Path.Combine(Folder, Called & Suffix)
            If Not File.Exists(FilePath) Then Return ""
            ' Another account's file or a different salt makes Unprotect throw. The caller then
            ' gets an empty string, the same as for a missing file.
            Dim Plain() As Byte = ProtectedData.Unprotect(File.ReadAllBytes(FilePath), Salt(Called), DataProtectionScope.CurrentUser)
            Recall = Encoding.UTF8.GetString(Plain)
        Catch SomeEx As Exception
            Recall = ""
        End Try
    End Function

    ' Removes the secret for the purpose; returns True when it is gone (or never existed).
    Public Shared Function Forget(Purpose As String) As Boolean
        Try
            Dim Called As String = Cleaned(Purpose)
            If Called = "" Then Return False
            Dim FilePath As String = Path.Combine(Folder, Called & Suffix)
            If File.Exists(FilePath) Then
                ' File.Delete fails on a read-only file, so the attribute is cleared first.
                File.SetAttributes(FilePath, FileAttributes.Normal)
                File.Delete(FilePath)
            End If
            Return True
        Catch SomeEx As Exception
            Return False
        End Try
    End Function

    ' Returns True when the secret for the purpose is kept.
    Public Shared Function Holds(Purpose As String) As Boolean
        Try
            Dim Called As String = Cleaned(Purpose)
            If Called = "" Then Return False
            ' This only checks that the file exists and does not decrypt it, so Recall may still
            ' return an empty string.
            Return File.Exists(Path.Combine(Folder, Called & Suffix))
        Catch SomeEx As Exception
            Return False
        End Try
    End Function

    ''' <summary>Returns the credential folder for the current user</summary>
    Public Shared ReadOnly Property Folder As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Zenratro", "Credentials")
        End Get
    End Property

    Private Const Suffix As String = ".cred"

    Private Shared Function Salt(Called As String) As Byte()
        Return Encoding.UTF8.GetBytes("Zenratro.Credentials:" & Called)
    End Function

    Private Shared Function Cleaned(Purpose As String) As String
        Dim Sb As New StringBuilder()
        For Each C As Char In If(Purpose, "")
            ' Only letters, digits, underscore, dash and dot are kept, so path separators cannot
            ' place the file outside Folder.
            If Char.IsLetterOrDigit(C) OrElse C = "_"c OrElse C = "-"c OrElse C = "."c Then Sb.Append(C)
        Next
        ' Dots are trimmed from both ends, which rules out names such as .. and turns ..\Registrar
        ' into Registrar.
        Return Sb.ToString().Trim("."c)
    End Function

End Class
