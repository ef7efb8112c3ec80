' Plain data classes for products, segments, device details and branch inventory snapshots, with
' no behavior of their own. Every class exposes only auto-implemented properties or public fields,
' so values are whatever the caller or deserializer assigns. Unset numbers stay zero, strings stay
' Nothing and Date stays at its minimum value. AllExistenciasSyncModel groups the inventory sync
' records into lists so one object can carry a whole batch.
Imports System.Collections.Generic

Namespace Models
    ''' <summary>
    ''' Mixes an Integer key for the product with String keys for category, segment, status and baja
    ''' type. Fecha is a real Date, while the sync models below carry their dates as text.
    ''' </summary>
    Public Class ProductoBajaModel
        Public Property IdProducto As Integer
        Public Property ProductoTxt As String
        Public Property CodigoProducto As String
        Public Property IdCategoria As String
        Public Property CategoriaTxt As String
        Public Property OrdenCategoria As Integer
        Public Property IdTipoSegmento As String
        Public Property TipoSegmentoTxt As String
        Public Property OrdenTipoSegmento As Integer
        Public Property IdStatus As String
        ''' <summary>
        ''' CantidadExistencias and CantidadBaja are independent integers; nothing here keeps the
        ''' baja quantity within the existing stock or above zero.
        ''' </summary>
        Public Property CantidadExistencias As Integer
        Public Property CantidadBaja As Integer
        Public Property IdTipoBaja As String
        Public Property TipoBajaTxt As String
        Public Property Fecha As Date
        Public Property IdBaja As String
        Public Property UsuarioCreacion As String
        Public Property Folio As String
    End Class

    ''' <summary>
    ''' Each QryGroup member is a String, so whatever value the source supplies is held as text
    ''' without conversion or validation.
    ''' </summary>
    Public Class ProductoSAPModel
        Public Property ItemCode As String
        Public Property ItemName As String
        Public Property CodeBars As String
        Public Property QryGroup5 As String
        Public Property QryGroup6 As String
        Public Property QryGroup7 As String
        Public Property QryGroup8 As String
        Public Property QryGroup13 As String
        Public Property QryGroup23 As String
        Public Property QryGroup24 As String
        Public Property QryGroup25 As String
        Public Property QryGroup26 As String
        Public Property QryGroup27 As String
        Public Property QryGroup32 As String
        Public Property QryGroup33 As String
        Public Property QryGroup40 As String
        Public Property QryGroup42 As String
        Public Property QryGroup44 As String
        Public Property QryGroup49 As String
        Public Property QryGroup50 As String
        Public Property QryGroup51 As String
    End Class

    Public Class ProductoWebModel
        Public Property IdProductoWeb As Integer
        Public Property Nombre As String
        Public Property IdCategoriaWeb As String
        Public Property CategoriaTxt As String
        Public Property IdStatus As String
        Public Property StatusTxt As String
        Public Property UrlImagen As String
        Public Property UrlImagenDetalle As String
        Public Property IdTipoSegmento As String
        Public Property TipoSegmentoTxt As String
    End Class

    ''' <summary>
    ''' IdTipoSegmento has the same name and String type as the IdTipoSegmento members of the
    ''' product models above, so those values can be compared directly.
    ''' </summary>
    Public Class SegmentoModel
        Public Property IdTipoSegmento As String
        Public Property Nombre As String
        Public Property Orden As Integer
        Public Property IdTipoCompraDescuento As String
    End Class

    ''' <summary>
    ''' Uses public fields instead of properties, unlike the other classes in this namespace. Code
    ''' that reflects over properties alone will not see these members.
    ''' </summary>
    Public Class DeviceInfoModel

        Public AppVersion As String
        Public WebAPILocalURL As String
        Public WebAPILocalVersion As String
        Public WebAPILocalType As String
        Public DBLocal As String
        Public DBLocalVersion As String
        Public DBLocalLogUpdate As String

        Public WebAPIServerURL As String
        Public WebAPIServerVersion As String
        Public WebAPIServerType As String

        Public DBServer As String
        Public DBServerVersion As String
        Public DBServerLogUpdate As String

        Public WebAppServerVersion As String

        Public DeviceUUID As String
        Public DeviceManufacturer As String
        Public DeviceModel As String
        Public DevicePlatform As String
        Public DeviceOS As String
        Public DeviceOSVersion As String

        Public DeviceIPAddressPublic As String
        Public DeviceScreenResolution As String
        ''' <summary>
        ''' These location and motion readings are nullable so a missing reading stays Nothing and
        ''' is not confused with a real 0.0, such as a latitude on the equator.
        ''' </summary>
        Public DeviceLat As Double?
        Public DeviceLng As Double?
        Public DeviceAlt As Double?
        Public DeviceAcu As Double?
        Public DeviceSpeed As Double?
        Public DeviceHeading As Double?

        Public BrowserName As String
        Public BrowserVersion As String

        Public IdSucursalActiva As String
        Public SucursalActivaTxt As String
        ''' <summary>
        ''' These are two separate flags, so a device may report both server roles, neither, or one;
        ''' nothing here makes them exclusive.
        ''' </summary>
        Public ServidorSucursal As Boolean
        Public ServidorCentral As Boolean

        Public Token As String

    End Class

    ''' <summary>
    ''' Each list is created with New on construction, so callers can Add items directly without a
    ''' Nothing check, unless a caller or deserializer later assigns Nothing to a list.
    ''' </summary>
    Public Class AllExistenciasSyncModel
        Public Property AllSucursalInventario As New List(Of SucursalInventarioSyncModel)
        Public Property AllSucursalInventarioProducto As New List(Of SucursalInventarioProductoSyncModel)
        Public Property AllSucursalMovimiento As New List(Of SucursalMovimientoSyncModel)
    End Class

    Public Class SucursalInventarioSyncModel
        Public Property IdSucursalInventario As Integer
        Public Property IdTipoInventario As String
        ''' <summary>
        ''' Dates in the sync records are strings, so their format is set by whoever fills them, and
        ''' no parsing happens in this class.
        ''' </summary>
        Public Property FechaTxt As String
        Public Property IdSucursal As String
        Public Property IdAlmacen As String
        Public Property IdStatus As String
        Public Property FechaCreacionTxt As String
        Public Property UsuarioCreacion As String
        Public Property FechaEdicionTxt As String
        Public Property UsuarioEdicion As String
        Public Property FechaInventarioTxt As String
    End Class
    Public Class SucursalInventarioProductoSyncModel
        Public Property IdSucursalInventarioProducto As Integer
        ''' <summary>
        ''' Has the same name and Integer type as SucursalInventarioSyncModel.IdSucursalInventario,
        ''' so a product line can be matched to its inventory header within a batch.
        ''' </summary>
        Public Property IdSucursalInventario As Integer
        Public Property FechaTxt As String
        Public Property IdProducto As Integer
        Public Property CodigoProducto As String
        Public Property IdStatus As String
        Public Property CantidadExistencias As Integer
        ''' <summary>
        ''' CantidadExistencias and CantidadInventario are kept as two independent counts; no
        ''' difference between them is stored here.
        ''' </summary>
        Public Property CantidadInventario As Integer
        Public Property FechaCreacionTxt As String
        Public Property UsuarioCreacion As String
        Public Property FechaEdicionTxt As String
        Public Property UsuarioEdicion As String
    End Class
End Namespace
