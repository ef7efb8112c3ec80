' Pairs a configuration type identifier with its name as a plain property bag.
Namespace Models

    Public Class TipoConfiguracionSyncModel

        Public Property IdTipoConfiguracion As String
        Public Property Nombre As String

    End Class

End Namespace
