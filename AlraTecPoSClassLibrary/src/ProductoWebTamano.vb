''' <summary>
''' Ties one web product to a size type and to the Producto used for that size, which is kept by
''' both id and code.
''' </summary>
Public Class ProductoWebTamano

    Public Property IdProductoWebTamano As Integer
    Public Property IdProductoWeb As Integer
    Public Property IdTipoTamano As String
    Public Property IdProducto As Integer
    Public Property CodigoProducto As String
    Public Overridable Property ProductoWeb As ProductoWeb
    Public Overridable Property TipoTamano As TipoTamano
    Public Overridable Property Producto As Producto
End Class
