' Plain data classes for branch transfer records and their product lines, with no behaviour of
' their own. They come in two parallel pairs: one keeps every date as text in the "Txt"
' properties, and the "2" pair uses DateTime values. Product rows point to their header through
' the shared IdTraspasoSucursal value. AllTraspasoSucursalSyncModel2 bundles lists of the typed
' pair.
Namespace Models

''' <summary>
''' Every date here is a String and nothing in the class parses or checks it, so the date format is
''' whatever the code filling it uses.
''' </summary>
Public Class TraspasoSucursalSyncModel
    Public Property IdTraspasoSucursal As String
    Public Property Folio As String
    Public Property FechaTraspasoTxt As String
    Public Property IdConcesion As String
    Public Property IdAlmacenOrigen As String
    Public Property IdAlmacenDestino As String
    Public Property IdSucursalOrigen As String
    Public Property IdSucursalDestino As String
    Public Property IdStatus As String
    Public Property FechaCreacionTxt As String
    Public Property UsuarioCreacion As String
    Public Property FechaEdicionTxt As String
    Public Property UsuarioEdicion As String
    Public Property FechaRecepcionTxt As String
    Public Property UsuarioRecepcion As String
    ''' <summary>
    ''' Nullable, so an unset sync flag or id stays Nothing and can be told apart from False or 0.
    ''' </summary>
    Public Property Sync As Boolean?
    Public Property FechaSyncTxt As String
    Public Property IdSync As Integer?
End Class

''' <summary>
''' IdTraspasoSucursal should match a header's key, but no code here enforces that link.
''' </summary>
Public Class TraspasoSucursalProductoSyncModel
    Public Property IdTraspasoSucursalProducto As String
    Public Property IdTraspasoSucursal As String
    Public Property IdProducto As Integer
    Public Property CodigoProducto As String
    Public Property CantidadExistencias As Integer
    Public Property CantidadTraspaso As Integer
    ''' <summary>
    ''' These reception fields are nullable and stay Nothing until a reception is recorded.
    ''' </summary>
    Public Property RecepcionEnSucursal As Boolean?
    Public Property CantidadRecibida As Integer?
    Public Property FechaRecepcionTxt As String
    Public Property UsuarioRecepcion As String
    Public Property Sync As Boolean?
    Public Property FechaSyncTxt As String
    Public Property IdSync As Integer?
End Class

''' <summary>
''' Neither list is created here, so both are Nothing until assigned and callers must check before
''' iterating.
''' </summary>
Public Class AllTraspasoSucursalSyncModel2
    Public Property AllTraspasoSucursal As List(Of TraspasoSucursalSyncModel2)
    Public Property AllTraspasoSucursalProducto As List(Of TraspasoSucursalProductoSyncModel2)

End Class

Public Class TraspasoSucursalSyncModel2
    Public Property IdTraspasoSucursal As String
    Public Property Folio As String
    ''' <summary>
    ''' Non-nullable, so if never set it holds DateTime.MinValue rather than Nothing.
    ''' </summary>
    Public Property FechaTraspaso As DateTime
    Public Property IdConcesion As String
    Public Property IdAlmacenOrigen As String
    Public Property IdAlmacenDestino As String
    Public Property IdSucursalOrigen As String
    Public Property IdSucursalDestino As String
    Public Property IdStatus As String
    Public Property FechaCreacion As DateTime
    Public Property UsuarioCreacion As String
    Public Property FechaEdicion As DateTime?
    Public Property UsuarioEdicion As String
    Public Property FechaRecepcion As DateTime?
    Public Property UsuarioRecepcion As String
    Public Property Sync As Boolean?
    Public Property FechaSync As DateTime?
    Public Property IdSync As Integer?
End Class

Public Class TraspasoSucursalProductoSyncModel2
    Public Property IdTraspasoSucursalProducto As String
    Public Property IdTraspasoSucursal As String
    Public Property IdProducto As Integer
    Public Property CodigoProducto As String
    Public Property CantidadExistencias As Integer
    Public Property CantidadTraspaso As Integer
    Public Property RecepcionEnSucursal As Boolean?
    Public Property CantidadRecibida As Integer?
    Public Property FechaRecepcion As DateTime?
    Public Property UsuarioRecepcion As String
    Public Property Sync As Boolean?
    Public Property FechaSync As DateTime?
    Public Property IdSync As Integer?
End Class

End Namespace
