''' <summary>
''' Holds one log entry with a nullable date, detail text, user, machine and IP, plus up to three
''' item values, each paired with a String naming its type.
''' </summary>
Public Class Log
    Public Property IdLog As Integer
    Public Property Fecha As Nullable(Of Date)
    Public Property Detalle As String
    Public Property Usuario As String
    Public Property Item1 As String
    Public Property TipoItem1 As String
    Public Property Item2 As String
    Public Property TipoItem2 As String
    Public Property Item3 As String
    Public Property TipoItem3 As String
    Public Property Equipo As String
    Public Property IP As String


End Class
