''' <summary>
''' An INI file read and written by section and key, on top of <see cref="Settings"/>: a missing
''' key reads as "", and Save answers False rather than throwing.
''' </summary>
Public Class IniFile
    Inherits Settings

    Public Sub New(ByVal FilePath As String)
        MyBase.New(FilePath)
    End Sub

    ''' <summary>The key's value, or "" when it is missing.</summary>
    Default Public Property Item(ByVal Section As String, ByVal Key As String) As String
        Get
            Return If(GetValue(Section, Key, ""), "")
        End Get
        Set(value As String)
            SetValue(Section, Key, If(value, ""))
        End Set
    End Property

    ''' <summary>True for "True", "Yes" or "1", False for "False", "No" or "0", otherwise Fallback.</summary>
    Public Function BoolValue(ByVal Section As String, ByVal Key As String, ByVal Fallback As Boolean) As Boolean
        Select Case Me(Section, Key).Trim().ToLowerInvariant()
            Case "true", "yes", "1" : Return True
            Case "false", "no", "0" : Return False
            Case Else : Return Fallback
        End Select
    End Function

    ''' <summary>The key's value, or Fallback when it is missing or blank.</summary>
    Public Function ValueOr(ByVal Section As String, ByVal Key As String, ByVal Fallback As String) As String
        Dim Value As String = Me(Section, Key)
        Return If(String.IsNullOrWhiteSpace(Value), Fallback, Value)
    End Function

    ''' <summary>Writes the file; False when that fails.</summary>
    Public Shadows Function Save(ByVal Force As Boolean) As Boolean
        Try
            MyBase.Save(Force)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
