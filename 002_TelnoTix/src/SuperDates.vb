''' <summary>
''' Formats dates and estimates month counts. ToSafeString returns an empty string for the default
''' DateTime and omits the time at midnight. Months(TimeSpan) strips 365-day years, taking one extra
''' day every fourth year, then counts 28-day blocks, rounds up a remainder over 15 days, and
''' subtracts one with a floor of 1. For 400 days: one year leaves 35, one block leaves 7, 13 minus
''' 1 gives 12. Months(start, end) works from calendar fields, borrowing a year when the month
''' difference is negative.
''' </summary>
Public Module SuperDates
    Public Function ToSafeString(ByVal AnyDate As DateTime) As String
        If AnyDate = Nothing Then
            Return String.Empty
        Else
            If AnyDate.TimeOfDay = TimeSpan.Zero Then
                Return AnyDate.ToString("MMMM d, yyyy")
            Else
                Return AnyDate.ToString("MMMM d, yyyy HH:mm:ss")
            End If
        End If
    End Function

    Public Function Months(ByVal Item As TimeSpan) As Integer
        Dim myDays As Integer = Item.Days
        Dim myYears As Integer = 0
        Dim myBissextileCount As Short = 0
        Dim myMonths As Integer = 0
        While myDays > 365
            myYears += 1
            myDays -= 365
            myBissextileCount += 1
            If myBissextileCount = 4 Then
                myBissextileCount = 0
                myDays -= 1
            End If
        End While
        myMonths += myYears * 12
        While myDays >= 28
            myMonths += 1
            myDays -= 28
        End While
        If myDays > 15 Then
            myMonths += 1
        End If
        Return Math.Max(myMonths - 1, 1)

    End Function

    Public Function Months(ByVal StartDate As DateTime, ByVal EndDate As DateTime) As Integer
        Dim myMonths As Integer = EndDate.Month - StartDate.Month
        Dim myYears As Integer = EndDate.Year - StartDate.Year
        Dim myDays As Integer = EndDate.Day - StartDate.Day
        If myMonths < 0 Then
            myYears -= 1
            myMonths = 12 + myMonths
        End If
        If myDays > 15 Then
            myMonths += 1
        End If
        Return myYears * 12 + myMonths
    End Function
    Public Function IsNothing(ByVal aDate As DateTime) As Boolean
        Return aDate = Nothing
    End Function
    Public Function ToDate(ByVal aDate As Object) As Date
        If IsDate(aDate) Then
            Return CDate(aDate)
        Else
            Return Nothing
        End If
    End Function
End Module
