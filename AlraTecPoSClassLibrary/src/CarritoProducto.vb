''' <summary>
''' Holds one cart line: a product code or web id, quantity, size, public price, and tax and
''' discount amounts and percentages, linked back to its Carrito and Sucursal.
''' </summary>
Public Class CarritoProducto
    Public Property IdCarritoProducto As Integer
    Public Property IdCarrito As Integer
    Public Property Fecha As Date
    Public Property IdSucursal As String
    Public Property IdProductoWeb As Integer?
    Public Property CodigoProducto As String
    Public Property Cantidad As Integer
    Public Property IdTamano As String
    ''' <summary>
    ''' PrecioPublico is a String while the other money fields are Double, so it must be parsed
    ''' before any arithmetic.
    ''' </summary>
    Public Property PrecioPublico As String
    Public Property IEPSMonto As Double
    Public Property IEPSPorcentaje As Double
    Public Property Subtotal As Double
    Public Property SubtotalAntesDeImpuestos As Double
    Public Property IVAMonto As Double
    Public Property IVAPorcentaje As Double
    Public Property DescuentoMontoTotal As Double
    Public Property DescuentoPorcentaje As Double
    Public Property MensajeTarjeta As String
    Public Property FechaCreacion As Date
    Public Property UsuarioCreacion As String

    Public Overridable Property Sucursal As Sucursal
    Public Overridable Property Carrito As Carrito
End Class
