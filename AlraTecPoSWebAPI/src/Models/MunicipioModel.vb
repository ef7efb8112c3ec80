' Data holder for a municipio, linked to its estado by a string id.
Namespace Models
Public Class MunicipioModel
    Public Property IdMunicipio As String
    Public Property Nombre() As String
    Public Property IdEstado As String
End Class
End Namespace
