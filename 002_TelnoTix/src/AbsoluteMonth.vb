''' <summary>
''' Counts months as year times twelve plus month, so shifting by months is plain integer addition;
''' the + operator changes and returns the same instance rather than a copy. ToDate reverses this to
''' the first of the month: 2024*12+3 = 24291 gives 24290 \ 12 = 2024 and 24290 Mod 12 + 1 = 3.
''' </summary>
Public Class AbsoluteMonth
    Private myValue As Integer
    Public Sub New(aDate As DateTime)
        myValue = aDate.Year * 12 + aDate.Month
    End Sub
    Public Sub New(aMonth As Short, aYear As Integer)
        myValue = aYear * 12 + aMonth
    End Sub
    Public Sub New(Months As Integer)
        myValue = Months
    End Sub
    Public ReadOnly Property Value As Integer
        Get
            Return myValue
        End Get
    End Property
    Public Sub AddMonths(Quantity As Integer)
        myValue += Quantity
    End Sub
    Public Sub SubtractMonths(Quantity As Integer)
        myValue -= Quantity
    End Sub
    Public Shared Operator +(anAbsoluteMonth As AbsoluteMonth, Quantity As Integer) As AbsoluteMonth
        anAbsoluteMonth.AddMonths(Quantity)
        Return anAbsoluteMonth
    End Operator
    Public Function ToDate() As Date
        Return New Date((Value - 1) \ 12, (Value - 1) Mod 12 + 1, 1)
    End Function
End Class
