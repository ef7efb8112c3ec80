' Data holder for a promotion type, with an id, a name and three independent Boolean flags.
Namespace Models
Public Class TipoPromocionModel
    Public Property IdTipoPromocion As String
    Public Property Nombre() As String
    Public Property ValeEmpresarial As Boolean
    Public Property Cupon As Boolean
    Public Property PublicoGeneral As Boolean
End Class
End Namespace
