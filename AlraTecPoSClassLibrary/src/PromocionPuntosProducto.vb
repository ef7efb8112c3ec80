' Links a PromocionPuntos to a Producto under a TipoCompraDescuento, keeping both the integer
' IdProducto and a separate string CodigoProducto.
Imports System

Public Class PromocionPuntosProducto
    Public Property IdPromocionPuntosProducto As Integer

    Public Property IdPromocionPuntos As Integer

    Public Property IdTipoCompraDescuento As String

    Public Property IdProducto As Integer

    Public Property CodigoProducto As String

    Public Overridable Property PromocionPuntos As PromocionPuntos

    Public Overridable Property TipoCompraDescuento As TipoCompraDescuento

    Public Overridable Property Producto As Producto

End Class
