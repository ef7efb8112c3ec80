''' <summary>
''' Pairs a string identifier with a name and has no behavior.
''' </summary>
Public Class StatusVentaWeb
    Public Property IdStatusVentaWeb As String
    Public Property Nombre As String
End Class
