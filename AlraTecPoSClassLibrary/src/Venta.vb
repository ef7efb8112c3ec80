''' <summary>
''' Holds one sale record as plain auto-implemented properties with no logic: identifiers, amounts,
''' channel flags, device and server details, audit stamps, sync state, external document references
''' and web-order data, then references to related objects. Nothing in the class computes or checks
''' a value, so totals, percentages and flags stay exactly as the caller assigns them. Nullable
''' types mark values that may be absent, while unset non-nullable numbers, Booleans and dates read
''' as zero, False and the minimum date. The three collection properties start as empty sets, so
''' items can be added to a new instance without a null check.
''' </summary>
Public Class Venta
    Public Property IdVenta As Integer
    Public Property Fecha As Date
    Public Property IdTipoVenta As String
    Public Property IdSucursal As String
    Public Property IdAlmacenOrigen As String
    Public Property IdCajaApertura As Integer?
    Public Property IdCajaCorte As Integer?
    Public Property IdSucursalCaja As Integer?
    Public Property Cajero As String
    Public Property Ticket As String
    Public Property IdStatus As String
    ''' <summary>
    ''' Partidas and Cantidad are stored counts that are never derived from VentaProducto here, so
    ''' the caller keeps them in step with the line items.
    ''' </summary>
    Public Property Partidas As Integer
    Public Property Cantidad As Integer
    ''' <summary>
    ''' No relation among discount, tax, subtotal and total is enforced; for example, setting Total
    ''' to 116 leaves SubtotalAntesDeImpuestos and IVAMonto unchanged.
    ''' </summary>
    Public Property DescuentoMonto As Double
    Public Property IEPSMonto As Double
    Public Property IEPSPorcentaje As Double
    Public Property IVAMonto As Double
    Public Property IVAPorcentaje As Double
    Public Property SubtotalAntesDeImpuestos As Double
    Public Property Total As Double
    Public Property Facturado As Boolean
    Public Property Cobrado As Boolean
    ''' <summary>
    ''' The channel flags are independent Booleans, so several can be True at once and nothing here
    ''' picks one.
    ''' </summary>
    Public Property Uber As Boolean
    Public Property Rappi As Boolean
    Public Property Didi As Boolean
    Public Property Vale As Boolean
    ''' <summary>
    ''' IdVale is separate from the Vale flag, and the class does not require one to be set when the
    ''' other is.
    ''' </summary>
    Public Property IdVale As Integer?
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
    Public Property UsuarioCreacion As String
    Public Property FechaEdicion As Date?
    Public Property UsuarioEdicion As String
    ''' <summary>
    ''' All three sync values are nullable, so a record that was never set reads Nothing rather than
    ''' False or zero, and callers must handle Nothing apart from False.
    ''' </summary>
    Public Property Sync As Boolean?
    Public Property FechaSync As Date?
    Public Property IdSync As Integer?
    Public Property IdStatusFactura As String
    ''' <summary>
    ''' Each external document keeps its entry, number and message as strings, so numeric references
    ''' are stored as text and read Nothing until assigned.
    ''' </summary>
    Public Property SAPDeliveryNoteDocNum As String
    Public Property SAPDeliveryNoteDocEntry As String
    Public Property SAPDeliveryNoteMsg As String
    Public Property SAPInvoiceDocEntry As String
    Public Property SAPInvoiceDocNum As String
    Public Property SAPInvoiceMsg As String
    Public Property SAPIncomingPaymentDocEntry As String
    Public Property SAPIncomingPaymentDocNum As String
    Public Property SAPIncomingPaymentMsg As String
    Public Property SAPCreditNoteDocEntry As String
    Public Property SAPCreditNoteDocNum As String
    Public Property SAPCreditNoteMsg As String
    Public Property SAPReturnsDocEntry As String
    Public Property SAPReturnsDocNum As String
    Public Property SAPReturnsMsg As String
    Public Property IdAlmacenTraspaso As String
    Public Property SAPStockTransferDocEntry As String
    Public Property SAPStockTransferDocNum As String
    Public Property SAPStockTransferMsg As String
    Public Property SAPStockTransferCancelDocEntry As String
    Public Property SAPStockTransferCancelDocNum As String
    Public Property SAPStockTransferCancelMsg As String
    Public Property PedidoPlataforma As String
    Public Property Ventaweb As Boolean?
    Public Property IdCarrito As Integer?
    Public Property IdPayPal As String
    Public Property IdTipoPedido As String
    Public Property Domicilio As String
    Public Property UserLatitude As Double?
    Public Property UserLongitude As Double?
    Public Property Municipio As String
    Public Property IdStatusVentaWeb As String
    Public Property MotivoCancelacion As String
    Public Property NombreCliente As String
    Public Property IdUsuarioWeb As Integer?
    Public Property FolioUsuarioWeb As String
    Public Property PuntosAcumulados As Integer?
    Public Property PuntosCanjeados As Integer?
    ''' <summary>
    ''' The with-commission and without-commission figures are independent nullable values, and none
    ''' is computed from ComisionPT, ComisionCV or the base amounts.
    ''' </summary>
    Public Property ComisionPT As Double?
    Public Property ComisionCV As Double?
    Public Property SubTotalConComisiones As Double?
    Public Property DescuentoConComisiones As Double?
    Public Property IVAImporteConComisiones As Double?
    Public Property IEPSImporteConComisiones As Double?
    Public Property TotalImpuestosTrasladadosConComisiones As Double?
    Public Property TotalConComisiones As Double?
    Public Property SubTotalSinComisiones As Double?
    Public Property DescuentoSinComisiones As Double?
    Public Property IVAImporteSinComisiones As Double?
    Public Property IEPSImporteSinComisiones As Double?
    Public Property TotalImpuestosTrasladadosSinComisiones As Double?
    Public Property TotalSinComisiones As Double?
    ''' <summary>
    ''' Navigation references do not track the Id properties: assigning Almacen changes neither
    ''' IdAlmacenOrigen nor IdAlmacenTraspaso. Almacen and Almacen1 share a type, so this class does
    ''' not fix which id each one matches.
    ''' </summary>
    Public Overridable Property Almacen As Almacen
    Public Overridable Property Almacen1 As Almacen
    Public Overridable Property CajaApertura As CajaApertura
    Public Overridable Property CajaCorte As CajaCorte
    Public Overridable Property Carrito As Carrito
    Public Overridable Property FacturaVenta As ICollection(Of FacturaVenta) = New HashSet(Of FacturaVenta)
    ''' <summary>
    ''' Status and Status1 share a type and are not linked to IdStatus or IdStatusFactura by any
    ''' code here.
    ''' </summary>
    Public Overridable Property Status As Status
    Public Overridable Property Status1 As Status
    Public Overridable Property Sucursal As Sucursal
    Public Overridable Property SucursalCaja As SucursalCaja
    Public Overridable Property TipoVenta As TipoVenta
    ''' <summary>
    ''' Each instance gets its own empty HashSet, and an item the set already holds is not added
    ''' again, as judged by the element type's equality. Assigning Nothing to the property drops the
    ''' empty-set default.
    ''' </summary>
    Public Overridable Property VentaPago As ICollection(Of VentaPago) = New HashSet(Of VentaPago)
    Public Overridable Property VentaProducto As ICollection(Of VentaProducto) = New HashSet(Of VentaProducto)
End Class
