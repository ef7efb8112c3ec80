' Two property-only classes carry invoice data: FacturaSyncModel holds one full invoice record and
' FacturaVentaSyncModel holds one link row between an invoice and a sale ticket. Neither class has
' logic, constructors or validation attributes, so any checking must happen in the code that fills
' or reads them. Both classes expose an IdFactura string, but nothing here ties the two together.
Imports System.ComponentModel.DataAnnotations

Namespace Models

    ''' <summary>
    ''' Non-nullable Date and Double members that are never assigned keep their defaults
    ''' (Date.MinValue and 0), so a zero here cannot be told apart from a missing value.
    ''' </summary>
    Public Class FacturaSyncModel

        Public Property IdFactura As String
        Public Property Fecha As Date
        ''' <summary>
        ''' FechaTxt is separate from Fecha, and no code keeps them matching. The same holds for the
        ''' other Txt companions of the date properties.
        ''' </summary>
        Public Property FechaTxt As String
        Public Property Folio As String
        Public Property IdTipoFactura As String
        Public Property IdSucursal As String
        Public Property IdStatus As String
        Public Property IdCliente As String
        Public Property IdTipoPagoFiltro As String

        Public Property ReceptorRazonSocial As String
        Public Property ReceptorRFC As String
        Public Property ReceptorRegimenFiscal As String
        Public Property ReceptorIdPais As String
        Public Property ReceptorIdEstado As String
        Public Property ReceptorIdMunicipio As String
        Public Property ReceptorDireccion As String
        Public Property ReceptorNumeroExterior As String
        Public Property ReceptorNumeroInterior As String
        Public Property ReceptorColonia As String
        Public Property ReceptorIdColonia As String
        Public Property ReceptorCodigoPostal As String
        Public Property ReceptorEmail As String
        Public Property ReceptorEmail2 As String
        Public Property ReceptorEmail3 As String
        Public Property ReceptorEmail4 As String
        Public Property ReceptorEmail5 As String

        Public Property Version As Double
        Public Property IdUsoCFDI As String
        Public Property Serie As String
        Public Property TipoDeComprobante As String
        Public Property IdTipoPago As String
        Public Property IdMetodoPago As String
        Public Property IdFormaPago As String
        Public Property IdMoneda As String
        Public Property NoCertificado As String
        Public Property Certificado As String
        Public Property LugarExpedicion As String

        Public Property EmisorRazonSocial As String
        Public Property EmisorRFC As String
        Public Property EmisorRegimenFiscal As String

        Public Property SubTotal As Double
        Public Property Descuento As Double
        Public Property Total As Double
        ''' <summary>
        ''' The tax and stamp figures from here on are Double?, so unlike SubTotal, Descuento and
        ''' Total, a missing value reads as Nothing rather than 0.
        ''' </summary>
        Public Property TotalImpuestosTrasladados As Double?
        Public Property IVATasa As Double?
        Public Property IVAImporte As Double?
        Public Property IEPSTasa As Double?
        Public Property IEPSImporte As Double?

        Public Property TimbreVersion As Double?
        Public Property XMLFile As String
        Public Property UUID As String
        ''' <summary>
        ''' FechaTimbrado is nullable, while Fecha and FechaCreacion are not, so only this date and
        ''' the later edit and sync dates can be absent.
        ''' </summary>
        Public Property FechaTimbrado As Date?
        Public Property FechaTimbradoTxt As String
        Public Property RFCProvCertif As String
        Public Property SelloCFD As String
        Public Property Periodicidad As String
        Public Property Meses As String
        Public Property Año As String

        Public Property AcuseCancelacion As String
        Public Property AcuseConsultaEstatus As String

        Public Property ErrorTimbrado As String

        Public Property SAPDeliveryNoteDocNum As String
        Public Property SAPInvoiceDocNum As String
        Public Property SAPInvoiceDocEntry As String
        Public Property SAPIncomingPaymentDocNum As String

        Public Property FechaCreacion As Date
        Public Property FechaCreacionTxt As String
        Public Property UsuarioCreacion As String
        Public Property FechaEdicion As Date?
        Public Property FechaEdicionTxt As String
        Public Property UsuarioEdicion As String
        ''' <summary>
        ''' Sync, FechaSync and IdSync are independent nullable values, and nothing here requires
        ''' them to be set together.
        ''' </summary>
        Public Property Sync As Boolean?
        Public Property FechaSync As Date?
        Public Property FechaSyncTxt As String
        Public Property IdSync As Integer?

    End Class

    Public Class FacturaVentaSyncModel

        Public Property IdFacturaVenta As String
        Public Property IdFactura As String
        ''' <summary>
        ''' IdVenta is an Integer, unlike the string identifiers around it, so it defaults to 0 when
        ''' unset.
        ''' </summary>
        Public Property IdVenta As Integer
        Public Property Ticket As String
        Public Property IdTipoPagoFiltro As String

    End Class


End Namespace
