' Links a Promocion to a TipoSegmento under a TipoCompraDescuento, with the same shape as
' PromocionPuntosSegmento but keyed by IdPromocion.
Imports System

Public Class PromocionSegmento
    Public Property IdPromocionSegmento As Integer

    Public Property IdPromocion As Integer

    Public Property IdTipoSegmento As String

    Public Property IdTipoCompraDescuento As String

    Public Overridable Property TipoCompraDescuento As TipoCompraDescuento

    Public Overridable Property TipoSegmento As TipoSegmento

    Public Overridable Property Promocion As Promocion

End Class
