' Holds one promotion type as plain properties: IdTipoPromocion and Nombre as text, an optional
' Orden, and three nullable Boolean flags.
Namespace Models
Public Class TipoPromocionSyncModel
    Public Property IdTipoPromocion As String
    Public Property Nombre As String
    Public Property Orden As Integer?
    Public Property ValeEmpresarial As Boolean?
    Public Property Cupon As Boolean?
    Public Property PublicoGeneral As Boolean?

End Class
End Namespace
