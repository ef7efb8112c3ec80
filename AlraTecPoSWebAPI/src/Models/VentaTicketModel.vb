' Plain property containers that carry sale data through the API; they hold no logic, so every
' total and text field holds only what the code filling it sets. VentaTicketModel describes one
' sale ticket. VentaPorSucursalModel groups the sales of one branch together with their summed
' amounts. AllVentasSyncModel bundles five lists of sync models into one payload.
Imports AlraTec.PoS.DAL

Namespace Models
    Public Class VentaTicketModel

        Property IdVenta As Integer
        Property Ticket As String
        Property IdTipoVenta As String
        Property Fecha As DateTime
        ''' <summary>
        ''' Fecha keeps the DateTime value, and the text fields hold separately formatted copies;
        ''' nothing here keeps them in step, so whoever changes Fecha must refresh them too.
        ''' </summary>
        Property FechaTxt As String
        Property FechaTxt2 As String
        Property IdStatus As String
        Property IdSucursal As String
        Property SucursalTxt As String
        Property Cajero As String
        Property CajeroTxt As String
        Property IdSucursalCaja As Integer
        Property SucursalCajaTxt As String
        Property IdCajaApertura As Integer
        Property Total As Double
        Property Facturado As Boolean
        Property IdStatusFactura As String
        Property IdFactura As String
        Property IdTipoFactura As String
        Property Cobrado As Boolean
        Property Uber As Boolean
        Property Rappi As Boolean
        Property Didi As Boolean
        Property PedidoPlataforma As String
        Property Vale As Boolean
        Property IdTipoPago As String
        Property TipoPagoTxt As String
        Property IdPromocion As String
        Property PromocionTxt As String
        Property IdTipoTurno As String

        Property SAPDeliveryNoteDocNum As String
        Property SAPInvoiceDocNum As String
        Property SAPIncomingPaymentDocNum As String
        Property SAPStockTransferDocNum As String

        Property FolioUsuarioWeb As String
        Property NombreUsuarioWeb As String

        ''' <summary>
        ''' These are nullable, so a missing points value stays distinct from zero.
        ''' </summary>
        Property PuntosAcumulados As Integer?
        Property PuntosCanjeados As Integer?

        Property Sync As Boolean

    End Class
    Public Class VentaPorSucursalModel

        Property IdSucursal As String
        Property SucursalTxt As String

        Property IdEventoFactura As String

        ''' <summary>
        ''' The initializer gives each instance its own empty list, so items can be added right away
        ''' and instances never share a list.
        ''' </summary>
        Property AllVentas As New List(Of VentaModel)

        Property IdPlataforma As String
        Property ComisionPT As Double
        Property ComisionCV As Double

        Property SubtotalAntesDeImpuestos As Double
        Property DescuentoMonto As Double
        Property IEPSMonto As Double
        Property IEPSPorcentaje As Double
        Property IVAMonto As Double
        Property IVAPorcentaje As Double
        Property Total As Double

        ''' <summary>
        ''' This second set of amounts is kept beside the first; nothing links the two sets, so each
        ''' must be filled on its own.
        ''' </summary>
        Property SubtotalAntesDeImpuestosFacPlataforma As Double
        Property DescuentoMontoFacPlataforma As Double
        Property IEPSMontoFacPlataforma As Double
        Property IVAMontoFacPlataforma As Double
        Property IVAPorcentajeFacPlataforma As Double
        Property TotalFacPlataforma As Double

        Property FechaInicialTxt As String
        Property FechaFinalTxt As String

        Property IdUsoCFDI As String
        Property Periodicidad As String
        Property Meses As String
        Property Año As String

        Property ReceptorEmail As String
        Property ReceptorEmail2 As String
    End Class

    Public Class AllVentasSyncModel

        ''' <summary>
        ''' Each list starts empty for every instance, and no relation between items of different
        ''' lists is enforced here.
        ''' </summary>
        Property AllCajaApertura As New List(Of CajaAperturaSyncModel)
        Property AllCajaCorte As New List(Of CajaCorteSyncModel)
        Property AllVenta As New List(Of VentaSyncModel)
        Property AllVentaPago As New List(Of VentaPagoSyncModel)
        Property AllVentaProducto As New List(Of VentaProductoSyncModel)

    End Class

End Namespace
