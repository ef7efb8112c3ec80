' Two property-only classes describe an online sale and hold no logic, so other code sets and
' reads every value. VentaEnLineaProductosModel carries the sale with nullable amounts, its line
' items, its payments and an Ok and Msg pair. VentaEnLineaTicketModel carries a ticket view of a
' sale with non-nullable amounts, text forms of dates and codes, and two product lists of
' different item types.
Namespace Models
Public Class VentaEnLineaProductosModel

    Public Property IdVenta() As Integer
    ''' <summary>
    ''' Nullable, so a sale without a date stays Nothing instead of DateTime.MinValue.
    ''' </summary>
    Public Property Fecha() As DateTime?
    Public Property IdTipoVenta() As String
    Public Property FechaFormat() As String
    ''' <summary>
    ''' The tax, subtotal and total fields are nullable Double here, so an unset amount stays
    ''' Nothing instead of reading as zero.
    ''' </summary>
    Public Property IEPSMonto() As Double?
    Public Property IEPSPorcentaje() As Double?
    Public Property IVAMonto() As Double?
    Public Property IVAPorcentaje() As Double?
    Public Property SubtotalAntesDeImpuestos() As Double?
    Public Property Total() As Double?
    Public Property IdSucursal() As String
    Public Property Sucursal() As String
    Public Property Cantidad() As Integer
    Public Property Partidas() As Integer
    Public Property IdCarrito() As Integer
    Public Property IdPaypal() As String
    Public Property Municipio() As String
    Public Property Domicilio() As String
    ''' <summary>
    ''' Store coordinates are nullable numbers, while the user coordinates below are kept as
    ''' strings.
    ''' </summary>
    Public Property Latitude() As Double?
    Public Property Longitude() As Double?
    Public Property TipoPedido() As String
    Public Property IdAlmacenOrigen() As String
    Public Property Ticket() As String
    Public Property IdStatus() As String
    Public Property Status() As String
    ''' <summary>
    ''' Whole-number discount; the ticket model keeps the same field as Double.
    ''' </summary>
    Public Property DescuentoMonto() As Integer
    Public Property UserLatitude() As String
    Public Property UserLongitude() As String
    Public Property Cobrado() As Boolean
    Public Property Facturado() As Boolean
    Public Property Uber() As Boolean
    Public Property Didi() As Boolean
    Public Property Rappi() As Boolean
    Public Property Vale() As Boolean
    Public Property IdSucursalCaja() As Integer?
    Public Property SucursalCajaTxt() As String
    Public Property Cajero() As String
    Public Property CajeroTxt() As String
    ''' <summary>
    ''' Both lists are Nothing until assigned, because auto-properties have no initializer.
    ''' </summary>
    Public Property AllPartidas() As List(Of ProductoVentaLineaModel)
    Public Property AllPagos() As List(Of PagoVentaModel)
    Public Property Ok() As Boolean
    Public Property Msg() As String

End Class

Public Class VentaEnLineaTicketModel
    Public Property IdVenta() As Integer
    Public Property Ticket() As String
    Public Property IdTipoVenta() As String
    ''' <summary>
    ''' Not nullable, so an unset date reads as DateTime.MinValue.
    ''' </summary>
    Public Property Fecha() As DateTime
    Public Property FechaTxt() As String
    Public Property FechaTxt2() As String
    Public Property IdStatus() As String
    Public Property IdSucursal() As String
    Public Property SucursalTxt() As String
    Public Property Facturado() As Boolean
    Public Property IdStatusFactura() As String
    Public Property Cobrado() As Boolean
    Public Property Uber() As Boolean
    Public Property Rappi() As Boolean
    Public Property Didi() As Boolean
    Public Property Vale() As Boolean
    Public Property IdTipoPago() As String
    Public Property TipoPagoTxt() As String
    Public Property NombreCliente() As String
    Public Property Domicilio() As String
    Public Property Municipio() As String
    Public Property IdSucursalCaja() As Integer?
    Public Property SucursalCajaTxt() As String
    Public Property Cajero() As String
    Public Property CajeroTxt() As String
    ''' <summary>
    ''' Two product lists with different item types sit side by side, and each is Nothing until
    ''' assigned.
    ''' </summary>
    Public Property Productos() As List(Of CarritoProductoModel)
    Public Property ProductosCarrito() As List(Of ProductoVentaLineaModel)
    Public Property Cantidad As Integer
    Public Property DescuentoMonto As Double
    Public Property IEPSMonto() As Double
    Public Property IEPSPorcentaje() As Double
    Public Property IVAMonto() As Double
    Public Property IVAPorcentaje() As Double
    Public Property SubtotalAntesDeImpuestos() As Double
    Public Property Total() As Double
End Class
End Namespace
