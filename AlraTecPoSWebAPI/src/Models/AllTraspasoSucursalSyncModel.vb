' Holds two separate lists of TraspasoSucursal and TraspasoSucursalProducto sync records in one
' object.
Namespace Models
Public Class AllTraspasoSucursalSyncModel
    Public Property AllTraspasoSucursal As List(Of TraspasoSucursalSyncModel)
    Public Property AllTraspasoSucursalProducto As List(Of TraspasoSucursalProductoSyncModel)

End Class

End Namespace
