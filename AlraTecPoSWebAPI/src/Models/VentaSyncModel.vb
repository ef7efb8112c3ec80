Namespace Models
    ''' <summary>
    ''' Plain data holder with auto-properties and no logic or validation, so every value is kept
    ''' exactly as assigned. Non-nullable Integer, Double and Boolean properties read 0 or False
    ''' when never set, while the nullable ones read Nothing, so only the latter can tell "absent"
    ''' apart from zero.
    ''' </summary>
    Public Class VentaSyncModel
        Public Property IdVenta As Integer
        ''' <summary>
        ''' Dates are kept as text and nothing here parses or checks their format, so each reader
        ''' must convert them itself.
        ''' </summary>
        Public Property FechaTxt As String
        Public Property IdTipoVenta As String
        Public Property IdSucursal As String
        Public Property IdAlmacenOrigen As String
        Public Property IdCajaApertura As Integer
        ''' <summary>
        ''' Nullable, so Nothing marks a sale with no value here, which a plain Integer could only
        ''' show as 0.
        ''' </summary>
        Public Property IdCajaCorte As Integer?
        Public Property IdSucursalCaja As Integer
        Public Property Cajero As String
        Public Property Ticket As String
        Public Property IdStatus As String
        Public Property Partidas As Integer
        Public Property Cantidad As Integer
        ''' <summary>
        ''' Amounts use binary floating point, so sums can drift slightly, for example 0.1 + 0.2
        ''' does not equal 0.3 exactly.
        ''' </summary>
        Public Property DescuentoMonto As Double
        Public Property IEPSMonto As Double
        ''' <summary>
        ''' Nothing ties each percentage to its amount, so a mismatch such as a tax amount that
        ''' differs from percentage times subtotal is stored unchanged.
        ''' </summary>
        Public Property IEPSPorcentaje As Double
        Public Property IVAMonto As Double
        Public Property IVAPorcentaje As Double
        Public Property SubtotalAntesDeImpuestos As Double
        Public Property Total As Double
        Public Property Facturado As Boolean
        Public Property IdStatusFactura As String
        Public Property IdFactura As String
        Public Property IdTipoFactura As String
        Public Property Cobrado As Boolean
        ''' <summary>
        ''' These three flags are independent, so nothing stops more than one from being True at
        ''' once.
        ''' </summary>
        Public Property Uber As Boolean
        Public Property Rappi As Boolean
        Public Property Didi As Boolean
        Public Property PedidoPlataforma As String
        Public Property Vale As Boolean
        ''' <summary>
        ''' No rule links IdVale to the Vale flag, so either can be set without the other.
        ''' </summary>
        Public Property IdVale As Integer?
        Public Property IdAlmacenTraspaso As String
        Public Property Ventaweb As Boolean?
        Public Property IdCarrito As Integer?
        Public Property IdPayPal As String
        Public Property IdTipoPedido As String
        Public Property Domicilio As String
        ''' <summary>
        ''' Both coordinates are nullable and set separately, so one may hold a value while the
        ''' other is Nothing.
        ''' </summary>
        Public Property UserLatitude As Double?
        Public Property UserLongitude As Double?
        Public Property Municipio As String
        Public Property IdStatusVentaWeb As String
        Public Property MotivoCancelacion As String
        Public Property NombreCliente As String
        Public Property AppVersion As String
        Public Property WebAPIServerURL As String
        Public Property WebAPIServerVersion As String
        Public Property DBServer As String
        Public Property DBServerVersion As String
        Public Property WebAPILocalURL As String
        Public Property WebAPILocalVersion As String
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
        Public Property DeviceLat As Double?
        Public Property DeviceLng As Double?
        Public Property BrowserName As String
        Public Property BrowserVersion As String
        Public Property SAPDeliveryNoteDocNum As String
        Public Property SAPInvoiceDocNum As String
        Public Property SAPInvoiceDocEntry As String
        Public Property SAPIncomingPaymentDocNum As String
        Public Property PuntosAcumulados As Integer?
        Public Property PuntosCanjeados As Integer?
        Public Property IdUsuarioWeb As Integer?
        Public Property FolioUsuarioWeb As String
        Public Property FechaCreacionTxt As String
        Public Property UsuarioCreacion As String
        Public Property FechaEdicionTxt As String
        Public Property UsuarioEdicion As String
        ''' <summary>
        ''' Three-state flag: True, False, or Nothing when never set.
        ''' </summary>
        Public Property Sync As Boolean?
        Public Property FechaSyncTxt As String
        Public Property IdSync As Integer?

    End Class
End Namespace
