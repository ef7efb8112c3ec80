' Pairs a string key with a name; plain settable properties, no logic.
Namespace Models
Public Class TipoSucursalSyncModel
    Public Property IdTipoSucursal As String
    Public Property Nombre As String
End Class
End Namespace
