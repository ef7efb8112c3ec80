' Plain property bags with no behavior. SyncModel carries one synchronization record for a branch,
' along with version, device and status details plus a result message and flag. SyncModel2 carries
' only an id and an update timestamp. Nothing here validates or fills values, and reference-type
' properties start as Nothing except the two SyncModel3 members.
Imports AlraTec.PoS.ClassLibrary
Namespace Models

    Public Class SyncModel
        Public Property IdSync As String
        Public Property Nombre As String
        Public Property Orden As Integer

        ''' <summary>
        ''' Nullable, so a missing update time stays Nothing instead of defaulting; FechaEdicion
        ''' below is not nullable and reads as DateTime.MinValue when never assigned.
        ''' </summary>
        Public Property FechaUpdate As Nullable(Of DateTime)
        Public Property FechaEdicion As DateTime
        Public Property UsuarioEdicion As String
        Public Property IdSucursal As String
        Public Property SucursalTxt As String
        Public Property IdStatus As String
        Public Property IdTipoSucursal As String
        ''' <summary>
        ''' Nullable, so zero and no value stay distinct.
        ''' </summary>
        Public Property Minutos As Nullable(Of Integer)
        ''' <summary>
        ''' Each Sync* member is a String rather than a Boolean, so callers must agree on the text
        ''' values they store and compare.
        ''' </summary>
        Public Property SyncLogin As String
        Public Property SyncWebAPI As String
        Public Property SyncWebApp As String
        Public Property SyncWinApp As String
        Public Property SyncGetCatalogos As String
        Public Property SyncGetConfiguracion As String
        Public Property SyncGetSucursal As String
        Public Property SyncGetUsuario As String
        Public Property SyncGetProducto As String
        Public Property SyncGetListaPrecios As String
        Public Property SyncGetPromocion As String
        Public Property SyncGetCliente As String
        Public Property SyncGetPedido As String
        Public Property SyncGetTraspasoPT As String
        Public Property SyncGetTraspasoCV As String
        Public Property SyncGetTraspasoSuc As String
        Public Property SyncSendPedido As String
        Public Property SyncSendTraspasoPT As String
        Public Property SyncSendTraspasoCV As String
        Public Property SyncSendTraspasoSuc As String
        Public Property SyncSendBaja As String
        Public Property SyncSendExistencias As String
        Public Property SyncSendCliente As String
        Public Property SyncSendVenta As String
        Public Property SyncSendFactura As String

        Public Property AppVersion As String
        Public Property WebAPIServerURL As String
        Public Property WebAPIServerVersion As String
        Public Property DBServer As String
        Public Property DBServerVersion As String
        Public Property WebAPILocalURL As String
        Public Property WebAPILocalVersion As String
        Public Property WinAppLocalVersion As String
        Public Property DBLocal As String
        Public Property DBLocalVersion As String
        Public Property DeviceUUID As String
        Public Property DeviceManufacturer As String
        Public Property DeviceModel As String
        Public Property DeviceOS As String
        Public Property DeviceOSVersion As String
        Public Property DevicePlatform As String
        Public Property DeviceIPAddressPublic As String
        Public Property DeviceScreenResolution As String
        Public Property DeviceLat As String
        Public Property DeviceLng As String
        Public Property BrowserName As String
        Public Property BrowserVersion As String

        ''' <summary>
        ''' These Boolean flags default to False, so a newly created model reports every check as
        ''' failed until code sets them.
        ''' </summary>
        Public Property AppVersionOK As Boolean
        Public Property WebAPIVersionOK As Boolean
        Public Property WinAppVersionOK As Boolean
        Public Property DBVersionOK As Boolean
        Public Property VentasOK As Boolean
        Public Property FacturasOK As Boolean
        Public Property ExistenciasOK As Boolean

        ''' <summary>
        ''' As New creates a separate SyncModel3 for each SyncModel instance, so these two are never
        ''' Nothing unless a caller assigns Nothing.
        ''' </summary>
        Public Property ServidorData As New SyncModel3
        Public Property SucursalData As New SyncModel3

        Public Property SyncTxt As String
        Public Property Msg As String
        ''' <summary>
        ''' Ok defaults to False, while Msg and SyncTxt start as Nothing.
        ''' </summary>
        Public Property Ok As Boolean

    End Class

    Public Class SyncModel2

        Public Property IdSync As String
        ''' <summary>
        ''' Unlike SyncModel.FechaUpdate, this is not nullable, so an unset value is
        ''' DateTime.MinValue.
        ''' </summary>
        Public Property FechaUpdate As DateTime

    End Class
End Namespace
