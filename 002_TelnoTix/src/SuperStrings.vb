Public Module SuperStrings

    ''' <summary>
    ''' Removes one surrounding pair of Quote from Text, if it has both; otherwise returns Text as it is.
    ''' </summary>
    Public Function Dequote(Text As String, Quote As String) As String
        If Text IsNot Nothing AndAlso Text.Length >= 2 * Quote.Length AndAlso Text.StartsWith(Quote) AndAlso Text.EndsWith(Quote) Then
            Return Text.Substring(Quote.Length, Text.Length - 2 * Quote.Length)
        End If
        Return Text
    End Function

    ''' <summary>
    ''' Returns the lower-case form of Text, or "" for Nothing.
    ''' </summary>
    Public Function LCase(Text As String) As String
        Return If(Text, "").ToLowerInvariant()
    End Function

End Module
