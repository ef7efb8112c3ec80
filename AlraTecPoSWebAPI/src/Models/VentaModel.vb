' Plain data holder for a sale with no logic of its own: every member is an auto-property, so
' nothing here validates values or keeps related fields consistent, and the code that fills it
' decides what each field holds.
Imports AlraTec.PoS.ClassLibrary

Namespace Models
Public Class VentaModel
    Public Property Id As Integer
    Public Property IdVenta As Integer
    Public Property Ticket As String
    Public Property IdTipoVenta As String
    Public Property Fecha As Date
    ''' <summary>
    ''' FechaTxt and FechaTxt2 are separate strings that are not derived from Fecha here, so
    ''' changing Fecha leaves them untouched unless the caller resets them.
    ''' </summary>
    Public Property FechaTxt As String
    Public Property FechaTxt2 As String
    Public Property IdSucursal As String
    Public Property SucursalTxt As String
    Public Property IdAlmacenOrigen As String
    Public Property IdCajaApertura As Integer
    ''' <summary>
    ''' Being nullable, this can hold Nothing, which stays distinct from zero; the same holds for
    ''' IdVale, the two points fields and IdUsuarioWeb.
    ''' </summary>
    Public Property IdCajaCorte As Integer?
    Public Property IdSucursalCaja As Integer
    Public Property SucursalCajaTxt As String
    Public Property Cajero As String
    Public Property CajeroTxt As String
    Public Property IdStatus As String
    Public Property Partidas As Integer
    Public Property Cantidad As Integer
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
    Public Property Uber As Boolean
    Public Property Rappi As Boolean
    Public Property Didi As Boolean
    Public Property PedidoPlataforma As String
    Public Property Vale As Boolean
    Public Property IdVale As Integer?
    ''' <summary>
    ''' None of the list properties has an initializer, so each starts as Nothing and must be
    ''' assigned a list before Add is called on it.
    ''' </summary>
    Public Property AllPartidas As List(Of ProductoVentaModel)
    ''' <summary>
    ''' Pago holds a single PagoModel, separate from the AllPagos and AllPagosOtros lists, and this
    ''' class does not link them.
    ''' </summary>
    Public Property Pago As PagoModel
    Public Property AllPagos As List(Of PagoVentaModel)
    Public Property AllPagosOtros As List(Of PagoVentaModel)
    Public Property PagoMixto As Boolean
    Public Property PagoMixtoTxt As String
    Public Property SAPDeliveryNoteDocNum As String
    Public Property SAPStockTransferDocNum As String
    Public Property SAPInvoiceDocNum As String
    Public Property SAPIncomingPaymentDocNum As String
    Public Property SAPCreditNoteDocNum As String
    Public Property SAPReturnsDocNum As String
    Public Property IdAlmacenTraspaso As String
    Public Property PuntosAcumulados As Integer?
    Public Property PuntosCanjeados As Integer?
    Public Property IdUsuarioWeb As Integer?
    Public Property FolioUsuarioWeb As String
    Public Property NombreUsuarioWeb As String
    Public Property Usuario As UsuarioSaveModel
    Public Property DeviceInfo As DeviceInfoModel
    Public Property Ok As Boolean
    Public Property Msg As String
    Public Property SePuedeCancelar As Boolean
    'Factura de Venta Publico en General
    Public Property AllFacturas As List(Of FacturaVentaModel)
    'S# Ticket 10057 29/04/2021 >> Ajustes e inclusión de campos para Facturas versus Plataforma
    Public Property SubtotalAntesDeImpuestosFacPlataforma As Double?
    ''' <summary>
    ''' These nullable amounts sit beside the non-nullable totals above; Nothing here is distinct
    ''' from 0, and this class never fills them from those totals.
    ''' </summary>
    Public Property DescuentoMontoFacPlataforma As Double?
    Public Property IEPSMontoFacPlataforma As Double?
    Public Property IVAMontoFacPlataforma As Double?
    Public Property IVAPorcentajeFacPlataforma As Double?
    Public Property TotalFacPlataforma As Double?
    'E# Ticket 10057 29/04/2021
End Class
End Namespace
