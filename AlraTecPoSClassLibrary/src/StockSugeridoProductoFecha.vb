' Records one product on one Fecha within a StockSugerido: an Existencia count and four
' independent colour flags, red, yellow, green and blue, with references back to its
' StockSugeridoProducto, the StockSugerido and the product.
Partial Public Class StockSugeridoProductoFecha
    Property IdStockSugeridoProductoFecha As String
    Property IdStockSugeridoProducto As String
    Property IdStockSugerido As String
    Property IdProducto As Integer
    Property CodigoProducto As String
    Property Fecha As Date
    Property Existencia As Integer
    Property Rojo As Boolean
    Property Amarillo As Boolean
    Property Verde As Boolean
    Property Azul As Boolean
    Public Overridable Property StockSugerido As StockSugerido
    Public Overridable Property StockSugeridoProducto As StockSugeridoProducto
    Public Overridable Property Producto As Producto
End Class
