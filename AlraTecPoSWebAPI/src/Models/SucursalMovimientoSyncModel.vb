' Holds one inventory movement row for synchronization as plain properties: the process and
' movement type, the branches and warehouses involved, the document it links to, the product and
' quantity, and audit users with dates carried as text.
Namespace Models
    Public Class SucursalMovimientoSyncModel
        Public Property IdSucursalMovimiento As Integer
        Public Property FechaTxt As String
        Public Property IdTipoProceso As String
        Public Property IdTipoMovimiento As String
        Public Property IdSucursal As String
        Public Property IdSucursalOrigen As String
        Public Property IdSucursalDestino As String
        Public Property IdAlmacenOrigen As String
        Public Property IdAlmacenDestino As String
        ''' <summary>
        ''' The integer document links are nullable, so a movement with no order, transfer or sale
        ''' leaves them Nothing rather than zero.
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
        ''' <summary>
        ''' Kit is a nullable Boolean, so it has three states: True, False or unset.
        ''' </summary>
        Public Property Kit As Boolean?
        Public Property IdProductoCompra As Integer?
        Public Property CodigoProductoCompra As String
        Public Property FechaCreacionTxt As String
        Public Property UsuarioCreacion As String
        Public Property FechaEdicionTxt As String
        Public Property UsuarioEdicion As String
    End Class
End Namespace
