' Holds one invoice record as a flat set of auto-implemented properties with no validation or
' behaviour, so every rule about which fields are filled comes from the code that reads and writes
' it. Many dates appear both as a typed value and as two separate text properties, money and rate
' fields are nullable Doubles, and a nested list carries related sale records. The same object
' also carries Ok and Msg, so one instance can hold both record data and the outcome of an
' operation.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
Namespace Models
Public Class FacturaModel
    Public Property IdFactura As String
    Public Property Folio As String
    Public Property IdTipoFactura As String
    ''' <summary>
    ''' Fecha is a non-nullable Date, so an unset value reads as Date.MinValue rather than Nothing,
    ''' unlike FechaInicial and FechaFinal, which can be Nothing.
    ''' </summary>
    Public Property Fecha As Date
    ''' <summary>
    ''' The text variants are independent strings; nothing here keeps them in step with Fecha, so
    ''' code that changes the Date must update them itself.
    ''' </summary>
    Public Property FechaTxt As String
    Public Property FechaTxt2 As String
    Public Property FechaInicial As Date?
    Public Property FechaInicialTxt As String
    Public Property FechaInicialTxt2 As String
    Public Property FechaFinal As Date?
    Public Property FechaFinalTxt As String
    Public Property FechaFinalTxt2 As String
    Public Property IdSucursal As String
    Public Property SucursalTxt As String
    Public Property IdStatus As String
    Public Property StatusTxt As String
    Public Property IdTipoPagoFiltro As String
    Public Property TipoPagoFiltroTxt As String
    Public Property IdCliente As String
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
    Public Property Version As String
    Public Property IdUsoCFDI As String
    Public Property Serie As String
    Public Property TipoDeComprobante As String
    Public Property IdTipoPago As String
    Public Property IdMetodoPago As String
    Public Property IdMoneda As String
    Public Property NoCertificado As String
    Public Property Certificado As String
    Public Property LugarExpedicion As String
    Public Property EmisorRazonSocial As String
    Public Property EmisorRFC As String
    Public Property EmisorRegimenFiscal As String
    ''' <summary>
    ''' Amounts are Double? so Nothing can be told apart from zero; being binary floating point,
    ''' sums such as SubTotal plus IVAImporte may not compare exactly equal to Total.
    ''' </summary>
    Public Property SubTotal As Double?
    Public Property Total As Double?
    Public Property TotalImpuestosTrasladados As Double?
    Public Property IVATasa As Double?
    Public Property IVAImporte As Double?
    Public Property IEPSTasa As Double?
    Public Property IEPSImporte As Double?
    Public Property TimbreVersion As Double?
    Public Property XMLFile As String
    Public Property UUID As String
    Public Property FechaTimbrado As Date?
    Public Property RFCProvCertif As String
    Public Property SelloCFD As String
    Public Property AcuseCancelacion As String
    Public Property AcuseConsultaEstatus As String
    Public Property ErrorTimbrado As String
    Public Property Periodicidad As String
    Public Property Meses As String
    Public Property Año As String
    Public Property SAPDeliveryNoteDocNum As String
    Public Property SAPInvoiceDocNum As String
    Public Property SAPIncomingPaymentDocNum As String
    Public Property SAPCreditNoteDocNum As String
    Public Property SAPReturnsDocNum As String
    ''' <summary>
    ''' FechaCreacion is non-nullable while FechaEdicion is nullable, so a record that was never
    ''' edited can leave FechaEdicion as Nothing.
    ''' </summary>
    Public Property FechaCreacion As Date
    Public Property UsuarioCreacion As String
    Public Property FechaEdicion As Date?
    Public Property UsuarioEdicion As String
    Public Property Sync As Boolean?
    Public Property FechaSync As Date?
    Public Property IdSync As Integer?
    ''' <summary>
    ''' Ok is a plain Boolean that defaults to False, so a new instance reads as unsuccessful until
    ''' code sets it, and Msg starts as Nothing.
    ''' </summary>
    Public Property Ok As Boolean
    Public Property Msg As String
    Public Property IdTipoPlataforma As String
    Public Property IdPlataforma As String
    Public Property NombrePlataforma As String
    Public Property FechaTransferencia As Date?
    Public Property FechaTransferenciaTxt As String
    Public Property FechaTransferenciaTxt2 As String
    Public Property ReferenciaBancaria As String
    Public Property FacturaPlataforma As String
    Public Property ComisionPT As Double?
    Public Property ComisionCV As Double?
    Public Property SubTotalSinComisiones As Double?
    Public Property DescuentoSinComisiones As Double?
    Public Property IVAImporteSinComisiones As Double?
    Public Property IEPSImporteSinComisiones As Double?
    Public Property TotalImpuestosTrasladadosSinComisiones As Double?
    Public Property TotalSinComisiones As Double?
    ''' <summary>
    ''' AllVentas has no initializer and is Nothing on a new instance, so a caller must assign a
    ''' list before adding items or looping over it.
    ''' </summary>
    Public Property AllVentas As List(Of FacturaVentaModel)
End Class
End Namespace
