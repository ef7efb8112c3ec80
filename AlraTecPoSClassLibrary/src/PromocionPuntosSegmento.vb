' Links a PromocionPuntos to a TipoSegmento under a TipoCompraDescuento; each reference is held
' both as a key property and as an Overridable navigation property.
Imports System

Public Class PromocionPuntosSegmento
    Public Property IdPromocionPuntosSegmento As Integer

    Public Property IdPromocionPuntos As Integer

    Public Property IdTipoCompraDescuento As String

    Public Property IdTipoSegmento As String

    Public Overridable Property PromocionPuntos As PromocionPuntos

    Public Overridable Property TipoCompraDescuento As TipoCompraDescuento

    Public Overridable Property TipoSegmento As TipoSegmento

End Class
