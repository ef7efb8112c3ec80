' Groups route configuration, truck-assignment, per-day detail, truck and driver records into one
' container, with each kind held as a list in AllRutasSyncModel. The element classes are plain
' property bags with no logic. They link only through matching Id property names and types, such
' as IdRutaConfiguracion and IdCamion, and nothing here checks that those links match.
Namespace Models
    ''' <summary>
    ''' The five lists are public fields with no initializer, so each is Nothing until a caller
    ''' assigns it, and code reading an instance must check before iterating.
    ''' </summary>
    Public Class AllRutasSyncModel
        Public AllRutaConfiguracion As List(Of RutaConfiguracionSyncModel)
        Public AllRutaConfiguracionCamion As List(Of RutaConfiguracionCamionSyncModel)
        Public AllRutaConfiguracionDetalle As List(Of RutaConfiguracionDetalleSyncModel)
        Public AllCamiones As List(Of CamionSyncModel)
        Public AllChoferes As List(Of ChoferSyncModel)
    End Class

    Public Class RutaConfiguracionSyncModel
        Public Property IdRutaConfiguracion As String
        Public Property Nombre As String
        Public Property IdTipoRuta As String
        Public Property IdTipoFrecuencia As String
        Public Property IdAlmacen As String
        ''' <summary>
        ''' Orden is nullable here, unlike the Integer Orden of the other record classes, so a
        ''' missing order stays Nothing instead of becoming 0.
        ''' </summary>
        Public Property Orden As Integer?
        ''' <summary>
        ''' FechaCreacion is a non-nullable Date, so an unset value reads as Date.MinValue, while
        ''' the nullable FechaEdicion stays Nothing until set.
        ''' </summary>
        Public Property FechaCreacion As Date
        Public Property UsuarioCreacion As String
        Public Property FechaEdicion As Date?
        Public Property UsuarioEdicion As String
    End Class
    Public Class RutaConfiguracionCamionSyncModel
        Public Property IdRutaConfiguracionCamion As Integer
        Public Property IdRutaConfiguracion As String
        Public Property IdCamion As String
        Public Property Orden As Integer
        Public Property FechaCreacion As Date
        Public Property UsuarioCreacion As String
        Public Property FechaEdicion As Date?
        Public Property UsuarioEdicion As String
    End Class
    Public Class RutaConfiguracionDetalleSyncModel
        Public Property IdRutaConfiguracionDetalle As Integer
        Public Property IdRutaConfiguracion As String
        Public Property Dia As Integer
        Public Property DiaTxt As String
        Public Property Orden As Integer
        Public Property FechaCreacion As Date
        Public Property UsuarioCreacion As String
        Public Property FechaEdicion As Date?
        Public Property UsuarioEdicion As String
    End Class
    Public Class CamionSyncModel
        Public Property IdCamion As String
        Public Property Nombre As String
        Public Property Orden As Integer
        Public Property FechaCreacion As Date
        Public Property UsuarioCreacion As String
        Public Property FechaEdicion As Date?
        Public Property UsuarioEdicion As String
    End Class

    Public Class ChoferSyncModel
        Public Property IdChofer As Integer
        Public Property Nombre As String
        Public Property IdStatus As String
        Public Property FechaCreacion As Date
        Public Property UsuarioCreacion As String
        Public Property FechaEdicion As Date?
        Public Property UsuarioEdicion As String
    End Class

End Namespace
