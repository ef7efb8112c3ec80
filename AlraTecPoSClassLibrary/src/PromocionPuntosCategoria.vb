''' <summary>
''' Holds one row tying an IdCategoria string to a PromocionPuntos, with references to that
''' promotion and a TipoCompraDescuento.
''' </summary>
Public Class PromocionPuntosCategoria
    Public Property IdPromocionPuntosCategoria As Integer
    Public Property IdPromocionPuntos As Integer
    Public Property IdTipoCompraDescuento As String
    Public Property IdCategoria As String

    Public Overridable Property PromocionPuntos As PromocionPuntos
    Public Overridable Property TipoCompraDescuento As TipoCompraDescuento

End Class
