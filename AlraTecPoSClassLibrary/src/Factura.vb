''' <summary>
''' Holds one invoice record as plain data: identifiers, dates, issuer and receiver details, amounts
''' and taxes, stamping results, sync fields and external document references, plus object
''' references to related records and a collection of FacturaVenta items. The class has no logic
''' beyond its constructor, which gives the collection an empty HashSet so code can add items
''' without first checking for Nothing.
''' </summary>
Public Class Factura
    Public Sub New()
        ' A new Factura therefore never starts with Nothing here. HashSet ignores an added item
        ' that is equal to one already present, using FacturaVenta's own equality.
        Me.FacturaVenta = New HashSet(Of FacturaVenta)()
    End Sub

    Public Property IdFactura As String
    Public Property IdTipoFactura As String
    ''' <summary>
    ''' Non-nullable, so a Fecha that was never assigned reads as Date.MinValue rather than Nothing,
    ''' unlike the nullable dates that follow.
    ''' </summary>
    Public Property Fecha As Date
    Public Property Folio As String
    Public Property IdSucursal As String
    ''' <summary>
    ''' Nothing means no date range was given. Nothing in this class checks that FechaInicial comes
    ''' before FechaFinal.
    ''' </summary>
    Public Property FechaInicial As Date?
    Public Property FechaFinal As Date?
    Public Property IdStatus As String
    Public Property IdCliente As String
    Public Property ReceptorRazonSocial As String
    Public Property ReceptorRFC As String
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
    ''' <summary>
    ''' Defaults to 0 when unset.
    ''' </summary>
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
    ''' <summary>
    ''' Stored values only. Total is not computed from SubTotal, Descuento and the tax fields, so
    ''' callers must keep them consistent. An unset amount reads as 0.
    ''' </summary>
    Public Property SubTotal As Double
    Public Property Descuento As Double
    Public Property Total As Double
    ''' <summary>
    ''' Nullable, so an absent tax can be told apart from a tax of 0. Nothing here fills these from
    ''' the rates.
    ''' </summary>
    Public Property TotalImpuestosTrasladados As Double?
    Public Property IVATasa As Double?
    Public Property IVAImporte As Double?
    Public Property IEPSTasa As Double?
    Public Property IEPSImporte As Double?
    ''' <summary>
    ''' Stamping results stay Nothing until set. ErrorTimbrado is a separate field, so a record can
    ''' hold both an error text and a UUID at once.
    ''' </summary>
    Public Property TimbreVersion As Double?
    Public Property XMLFile As String
    Public Property UUID As String
    Public Property FechaTimbrado As Date?
    Public Property RFCProvCertif As String
    Public Property SelloCFD As String
    Public Property AcuseCancelacion As String
    Public Property AcuseConsultaEstatus As String
    Public Property ErrorTimbrado As String
    Public Property FechaCreacion As Date
    Public Property UsuarioCreacion As String
    Public Property FechaEdicion As Date?
    Public Property UsuarioEdicion As String
    ''' <summary>
    ''' Three states: Nothing, True or False. Code reading it must handle Nothing, not just True or
    ''' False.
    ''' </summary>
    Public Property Sync As Boolean?
    Public Property FechaSync As Date?
    Public Property IdSync As Int32?
    Public Property IdTipoPagoFiltro As String
    ''' <summary>
    ''' Each external document is kept as three separate strings (entry, number, message), and none
    ''' is required here.
    ''' </summary>
    Public Property SAPDeliveryNoteDocEntry As String
    Public Property SAPDeliveryNoteDocNum As String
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
    Public Property IdTipoPlataforma As String
    Public Property IdAlmacen As String
    Public Property FechaTransferencia As Date?
    Public Property ReferenciaBancaria As String
    Public Property ReceptorRegimenFiscal As String
    Public Property Periodicidad As String
    Public Property Meses As String
    Public Property Año As String
    Public Property IdEventoFactura As String
    ''' <summary>
    ''' Commission amounts, alongside paired SinComisiones fields. This class does not derive one
    ''' set from the other, so both must be assigned explicitly.
    ''' </summary>
    Public Property ComisionPT As Double?
    Public Property ComisionCV As Double?
    Public Property SubTotalSinComisiones As Double?
    Public Property DescuentoSinComisiones As Double?
    Public Property IVAImporteSinComisiones As Double?
    Public Property IEPSImporteSinComisiones As Double?
    Public Property TotalImpuestosTrasladadosSinComisiones As Double?
    Public Property TotalSinComisiones As Double?

    ''' <summary>
    ''' Overridable lets a derived type replace these getters and setters. This class never assigns
    ''' them, so each reads as Nothing until set.
    ''' </summary>
    Public Overridable Property Almacen As Almacen
    Public Overridable Property Cliente As Cliente
    Public Overridable Property CodigoPostal As CodigoPostal
    Public Overridable Property Colonia As Colonia
    Public Overridable Property Estado As Estado
    Public Overridable Property Municipio As Municipio
    Public Overridable Property Pais As Pais
    Public Overridable Property SATFormaPago As SATFormaPago
    Public Overridable Property SATMeses As SATMeses
    Public Overridable Property SATMetodoPago As SATMetodoPago
    Public Overridable Property SATMoneda As SATMoneda
    Public Overridable Property SATPeriodicidad As SATPeriodicidad
    Public Overridable Property SATRegimenFiscal As SATRegimenFiscal
    Public Overridable Property SATUsoCFDI As SATUsoCFDI
    Public Overridable Property Status As Status
    Public Overridable Property Sucursal As Sucursal
    Public Overridable Property TipoFactura As TipoFactura
    Public Overridable Property TipoPago As TipoPago
    Public Overridable Property TipoPlataforma As TipoPlataforma
    ''' <summary>
    ''' The public setter allows replacing the HashSet from the constructor with any ICollection, or
    ''' with Nothing.
    ''' </summary>
    Public Overridable Property FacturaVenta As ICollection(Of FacturaVenta)
End Class
