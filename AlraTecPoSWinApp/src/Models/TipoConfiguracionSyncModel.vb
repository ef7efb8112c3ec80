Namespace Models
    ''' <summary>
    ''' A narrower row than CatalogoSyncModel, carrying only the key and name of a configuration
    ''' type.
    ''' </summary>
    Public Class TipoConfiguracionSyncModel
        Public Property IdTipoConfiguracion As String
        Public Property Nombre As String
    End Class
End Namespace
