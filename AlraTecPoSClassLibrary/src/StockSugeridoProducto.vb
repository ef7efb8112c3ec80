' Holds one product's results within a StockSugerido, tied to it by string ids and to the product
' by IdProducto and CodigoProducto. Integer red, yellow and green levels sit beside percentages
' and counts for four colours, blue included. SugerenciaNivelVerde may be Nothing. The dated
' StockSugeridoProductoFecha rows start as an empty HashSet, so that collection is not Nothing on
' a new instance.
Partial Public Class StockSugeridoProducto
    Property IdStockSugeridoProducto As String
    Property IdStockSugerido As String
    Property IdProducto As Integer
    Property CodigoProducto As String
    Property NivelRojo As Integer
    Property NivelAmarillo As Integer
    Property NivelVerde As Integer
    Property PorcentajeRojo As Double
    Property PorcentajeAmarillo As Double
    Property PorcentajeVerde As Double
    Property PorcentajeAzul As Double
    Property CantidadRojo As Integer
    Property CantidadAmarillo As Integer
    Property CantidadVerde As Integer
    Property CantidadAzul As Integer
    Property Sugerencia As Boolean
    Property SugerenciaNivelVerde As Nullable(Of Integer)
    Property SugerenciaAjuste As String
    Property SugerenciaError As String
    Public Overridable Property StockSugerido As StockSugerido
    Public Overridable Property StockSugeridoProductoFecha As ICollection(Of StockSugeridoProductoFecha) = New HashSet(Of StockSugeridoProductoFecha)
    Public Overridable Property Producto As Producto
End Class
