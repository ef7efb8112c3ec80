' Bundles user, profile and user-to-profile lists into one object; each list stays Nothing until
' assigned.
Namespace Models
Public Class AllUsuariosSyncModel
    Public Property AllUsuarios As List(Of UsuarioSyncModel)
    Public Property AllPerfiles As List(Of PerfilSyncModel)
    Public Property AllUsuarioPerfil As List(Of UsuarioPerfilSyncModel)
End Class
End Namespace
