' Bundles configuration entries and their types into one sync payload.
Namespace Models
Public Class AllConfiguracionSyncModel
    Public Property AllConfiguracion As List(Of ConfiguracionSyncModel)
    Public Property AllTipoConfiguracion As List(Of TipoConfiguracionSyncModel)
End Class
End Namespace
