''' <summary>
''' Holds one line of an order: the product, the requested Cantidad, the quantities assembled and
''' transferred, stock, maximum and suggested figures, and sync stamps. IdPedido and Pedido tie it
''' to its parent order.
''' </summary>
Public Class PedidoProducto
    Public Property IdPedidoProducto() As Integer
    Public Property IdPedido() As Integer
    Public Property Fecha() As Date
    Public Property IdSucursal() As String
    Public Property IdProducto() As Integer
    Public Property CodigoProducto() As String
    Public Property Cantidad() As Integer
    Public Property EnArmado() As Boolean
    Public Property Armado() As Boolean
    ''' <summary>
    ''' Kept apart from Cantidad, so the assembled quantity, like CantidadTraspaso, can differ from
    ''' the amount ordered.
    ''' </summary>
    Public Property CantidadArmado() As Integer
    Public Property EnTraspaso() As Boolean
    Public Property Enviado() As Boolean
    Public Property CantidadTraspaso() As Integer
    Public Property IdStatus() As String
    Public Property FechaCreacion() As Date
    Public Property UsuarioCreacion() As String
    Public Property Orden() As Integer?
    Public Property OrdenTxt() As String
    Public Property CantidadExistencias() As Integer
    Public Property CantidadMax() As Integer
    Public Property CantidadPedidoSugerido() As Integer
    Public Property Sync() As Boolean?
    Public Property FechaSync() As Date?
    Public Property IdSync() As Integer?
    Public Overridable Property Status() As Status
    Public Overridable Property Pedido() As Pedido
    Public Overridable Property Sucursal() As Sucursal
    Public Overridable Property Producto() As Producto
    ''' <summary>
    ''' Starts as an empty HashSet, so tags can be added without creating the collection first.
    ''' </summary>
    Public Overridable Property Tag() As ICollection(Of Tag) = New HashSet(Of Tag)

End Class
