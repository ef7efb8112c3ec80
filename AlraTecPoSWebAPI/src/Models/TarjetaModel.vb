' Plain property class for one card entry, with ids, type, Terminacion, Aprobacion, Monto and Ok.
Namespace Models
Public Class TarjetaModel

    Property Id As Integer
    Property IdTarjeta As Integer
    Property IdTipoTarjeta As String
    Property Terminacion As String
    Property Aprobacion As String
    Property Monto As Double
    Property Ok As Boolean

End Class
End Namespace
