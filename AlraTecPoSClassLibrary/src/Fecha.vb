''' <summary>
''' alraTecGestorEntities exposes no set of this type, so it is never queried through it.
''' </summary>
Public Class Fecha
    Public Property Fecha1 As Date
    Public Property IdLote As String
    Public Property Tag As Integer
End Class
