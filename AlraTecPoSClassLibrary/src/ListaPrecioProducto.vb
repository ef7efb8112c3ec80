''' <summary>
''' Links one price list to one product and holds its PrecioLista, keeping both Id keys beside the
''' referenced objects.
''' </summary>
Public Class ListaPrecioProducto
    Public Property IdListaPrecioProducto As Int32
    Public Property IdListaPrecio As Int32
    Public Property IdProducto As Int32
    Public Property CodigoProducto As String
    Public Property PrecioLista As Double

    Public Overridable Property ListaPrecio As ListaPrecio
    Public Overridable Property Producto As Producto

End Class
