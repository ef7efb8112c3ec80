' Data holder that pairs an estado's string id with its name.
Namespace Models
Public Class EstadoModel
    Public Property IdEstado As String
    Public Property Nombre() As String
End Class
End Namespace
