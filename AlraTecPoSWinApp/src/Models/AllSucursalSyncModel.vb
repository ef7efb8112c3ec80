' Bundles seven lists of branch and lookup records into one object; no list is initialized here,
' so each stays Nothing until it is assigned.
Namespace Models
Public Class AllSucursalSyncModel
    Public Property AllSucursal As List(Of SucursalSyncModel)
    Public Property AllSucursalCaja As List(Of SucursalCajaSyncModel)
    Public Property AllSucursalConfiguracion As List(Of SucursalConfiguracionSyncModel)
    Public Property AllSucursalProducto As List(Of SucursalProductoSyncModel)

    Public Property AllTipoSucursal As List(Of TipoSucursalSyncModel)
    Public Property AllTipoZona As List(Of TipoZonaSyncModel)
    Public Property AllTipoConfiguracion As List(Of TipoConfiguracionSyncModel)
End Class
End Namespace
