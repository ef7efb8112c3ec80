' The rows AllVentasSyncModel carries to the Web API's sync/updateVentas route (JSON names as it reads them). The dates travel as the *Txt texts; the Date members hold the values they are made from.
Namespace Models
    ''' <summary>
    ''' A cash-drawer opening. Each Date member has a *Txt partner that has to be filled from it,
    ''' for instance with GlobalFunctions.DateTimeToWebAPI, which writes the 14-digit yyyyMMddHHmmss
    ''' form.
    ''' </summary>
    Public Class CajaAperturaSyncModel
        Public Property IdCajaApertura As Integer
        Public Property Fecha As Date
        Public Property FechaTxt As String
        Public Property IdTipoTurno As String
        Public Property Cajero As String
        Public Property Monto As Double
        Public Property IdSucursal As String
        ''' <summary>
        ''' IdSucursal is a String, while IdSucursalCaja is an Integer.
        ''' </summary>
        Public Property IdSucursalCaja As Integer
        Public Property IdStatus As String
        Public Property FechaCreacion As Date
        Public Property FechaCreacionTxt As String
        Public Property UsuarioCreacion As String
        Public Property FechaEdicion As Date?
        ''' <summary>
        ''' FechaEdicion is nullable, and DateTimeToWebAPI returns an empty string when it has no
        ''' value, so a row that was never edited sends "" here.
        ''' </summary>
        Public Property FechaEdicionTxt As String
        Public Property UsuarioEdicion As String
    End Class

    ''' <summary>
    ''' A cash cut, joined to its opening through the Integer IdCajaApertura. SaldoInicial, Venta
    ''' and SaldoFinal are separate Doubles, and the class does not compute one from the others.
    ''' </summary>
    Public Class CajaCorteSyncModel
        Public Property IdCajaCorte As Integer
        Public Property IdCajaApertura As Integer
        Public Property Fecha As Date
        Public Property FechaTxt As String
        Public Property IdTipoTurno As String
        Public Property IdSucursal As String
        Public Property IdSucursalCaja As Integer
        Public Property Cajero As String
        Public Property SaldoInicial As Double
        Public Property Venta As Double
        Public Property SaldoFinal As Double
        Public Property IdStatus As String
        Public Property FechaCreacion As Date
        Public Property FechaCreacionTxt As String
        Public Property UsuarioCreacion As String
        Public Property FechaEdicion As Date?
        Public Property FechaEdicionTxt As String
        Public Property UsuarioEdicion As String
    End Class

    ''' <summary>
    ''' A sale header. IdCajaApertura is a required Integer, while IdCajaCorte is nullable, so a
    ''' sale can travel without a cut. Its payment and product rows point back to it through
    ''' IdVenta.
    ''' </summary>
    Public Class VentaSyncModel
        Public Property IdVenta As Integer
        Public Property Fecha As Date
        Public Property FechaTxt As String
        Public Property IdTipoVenta As String
        Public Property IdSucursal As String
        Public Property IdAlmacenOrigen As String
        Public Property IdCajaApertura As Integer
        Public Property IdCajaCorte As Integer?
        Public Property IdSucursalCaja As Integer
        Public Property Cajero As String
        Public Property Ticket As String
        Public Property IdStatus As String
        ''' <summary>
        ''' Partidas and Cantidad are Integers on the header, while VentaProductoSyncModel.Cantidad
        ''' is a Double, so summing line quantities into this member needs a conversion.
        ''' </summary>
        Public Property Partidas As Integer
        Public Property Cantidad As Integer
        ''' <summary>
        ''' Each tax has both an amount and a percentage as separate Doubles; the class does not
        ''' derive one from the other.
        ''' </summary>
        Public Property DescuentoMonto As Double
        Public Property IEPSMonto As Double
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
        ''' Uber, Rappi and Didi are the same three flags that ListaPrecioSyncModel carries, and
        ''' PedidoPlataforma holds their order text.
        ''' </summary>
        Public Property Uber As Boolean
        Public Property Rappi As Boolean
        Public Property Didi As Boolean
        Public Property PedidoPlataforma As String
        Public Property Vale As Boolean
        Public Property IdVale As Integer?
        Public Property IdAlmacenTraspaso As String
        ''' <summary>
        ''' Application, server, database and device details travel with each sale row. DeviceLat
        ''' and DeviceLng are the only nullable ones among them.
        ''' </summary>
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
        Public Property FechaCreacion As Date
        Public Property FechaCreacionTxt As String
        Public Property UsuarioCreacion As String
        Public Property FechaEdicion As Date?
        Public Property FechaEdicionTxt As String
        Public Property UsuarioEdicion As String
        ''' <summary>
        ''' Sync, IdSync and FechaSync are nullable, and FechaSync has no *Txt partner, unlike the
        ''' other dates in this class.
        ''' </summary>
        Public Property Sync As Boolean?
        Public Property IdSync As Integer?
        Public Property FechaSync As Date?
    End Class

    ''' <summary>
    ''' A payment of a sale. EfectivoRecibido and Cambio are nullable, so a payment without cash can
    ''' leave both as Nothing.
    ''' </summary>
    Public Class VentaPagoSyncModel
        Public Property IdVentaPago As Integer
        Public Property IdVenta As Integer
        Public Property IdTipoPago As String
        Public Property Monto As Double
        Public Property Terminacion As String
        Public Property Aprobacion As String
        Public Property EfectivoRecibido As Nullable(Of Double)
        Public Property Cambio As Nullable(Of Double)
    End Class

    ''' <summary>
    ''' A product line of a sale. Cantidad is a Double, IdListaPrecio is a required Integer and
    ''' IdPromocion is nullable, with CodigoPromocion next to it.
    ''' </summary>
    Public Class VentaProductoSyncModel
        Public Property IdVentaProducto As Integer
        Public Property IdVenta As Integer
        Public Property NumeroPartida As Integer
        Public Property IdProducto As Integer
        Public Property CodigoProducto As String
        Public Property Kit As Nullable(Of Boolean)
        Public Property Cantidad As Double
        Public Property IdListaPrecio As Integer
        Public Property PrecioLista As Double
        Public Property PrecioPublico As Double
        Public Property IdPromocion As Nullable(Of Integer)
        Public Property CodigoPromocion As String
        ''' <summary>
        ''' The unit amount, total amount and percentage of the discount are independent Doubles, so
        ''' the code that fills them has to keep them consistent.
        ''' </summary>
        Public Property DescuentoMontoUnitario As Double
        Public Property DescuentoMontoTotal As Double
        Public Property DescuentoPorcentaje As Double
        Public Property IEPSMonto As Double
        Public Property IEPSPorcentaje As Double
        Public Property IVAMonto As Double
        Public Property IVAPorcentaje As Double
        Public Property SubtotalAntesDeImpuestos As Double
        Public Property Subtotal As Double
        Public Property IdClaveProdServicio As String
        Public Property IdClaveUnidad As String
        Public Property IdAlmacenTraspaso As String
        ''' <summary>
        ''' These four list-price figures are nullable, unlike the tax and subtotal members above,
        ''' so they can be absent on a line.
        ''' </summary>
        Public Property SubtotalAntesDeImpuestosPrecioLista As Nullable(Of Double)
        Public Property IEPSMontoPrecioLista As Nullable(Of Double)
        Public Property IVAMontoPrecioLista As Nullable(Of Double)
        Public Property SubtotalPrecioLista As Nullable(Of Double)
    End Class
End Namespace
