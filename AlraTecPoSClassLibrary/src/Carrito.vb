''' <summary>
''' Represents a cart tied to a branch and an order type, carrying DeviceUUID and Token strings, and
''' holding its CarritoProducto lines and the Venta rows linked to it.
''' </summary>
Public Class Carrito
    Public Sub New()
        Me.CarritoProducto = New HashSet(Of CarritoProducto)
        Me.Venta = New HashSet(Of Venta)
    End Sub

    Public Property IdCarrito As Integer
    Public Property IdTipoPedido As String
    ''' <summary>
    ''' Fecha and FechaCreacion are nullable, so code that reads them must handle Nothing.
    ''' </summary>
    Public Property Fecha As Date?
    Public Property IdStatus As String
    Public Property IdSucursal As String
    Public Property FechaCreacion As Date?
    Public Property FechaEdicion As Date?
    Public Property DeviceUUID As String
    Public Property Token As String

    Public Overridable Property Sucursal As Sucursal
    Public Overridable Property TipoPedido As TipoPedido

    Public Overridable Property CarritoProducto As ICollection(Of CarritoProducto)
    Public Overridable Property Venta As ICollection(Of Venta)
End Class
