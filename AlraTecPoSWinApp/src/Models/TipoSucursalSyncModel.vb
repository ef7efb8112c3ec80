' Pairs a string IdTipoSucursal with a Nombre and has no behavior.
Namespace Models
    Public Class TipoSucursalSyncModel
        Public Property IdTipoSucursal As String
        Public Property Nombre As String
    End Class
End Namespace
