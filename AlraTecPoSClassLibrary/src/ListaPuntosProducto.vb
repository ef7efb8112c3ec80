''' <summary>
''' Pairs one product with one points list and holds two Int32 point counts, PuntosAcumulables and
''' PuntosCanjeables, besides the product code and both referenced objects.
''' </summary>
Public Class ListaPuntosProducto
    Public Property IdListaPuntosProducto As Int32
    Public Property IdListaPuntos As Int32
    Public Property IdProducto As Int32
    Public Property CodigoProducto As String
    Public Property PuntosAcumulables As Int32
    Public Property PuntosCanjeables As Int32
    Public Overridable Property ListaPuntos As ListaPuntos
    Public Overridable Property Producto As Producto

End Class
