' Plain data holder for one branch stock movement, with auto-properties only and no behavior:
' process and movement types, origin and destination branch and warehouse, optional linked record
' ids, the product and its quantity, and audit fields.
Namespace Models
Public Class SucursalMovimientoSyncModel
  Public Property IdSucursalMovimiento As Integer
  ''' <summary>
  ''' Each Date here is paired with a Txt string, and nothing in the class keeps a pair consistent,
  ''' so callers must set both.
  ''' </summary>
  Public Property Fecha As Date
  Public Property FechaTxt As String
  Public Property IdTipoProceso As String
  Public Property IdTipoMovimiento As String
  Public Property IdSucursal As String
  Public Property IdSucursalOrigen As String
  Public Property IdSucursalDestino As String
  Public Property IdAlmacenOrigen As String
  Public Property IdAlmacenDestino As String
  ''' <summary>
  ''' Integer? lets these links stay Nothing when unset, while IdProducto and Cantidad default to 0.
  ''' </summary>
  Public Property IdPedido As Integer?
  Public Property IdTraspasoPT As Integer?
  Public Property IdTraspasoCV As Integer?
  Public Property IdTraspasoSucursal As String
  Public Property IdVenta As Integer?
  Public Property IdBaja As String
  Public Property IdTipoBaja As String
  Public Property IdAlta As String
  Public Property IdTipoAlta As String
  Public Property IdProducto As Integer
  Public Property CodigoProducto As String
  Public Property Cantidad As Integer
  Public Property Kit As Boolean?
  Public Property IdProductoCompra As Integer?
  Public Property CodigoProductoCompra As String
  Public Property FechaCreacion As Date
  Public Property FechaCreacionTxt As String
  Public Property UsuarioCreacion As String
  Public Property FechaEdicion As Date?
  Public Property FechaEdicionTxt As String
  Public Property UsuarioEdicion As String
End Class
End Namespace
