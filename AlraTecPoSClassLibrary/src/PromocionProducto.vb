''' <summary>
''' Holds one row linking a Promocion to a Producto: scalar key properties sit beside Overridable
''' references to Promocion, Producto and TipoCompraDescuento.
''' </summary>
Public Class PromocionProducto
    Public Property IdPromocionProducto As Integer
    Public Property IdPromocion As Integer
    Public Property IdTipoCompraDescuento As String
    Public Property IdProducto As Integer
    Public Property CodigoProducto As String

    Public Overridable Property TipoCompraDescuento As TipoCompraDescuento
    Public Overridable Property Promocion As Promocion
    Public Overridable Property Producto As Producto

End Class
