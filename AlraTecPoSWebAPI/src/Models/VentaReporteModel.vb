' Holds one row of sales report data as plain auto-implemented properties with no logic, so
' whatever fills it decides every value. Sale details, product line, counts, prices, discounts,
' taxes, external document numbers, payment amounts and points all sit in one flat class. Unset
' members keep their type defaults: Nothing for strings and zero for numbers.
Namespace Models
''' <summary>
''' No member is computed from another, so pairs such as Fecha and FechaTxt, or Subtotal and Total,
''' agree only if the filling code keeps them in step.
''' </summary>
Public Class VentaReporteModel

    Public Property IdVenta As Integer
    Public Property Ticket As String
    Public Property Fecha As Date
    Public Property FechaTxt As String
    ''' <summary>
    ''' Apart from IdVenta, identifiers are strings, so comparing or sorting them follows text
    ''' rules, not numeric ones.
    ''' </summary>
    Public Property IdSucursal As String
    Public Property SucursalTxt As String
    Public Property CajaTxt As String
    Public Property CajeroTxt As String
    Public Property IdStatus As String
    Public Property StatusTxt As String
    Public Property TipoPagoTxt As String
    Public Property IdFactura As String
    Public Property StatusFacturaTxt As String
    Public Property TipoFacturaTxt As String
    Public Property IdTipoFactura As String

    Public Property CodigoProducto As String
    Public Property ProductoTxt As String
    Public Property IdCategoria As String
    Public Property CategoriaTxt As String
    Public Property SegmentoTxt As String

    Public Property Cantidad As Integer
    Public Property CantidadPasteles As Integer
    Public Property CantidadPays As Integer
    ''' <summary>
    ''' Kilos are fractional, unlike the whole-number counts above.
    ''' </summary>
    Public Property CantidadKilos As Double

    Public Property ClientesAtendidos As Integer
    Public Property TicketPromedio As Double
    Public Property TotalFacturacionCliente As Double
    Public Property TotalFacturacionGlobal As Double
    Public Property TotalFacturacionPendiente As Double
    Public Property TotalApps As Double

    Public Property PrecioLista As Double
    Public Property PrecioPublico As Double
    Public Property PrecioPlataforma As Double

    Public Property PromocionTxt As String
    Public Property DescuentoPorcentaje As Double
    Public Property DescuentoMontoUnitario As Double
    Public Property DescuentoMontoTotal As Double
    Public Property DescuentoMonto As Double
    Public Property IEPSPorcentaje As Double
    Public Property IEPSMonto As Double
    Public Property IVAPorcentaje As Double
    Public Property IVAMonto As Double
    Public Property SubtotalAntesDeImpuestos As Double
    Public Property Subtotal As Double
    Public Property Total As Double

    Public Property SAPDeliveryNoteDocNum As String
    Public Property SAPInvoiceDocNum As String
    Public Property SAPIncomingPaymentDocNum As String
    Public Property SAPCreditNoteDocNum As String
    Public Property SAPReturnsDocNum As String
    Public Property SAPStockTransferDocNum As String

    Public Property IdAlmacenTraspaso As String

    ''' <summary>
    ''' This and VentaPagoCount are nullable, so a missing value stays Nothing instead of reading as
    ''' zero; check HasValue before reading Value.
    ''' </summary>
    Public Property SubtotalPrecioLista As Double?

    Public Property VentaPagoCount As Integer?
    Public Property Plataforma As String
    Public Property Efectivo As Double
    Public Property TD As Double
    Public Property TC As Double
    Public Property Uber As Double
    Public Property Didi As Double
    Public Property Rappi As Double
    Public Property UsuarioWeb As String

    Public Property PuntosAcumulados As Integer
    Public Property PuntosCanjeados As Integer
    Public Property OrdenCategoria As Integer

End Class
End Namespace
