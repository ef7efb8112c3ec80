' Data holder for a colonia, tied to its municipio and estado through string ids.
Namespace Models
Public Class ColoniaModel
    Public Property IdColonia As String
    Public Property CodigoPostal As String
    Public Property Nombre() As String
    Public Property IdMunicipio() As String
    Public Property IdEstado() As String
End Class
End Namespace
