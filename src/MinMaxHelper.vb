''' <summary>
''' Holds a minimum, maximum, count and sum. Average divides Sum by Count, giving NaN or infinity
''' when Count is zero, and ToString renders only the range as "min ; max".
''' </summary>
Public Class MinMaxHelper
    Public Property Min As Double
    Public Property Max As Double
    Public Property Count As Integer
    Public Property Sum As Double

    Public ReadOnly Property Average As Double
        Get
            Return Sum / Count
        End Get
    End Property

    Public Sub New()

    End Sub
    Public Sub New(min As Double, max As Double, count As Integer, sum As Double)
        Me.New()
        Me.Min = min
        Me.Max = max
        Me.Count = count
        Me.Sum = sum
    End Sub

    Public Overrides Function ToString() As String
        Return Min & " ; " & Max
    End Function
End Class
