' Plain data holder pairing a date, two text forms of it, and a numeric value.
Namespace Models

    Public Class ChartModel
        Public Property Fecha As Date
        Public Property FechaTxt As String
        Public Property FechaTxt2 As String
        Public Property Valor As Double
    End Class

End Namespace
