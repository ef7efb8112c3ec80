''' <summary>
''' Pairs a purchase product with an included product and a quantity, keeping each product by both
''' id and code, plus two Producto references.
''' </summary>
Public Class ProductoKit

    Public Property IdProductoKit As Integer
    Public Property IdProductoCompra As Integer
    Public Property CodigoProductoCompra As String
    Public Property IdProductoIncluido As Integer
    Public Property CodigoProductoIncluido As String
    Public Property Cantidad As Integer
    Public Overridable Property Producto As Producto
    Public Overridable Property Producto1 As Producto
End Class
