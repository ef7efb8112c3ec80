' Holds one sale's data as a property bag with no behavior: amounts and taxes, branch and order
' identifiers, delivery location, status flags, device and server details, and cart fields
' repeated with a Car suffix. The nested Carrito object and the AllCarritoProductos list carry
' cart details next to those flat fields. Nullable value types stay Nothing when unset, while
' plain Integer and Boolean members default to 0 and False.
Namespace Models

Public Class VentaEnLineaModel

#Region "HEADER"

    Public Property Id As Integer?
    Public Property IdVenta As Integer?
    Public Property Fecha As DateTime?
    Public Property IdTipoVenta As String


    ''' <summary>
    ''' FechaFormat is a separate string, and nothing in this class keeps it in step with Fecha.
    ''' </summary>
    Public Property FechaFormat As String

    ''' <summary>
    ''' Amounts are Double?, so they carry binary floating-point rounding, and nothing here checks
    ''' that Total equals the subtotal plus the taxes.
    ''' </summary>
    Public Property IEPSMonto As Double?
    Public Property IEPSPorcentaje As Double?
    Public Property IVAMonto As Double?
    Public Property IVAPorcentaje As Double?
    Public Property SubtotalAntesDeImpuestos As Double?
    Public Property Total As Double?


    ' ********* PARA CONSULTAS ANTERIORES***********
    Public Property IdSucursal As String
    Public Property Sucursal As String
    Public Property Cantidad As Integer?
    Public Property Partidas As Integer?
    ' **********************

    Public Property IdCarrito As Integer?
    Public Property IdPaypal As String
    Public Property Municipio As String
    Public Property Domicilio As String
    Public Property Latitude As Double?
    Public Property Longitude As Double?

    Public Property IdTipoPedido As String
    Public Property IdAlmacenOrigen As String
    Public Property Ticket As String
    Public Property IdStatus As String
    Public Property Status As String

    ''' <summary>
    ''' DescuentoMonto is Integer, unlike the Double? amounts, so it holds no fractions and reads 0
    ''' when unset.
    ''' </summary>
    Public Property DescuentoMonto As Integer
    ''' <summary>
    ''' These coordinates are strings, while Latitude, Longitude, DeviceLat and DeviceLng are
    ''' Double?, so any conversion between them happens outside this class.
    ''' </summary>
    Public Property UserLatitude As String
    Public Property UserLongitude As String
    Public Property Cobrado As Boolean
    Public Property Facturado As Boolean
    Public Property Uber As Boolean
    Public Property Didi As Boolean
    Public Property Rappi As Boolean
    Public Property Vale As Boolean

    Public Property Carrito As CarritoModel

    ''' <summary>
    ''' The list is created with each instance, so items can be added without a null check unless
    ''' the property is later set to Nothing.
    ''' </summary>
    Public Property AllCarritoProductos As New List(Of CarritoProductoModel)


    Public Property StatusWeb As String
    Public Property IdStatusVentaWeb As String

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

    Public Property MotivoCancelacion As String
    Public Property NombreCliente As String
    Public Property UsuarioCreacion As String
    Public Property FechaCreacion As Date?

#End Region

#Region "CARRITO"

    ''' <summary>
    ''' IdCarritoCar is a plain Integer that reads 0 when unset, unlike the nullable IdCarrito, and
    ''' nothing here links the two.
    ''' </summary>
    Public Property IdCarritoCar As Integer
    Public Property IdTipoPedidoCar As String
    Public Property FechaCar As Date?
    Public Property StatusCar As Integer?
    Public Property IdSucursalCar As String
    Public Property FechaCreacionCar As DateTime?
    Public Property FechaEdicionCar As DateTime?
    Public Property DeviceUUIDCar As String
    Public Property TokenCar As String


#End Region


End Class

End Namespace
