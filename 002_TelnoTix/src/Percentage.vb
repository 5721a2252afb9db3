''' <summary>
''' Holds a value clamped between zero and a maximum and converts it to and from a percent of that
''' maximum; the setters clamp their input, and the shared helpers repeat the arithmetic without
''' needing an instance.
''' </summary>
Public Class Percentage

    Private MyValue As Single, MyMaxValue As Single

    Public Sub New(aValue As Single, aMaxValue As Single)
        MyMaxValue = aMaxValue
        MyValue = Math.Min(Math.Max(0!, aValue), MyMaxValue)
    End Sub

    Public Property Value As Single
        Get
            Value = MyValue
        End Get
        Set(aValue As Single)
            MyValue = Math.Min(Math.Max(0!, aValue), MaxValue)
        End Set
    End Property

    Public Property MaxValue As Single
        Get
            MaxValue = MyMaxValue
        End Get
        Set(aMaxValue As Single)
            MyMaxValue = Math.Max(0!, aMaxValue)
            ' Shrinking the maximum drags the value down, so a value of 80 with a new maximum of
            ' 50 becomes 50.
            If MyMaxValue < MyValue Then
                MyValue = MyMaxValue
            End If
        End Set
    End Property

    Public Property Percent As Single
        Get
            Return Value / MaxValue * 100
        End Get
        Set(aValue As Single)
            ' The percent is clamped to 0–100 before scaling, so with MaxValue 200 a percent of
            ' 150 stores 200 and a percent of 25 stores 50.
            aValue = Math.Min(Math.Max(0!, aValue), 100.0!)
            Value = MaxValue * aValue / 100.0!
        End Set
    End Property

    Public Shared Function CalcPercentage(aValue As Single, aMaxValue As Single) As Single
        CalcPercentage = CSng(aValue / aMaxValue * 100.0)
    End Function

    Public Shared Function CalcValue(aPercentage As Single, aMaxValue As Single) As Single
        aPercentage = Math.Min(Math.Max(0!, aPercentage), 100.0!)
        CalcValue = CSng(aMaxValue * aPercentage / 100.0)
    End Function

End Class
