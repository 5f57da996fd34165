Public Module GenDouble

    Public Function MultiplyBy(ByVal Value As Double, ByVal Factor As Double) As Double
        Return Value * Factor
    End Function

    ''' <summary>
    ''' Value to a multiple of |Step|: down for a negative Step, up for a positive one. RoundBy(1234.5,
    ''' -1000) gives 1000.
    ''' </summary>
    Public Function RoundBy(ByVal Value As Double, ByVal [Step] As Double) As Double
        Dim Size As Double = Math.Abs([Step])
        If [Step] < 0 Then Return Math.Floor(Value / Size) * Size
        Return Math.Ceiling(Value / Size) * Size
    End Function

    Public Function Between(ByVal Value As Double, ByVal Low As Double, ByVal High As Double) As Boolean
        Return Low <= Value AndAlso Value <= High
    End Function

    Public Function Inverted(ByVal Value As Double) As Double
        Return -Value
    End Function

    Public Sub AddValues(ByVal ValLst As List(Of Double), ByVal Count As Integer, ByVal Value As Double)
        ValLst.AddRange(Enumerable.Repeat(Value, Count))
    End Sub

End Module
