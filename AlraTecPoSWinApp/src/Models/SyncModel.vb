' Plain data holder for a sync entry: its branch and status, an Integer plus display text for each
' of five synced areas, and Msg and Ok fields, with no logic.
Namespace Models
Public Class SyncModel
  Public Property IdSync As String
  Public Property Nombre As String
  Public Property Orden As Integer
  ''' <summary>
  ''' FechaUpdate is Date? so it can be Nothing, while FechaEdicion is a plain Date.
  ''' </summary>
  Public Property FechaUpdate As Date?
  Public Property FechaEdicion As Date
  Public Property UsuarioEdicion As String
  Public Property IdSucursal As String
  Public Property SucursalTxt As String
  Public Property IdStatus As String
  Public Property IdTipoSucursal As String

  Public Property SyncProducto As Integer
  Public Property SyncProductoTxt As String
  Public Property SyncListaPrecios As Integer
  Public Property SyncListaPreciosTxt As String
  Public Property SyncPromocion As Integer
  Public Property SyncPromocionTxt As String
  Public Property SyncTraspasos As Integer
  Public Property SyncTraspasosTxt As String
  Public Property SyncVenta As Integer
  Public Property SyncVentaTxt As String

  Public Property Msg As String
  Public Property Ok As Boolean
End Class
End Namespace
