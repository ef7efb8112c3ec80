''' <summary>
''' Links a promotion to one category code and a TipoCompraDescuento code, holding both the Id
''' values and the related objects.
''' </summary>
Public Class PromocionCategoria
    Public Property IdPromocionCategoria As Integer
    Public Property IdPromocion As Integer
    Public Property IdCategoria As String
    Public Property IdTipoCompraDescuento As String

    Public Overridable Property TipoCompraDescuento As TipoCompraDescuento
    Public Overridable Property Promocion As Promocion

End Class
