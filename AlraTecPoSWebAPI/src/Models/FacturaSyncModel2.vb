' Holds one invoice record as a flat set of mutable properties, each a Get/Set pair over a private
' field with no logic, validation or conversion between them. The members cover identifiers,
' receptor and emisor data, amounts and taxes, stamping results, external document numbers, audit
' and sync markers, and a second set of amounts without commissions. No state is shared between
' instances, and no call order is needed: a caller may set any property in any order and reads
' back exactly the value last stored. Most dates travel as text, so any parsing or formatting
' happens outside this class.
Namespace Models
    ''' <summary>
    ''' No constructor is declared, so Visual Basic supplies a public parameterless one; a new
    ''' instance starts with every String at Nothing, every Double at 0 and every nullable member at
    ''' Nothing. Adding a member means adding both a backing field and its property, since each
    ''' property reads and writes only the field of the matching name.
    ''' </summary>
    Public Class FacturaSyncModel2

#Region "Declaraciones"
        ''' <summary>
        ''' Backing fields for the properties below; they are touched by nothing else in the class,
        ''' so retyping a field requires the same change to the property's type, getter and setter.
        ''' </summary>
        Private _IdFactura As String
        ''' <summary>
        ''' Fields ending in Txt are plain strings; the class neither parses nor checks their
        ''' format, so malformed date text is stored unchanged and only fails wherever some caller
        ''' converts it.
        ''' </summary>
        Private _FechaTxt As String
        Private _Folio As String
        Private _IdTipoFactura As String
        Private _IdSucursal As String
        Private _IdStatus As String
        Private _IdCliente As String
        ''' <summary>
        ''' These three are separate from IdTipoPago and FechaTxt; nothing here links them, so
        ''' setting one never changes or checks the other.
        ''' </summary>
        Private _IdTipoPagoFiltro As String
        Private _FechaInicialTxt As String
        Private _FechaFinalTxt As String
        ''' <summary>
        ''' Receptor fields are stored independently; for example ReceptorIdColonia and
        ''' ReceptorColonia can both be set and may disagree, and no check ties them together.
        ''' </summary>
        Private _ReceptorRazonSocial As String
        Private _ReceptorRFC As String
        Private _ReceptorRegimenFiscal As String
        Private _ReceptorIdPais As String
        Private _ReceptorIdEstado As String
        Private _ReceptorIdMunicipio As String
        Private _ReceptorDireccion As String
        Private _ReceptorNumeroExterior As String
        Private _ReceptorNumeroInterior As String
        Private _ReceptorColonia As String
        Private _ReceptorIdColonia As String
        Private _ReceptorCodigoPostal As String
        ''' <summary>
        ''' Five email slots are independent fields rather than a collection, so code that reads or
        ''' sends them must visit each one; a slot never set stays Nothing.
        ''' </summary>
        Private _ReceptorEmail As String
        Private _ReceptorEmail2 As String
        Private _ReceptorEmail3 As String
        Private _ReceptorEmail4 As String
        Private _ReceptorEmail5 As String
        ''' <summary>
        ''' Version is a non-nullable Double, so an instance never given a value reports 0, which
        ''' cannot be told apart from an explicit 0.
        ''' </summary>
        Private _Version As Double
        Private _IdUsoCFDI As String
        Private _Serie As String
        Private _TipoDeComprobante As String
        Private _IdTipoPago As String
        Private _IdMetodoPago As String
        Private _IdFormaPago As String
        Private _IdMoneda As String
        Private _NoCertificado As String
        Private _Certificado As String
        Private _LugarExpedicion As String
        Private _EmisorRazonSocial As String
        Private _EmisorRFC As String
        Private _EmisorRegimenFiscal As String
        ''' <summary>
        ''' SubTotal, Descuento and Total default to 0 and are never computed from each other; with
        ''' SubTotal 100, Descuento 10 and IVAImporte 14.4 set, Total still reads 0 until it is
        ''' assigned, so any arithmetic relation must be kept by whoever fills the record.
        ''' </summary>
        Private _SubTotal As Double
        Private _Descuento As Double
        Private _Total As Double
        ''' <summary>
        ''' Tax members are Double?, so Nothing means no value was supplied, distinct from 0.
        ''' Reading .Value while empty throws InvalidOperationException; use HasValue or
        ''' GetValueOrDefault before doing arithmetic.
        ''' </summary>
        Private _TotalImpuestosTrasladados As Double?
        Private _IVATasa As Double?
        Private _IVAImporte As Double?
        Private _IEPSTasa As Double?
        Private _IEPSImporte As Double?
        ''' <summary>
        ''' TimbreVersion is nullable while Version is not, so a record can carry a Version of 0
        ''' alongside a TimbreVersion of Nothing.
        ''' </summary>
        Private _TimbreVersion As Double?
        ''' <summary>
        ''' Certificado, XMLFile and SelloCFD are plain strings with no length limit or encoding
        ''' imposed here; their content is whatever the caller assigned.
        ''' </summary>
        Private _XMLFile As String
        Private _UUID As String
        Private _FechaTimbradoTxt As String
        Private _RFCProvCertif As String
        Private _SelloCFD As String
        Private _Periodicidad As String
        Private _Meses As String
        Private _Año As String
        ''' <summary>
        ''' These text fields carry no link to IdStatus; storing an ErrorTimbrado or an acuse does
        ''' not change the status, and clearing one does not clear the others.
        ''' </summary>
        Private _AcuseCancelacion As String
        Private _AcuseConsultaEstatus As String
        Private _ErrorTimbrado As String
        ''' <summary>
        ''' External document numbers, including the DocEntry, are Strings, so comparing them as
        ''' text does not follow numeric order: ordinally "10" sorts before "9" because '1' precedes
        ''' '9'. Convert them to numbers before ordering or range checks.
        ''' </summary>
        Private _SAPDeliveryNoteDocNum As String
        Private _SAPInvoiceDocNum As String
        Private _SAPInvoiceDocEntry As String
        Private _SAPIncomingPaymentDocNum As String
        ''' <summary>
        ''' Audit fields are not filled automatically; the class never reads the clock or the
        ''' current user, so creation and edit values are whatever the caller assigned.
        ''' </summary>
        Private _FechaCreacionTxt As String
        Private _UsuarioCreacion As String
        Private _FechaEdicionTxt As String
        Private _UsuarioEdicion As String
        ''' <summary>
        ''' Sync has three states: True, False and Nothing. In Visual Basic an If condition treats
        ''' Nothing as False, and Not Nothing is still Nothing, so both If Sync and If Not Sync skip
        ''' a record whose Sync was never set.
        ''' </summary>
        Private _Sync As Boolean?
        Private _FechaSyncTxt As String
        ''' <summary>
        ''' IdSync is Integer?, so an unset value is Nothing rather than 0; code that treats 0 as
        ''' "no sync id" will not match an unset record.
        ''' </summary>
        Private _IdSync As Integer?
        ''' <summary>
        ''' Despite their names, these hold Strings, not byte arrays; the class does no encoding or
        ''' decoding, so a caller needing bytes must convert using the same form the producer used.
        ''' </summary>
        Private _XMLAsBytes As String
        Private _PDFAsBytes As String
        Private _IdTipoPlataforma As String
        Private _IdAlmacen As String
        ''' <summary>
        ''' FechaTransferencia is the only member typed as a date, so it compares and sorts
        ''' directly, whereas every Txt field needs conversion first; it is nullable, so an unset
        ''' value is Nothing.
        ''' </summary>
        Private _FechaTransferencia As Date?
        Private _ReferenciaBancaria As String
        Private _IdEventoFactura As String
        Private _FacturaPlataforma As String
        ''' <summary>
        ''' The commission members are stored as given, and the SinComisiones amounts below are
        ''' never derived from them; with Total 116 and ComisionPT 5 set, TotalSinComisiones still
        ''' reads Nothing until it is assigned.
        ''' </summary>
        Private _ComisionPT As Double?
        Private _ComisionCV As Double?
        ''' <summary>
        ''' This second set of amounts is nullable, unlike SubTotal, Descuento and Total, so a
        ''' record can have a Total of 0 while every SinComisiones value is Nothing, or the reverse.
        ''' </summary>
        Private _SubTotalSinComisiones As Double?
        Private _DescuentoSinComisiones As Double?
        Private _IVAImporteSinComisiones As Double?
        Private _IEPSImporteSinComisiones As Double?
        Private _TotalImpuestosTrasladadosSinComisiones As Double?
        Private _TotalSinComisiones As Double?

#End Region

#Region "Propiedades"
        ''' <summary>
        ''' Each property below returns its field unchanged and assigns without checks or change
        ''' notification, so no observer learns when a value changes and any caller may overwrite
        ''' any member at any time.
        ''' </summary>
        Public Property IdFactura As String
            Get
                Return _IdFactura
            End Get
            Set(value As String)
                _IdFactura = value
            End Set
        End Property
        Public Property FechaTxt As String
            Get
                Return _FechaTxt
            End Get
            Set(value As String)
                _FechaTxt = value
            End Set
        End Property
        Public Property Folio As String
            Get
                Return _Folio
            End Get
            Set(value As String)
                _Folio = value
            End Set
        End Property
        Public Property IdTipoFactura As String
            Get
                Return _IdTipoFactura
            End Get
            Set(value As String)
                _IdTipoFactura = value
            End Set
        End Property
        Public Property IdSucursal As String
            Get
                Return _IdSucursal
            End Get
            Set(value As String)
                _IdSucursal = value
            End Set
        End Property
        Public Property IdStatus As String
            Get
                Return _IdStatus
            End Get
            Set(value As String)
                _IdStatus = value
            End Set
        End Property
        Public Property IdCliente As String
            Get
                Return _IdCliente
            End Get
            Set(value As String)
                _IdCliente = value
            End Set
        End Property
        Public Property IdTipoPagoFiltro As String
            Get
                Return _IdTipoPagoFiltro
            End Get
            Set(value As String)
                _IdTipoPagoFiltro = value
            End Set
        End Property
        ''' <summary>
        ''' FechaInicialTxt and FechaFinalTxt are not checked against each other; a start text later
        ''' than the end text is stored as is.
        ''' </summary>
        Public Property FechaInicialTxt As String
            Get
                Return _FechaInicialTxt
            End Get
            Set(value As String)
                _FechaInicialTxt = value
            End Set
        End Property
        Public Property FechaFinalTxt As String
            Get
                Return _FechaFinalTxt
            End Get
            Set(value As String)
                _FechaFinalTxt = value
            End Set
        End Property
        Public Property ReceptorRazonSocial As String
            Get
                Return _ReceptorRazonSocial
            End Get
            Set(value As String)
                _ReceptorRazonSocial = value
            End Set
        End Property
        Public Property ReceptorRFC As String
            Get
                Return _ReceptorRFC
            End Get
            Set(value As String)
                _ReceptorRFC = value
            End Set
        End Property
        Public Property ReceptorRegimenFiscal As String
            Get
                Return _ReceptorRegimenFiscal
            End Get
            Set(value As String)
                _ReceptorRegimenFiscal = value
            End Set
        End Property
        Public Property ReceptorIdPais As String
            Get
                Return _ReceptorIdPais
            End Get
            Set(value As String)
                _ReceptorIdPais = value
            End Set
        End Property
        Public Property ReceptorIdEstado As String
            Get
                Return _ReceptorIdEstado
            End Get
            Set(value As String)
                _ReceptorIdEstado = value
            End Set
        End Property
        Public Property ReceptorIdMunicipio As String
            Get
                Return _ReceptorIdMunicipio
            End Get
            Set(value As String)
                _ReceptorIdMunicipio = value
            End Set
        End Property
        ''' <summary>
        ''' Address parts are separate strings; nothing here assembles them into one address, so
        ''' callers must join Direccion, NumeroExterior, NumeroInterior and Colonia themselves and
        ''' handle any that are Nothing.
        ''' </summary>
        Public Property ReceptorDireccion As String
            Get
                Return _ReceptorDireccion
            End Get
            Set(value As String)
                _ReceptorDireccion = value
            End Set
        End Property
        Public Property ReceptorNumeroExterior As String
            Get
                Return _ReceptorNumeroExterior
            End Get
            Set(value As String)
                _ReceptorNumeroExterior = value
            End Set
        End Property
        Public Property ReceptorNumeroInterior As String
            Get
                Return _ReceptorNumeroInterior
            End Get
            Set(value As String)
                _ReceptorNumeroInterior = value
            End Set
        End Property
        Public Property ReceptorColonia As String
            Get
                Return _ReceptorColonia
            End Get
            Set(value As String)
                _ReceptorColonia = value
            End Set
        End Property
        Public Property ReceptorIdColonia As String
            Get
                Return _ReceptorIdColonia
            End Get
            Set(value As String)
                _ReceptorIdColonia = value
            End Set
        End Property
        Public Property ReceptorCodigoPostal As String
            Get
                Return _ReceptorCodigoPostal
            End Get
            Set(value As String)
                _ReceptorCodigoPostal = value
            End Set
        End Property
        Public Property ReceptorEmail As String
            Get
                Return _ReceptorEmail
            End Get
            Set(value As String)
                _ReceptorEmail = value
            End Set
        End Property
        Public Property ReceptorEmail2 As String
            Get
                Return _ReceptorEmail2
            End Get
            Set(value As String)
                _ReceptorEmail2 = value
            End Set
        End Property
        Public Property ReceptorEmail3 As String
            Get
                Return _ReceptorEmail3
            End Get
            Set(value As String)
                _ReceptorEmail3 = value
            End Set
        End Property
        Public Property ReceptorEmail4 As String
            Get
                Return _ReceptorEmail4
            End Get
            Set(value As String)
                _ReceptorEmail4 = value
            End Set
        End Property
        Public Property ReceptorEmail5 As String
            Get
                Return _ReceptorEmail5
            End Get
            Set(value As String)
                _ReceptorEmail5 = value
            End Set
        End Property
        ''' <summary>
        ''' The setter accepts any Double, including negative values and NaN; there is no range
        ''' check.
        ''' </summary>
        Public Property Version As Double
            Get
                Return _Version
            End Get
            Set(value As Double)
                _Version = value
            End Set
        End Property
        Public Property IdUsoCFDI As String
            Get
                Return _IdUsoCFDI
            End Get
            Set(value As String)
                _IdUsoCFDI = value
            End Set
        End Property
        Public Property Serie As String
            Get
                Return _Serie
            End Get
            Set(value As String)
                _Serie = value
            End Set
        End Property
        Public Property TipoDeComprobante As String
            Get
                Return _TipoDeComprobante
            End Get
            Set(value As String)
                _TipoDeComprobante = value
            End Set
        End Property
        Public Property IdTipoPago As String
            Get
                Return _IdTipoPago
            End Get
            Set(value As String)
                _IdTipoPago = value
            End Set
        End Property
        Public Property IdMetodoPago As String
            Get
                Return _IdMetodoPago
            End Get
            Set(value As String)
                _IdMetodoPago = value
            End Set
        End Property
        Public Property IdFormaPago As String
            Get
                Return _IdFormaPago
            End Get
            Set(value As String)
                _IdFormaPago = value
            End Set
        End Property
        Public Property IdMoneda As String
            Get
                Return _IdMoneda
            End Get
            Set(value As String)
                _IdMoneda = value
            End Set
        End Property
        Public Property NoCertificado As String
            Get
                Return _NoCertificado
            End Get
            Set(value As String)
                _NoCertificado = value
            End Set
        End Property
        Public Property Certificado As String
            Get
                Return _Certificado
            End Get
            Set(value As String)
                _Certificado = value
            End Set
        End Property
        Public Property LugarExpedicion As String
            Get
                Return _LugarExpedicion
            End Get
            Set(value As String)
                _LugarExpedicion = value
            End Set
        End Property
        Public Property EmisorRazonSocial As String
            Get
                Return _EmisorRazonSocial
            End Get
            Set(value As String)
                _EmisorRazonSocial = value
            End Set
        End Property
        Public Property EmisorRFC As String
            Get
                Return _EmisorRFC
            End Get
            Set(value As String)
                _EmisorRFC = value
            End Set
        End Property
        Public Property EmisorRegimenFiscal As String
            Get
                Return _EmisorRegimenFiscal
            End Get
            Set(value As String)
                _EmisorRegimenFiscal = value
            End Set
        End Property
        ''' <summary>
        ''' The amount setters accept any Double, including negatives, and do no rounding, so values
        ''' like 0.1 + 0.2 keep the binary floating-point error of Double exactly as assigned.
        ''' </summary>
        Public Property SubTotal As Double
            Get
                Return _SubTotal
            End Get
            Set(value As Double)
                _SubTotal = value
            End Set
        End Property
        Public Property Descuento As Double
            Get
                Return _Descuento
            End Get
            Set(value As Double)
                _Descuento = value
            End Set
        End Property
        Public Property Total As Double
            Get
                Return _Total
            End Get
            Set(value As Double)
                _Total = value
            End Set
        End Property
        ''' <summary>
        ''' A plain Double assigned here widens implicitly to Double?, and assigning Nothing clears
        ''' the value back to empty rather than to 0.
        ''' </summary>
        Public Property TotalImpuestosTrasladados As Double?
            Get
                Return _TotalImpuestosTrasladados
            End Get
            Set(value As Double?)
                _TotalImpuestosTrasladados = value
            End Set
        End Property
        Public Property IVATasa As Double?
            Get
                Return _IVATasa
            End Get
            Set(value As Double?)
                _IVATasa = value
            End Set
        End Property
        Public Property IVAImporte As Double?
            Get
                Return _IVAImporte
            End Get
            Set(value As Double?)
                _IVAImporte = value
            End Set
        End Property
        Public Property IEPSTasa As Double?
            Get
                Return _IEPSTasa
            End Get
            Set(value As Double?)
                _IEPSTasa = value
            End Set
        End Property
        Public Property IEPSImporte As Double?
            Get
                Return _IEPSImporte
            End Get
            Set(value As Double?)
                _IEPSImporte = value
            End Set
        End Property
        Public Property TimbreVersion As Double?
            Get
                Return _TimbreVersion
            End Get
            Set(value As Double?)
                _TimbreVersion = value
            End Set
        End Property
        Public Property XMLFile As String
            Get
                Return _XMLFile
            End Get
            Set(value As String)
                _XMLFile = value
            End Set
        End Property
        Public Property UUID As String
            Get
                Return _UUID
            End Get
            Set(value As String)
                _UUID = value
            End Set
        End Property
        Public Property FechaTimbradoTxt As String
            Get
                Return _FechaTimbradoTxt
            End Get
            Set(value As String)
                _FechaTimbradoTxt = value
            End Set
        End Property
        Public Property RFCProvCertif As String
            Get
                Return _RFCProvCertif
            End Get
            Set(value As String)
                _RFCProvCertif = value
            End Set
        End Property
        Public Property SelloCFD As String
            Get
                Return _SelloCFD
            End Get
            Set(value As String)
                _SelloCFD = value
            End Set
        End Property
        Public Property Periodicidad As String
            Get
                Return _Periodicidad
            End Get
            Set(value As String)
                _Periodicidad = value
            End Set
        End Property
        Public Property Meses As String
            Get
                Return _Meses
            End Get
            Set(value As String)
                _Meses = value
            End Set
        End Property
        ''' <summary>
        ''' The property name contains the character ñ; any code that looks it up by name as a
        ''' string must use the same character to match.
        ''' </summary>
        Public Property Año As String
            Get
                Return _Año
            End Get
            Set(value As String)
                _Año = value
            End Set
        End Property
        Public Property AcuseCancelacion As String
            Get
                Return _AcuseCancelacion
            End Get
            Set(value As String)
                _AcuseCancelacion = value
            End Set
        End Property
        Public Property AcuseConsultaEstatus As String
            Get
                Return _AcuseConsultaEstatus
            End Get
            Set(value As String)
                _AcuseConsultaEstatus = value
            End Set
        End Property
        Public Property ErrorTimbrado As String
            Get
                Return _ErrorTimbrado
            End Get
            Set(value As String)
                _ErrorTimbrado = value
            End Set
        End Property
        Public Property SAPDeliveryNoteDocNum As String
            Get
                Return _SAPDeliveryNoteDocNum
            End Get
            Set(value As String)
                _SAPDeliveryNoteDocNum = value
            End Set
        End Property
        Public Property SAPInvoiceDocNum As String
            Get
                Return _SAPInvoiceDocNum
            End Get
            Set(value As String)
                _SAPInvoiceDocNum = value
            End Set
        End Property
        Public Property SAPInvoiceDocEntry As String
            Get
                Return _SAPInvoiceDocEntry
            End Get
            Set(value As String)
                _SAPInvoiceDocEntry = value
            End Set
        End Property
        Public Property SAPIncomingPaymentDocNum As String
            Get
                Return _SAPIncomingPaymentDocNum
            End Get
            Set(value As String)
                _SAPIncomingPaymentDocNum = value
            End Set
        End Property
        Public Property FechaCreacionTxt As String
            Get
                Return _FechaCreacionTxt
            End Get
            Set(value As String)
                _FechaCreacionTxt = value
            End Set
        End Property
        Public Property UsuarioCreacion As String
            Get
                Return _UsuarioCreacion
            End Get
            Set(value As String)
                _UsuarioCreacion = value
            End Set
        End Property
        Public Property FechaEdicionTxt As String
            Get
                Return _FechaEdicionTxt
            End Get
            Set(value As String)
                _FechaEdicionTxt = value
            End Set
        End Property
        Public Property UsuarioEdicion As String
            Get
                Return _UsuarioEdicion
            End Get
            Set(value As String)
                _UsuarioEdicion = value
            End Set
        End Property
        ''' <summary>
        ''' Assigning Nothing resets Sync to its unset state; given the If behaviour noted on its
        ''' field, a record reset this way is skipped by both True and False checks.
        ''' </summary>
        Public Property Sync As Boolean?
            Get
                Return _Sync
            End Get
            Set(value As Boolean?)
                _Sync = value
            End Set
        End Property
        Public Property FechaSyncTxt As String
            Get
                Return _FechaSyncTxt
            End Get
            Set(value As String)
                _FechaSyncTxt = value
            End Set
        End Property
        Public Property IdSync As Integer?
            Get
                Return _IdSync
            End Get
            Set(value As Integer?)
                _IdSync = value
            End Set
        End Property
        ''' <summary>
        ''' The getter returns the same String instance that was stored; since .NET strings are
        ''' immutable, a caller cannot change the stored content through it.
        ''' </summary>
        Public Property XMLAsBytes As String
            Get
                Return _XMLAsBytes
            End Get
            Set(value As String)
                _XMLAsBytes = value
            End Set
        End Property
        Public Property PDFAsBytes As String
            Get
                Return _PDFAsBytes
            End Get
            Set(value As String)
                _PDFAsBytes = value
            End Set
        End Property
        Public Property IdTipoPlataforma As String
            Get
                Return _IdTipoPlataforma
            End Get
            Set(value As String)
                _IdTipoPlataforma = value
            End Set
        End Property
        Public Property IdAlmacen As String
            Get
                Return _IdAlmacen
            End Get
            Set(value As String)
                _IdAlmacen = value
            End Set
        End Property
        ''' <summary>
        ''' A Date assigned here is stored as given; any time-of-day part it carries stays in the
        ''' value.
        ''' </summary>
        Public Property FechaTransferencia As Date?
            Get
                Return _FechaTransferencia
            End Get
            Set(value As Date?)
                _FechaTransferencia = value
            End Set
        End Property
        Public Property ReferenciaBancaria As String
            Get
                Return _ReferenciaBancaria
            End Get
            Set(value As String)
                _ReferenciaBancaria = value
            End Set
        End Property
        Public Property IdEventoFactura As String
            Get
                Return _IdEventoFactura
            End Get
            Set(value As String)
                _IdEventoFactura = value
            End Set
        End Property
        Public Property FacturaPlataforma As String
            Get
                Return _FacturaPlataforma
            End Get
            Set(value As String)
                _FacturaPlataforma = value
            End Set
        End Property
        Public Property ComisionPT As Double?
            Get
                Return _ComisionPT
            End Get
            Set(value As Double?)
                _ComisionPT = value
            End Set
        End Property
        Public Property ComisionCV As Double?
            Get
                Return _ComisionCV
            End Get
            Set(value As Double?)
                _ComisionCV = value
            End Set
        End Property
        ''' <summary>
        ''' Like the other SinComisiones members, this setter stores any Double or Nothing, and no
        ''' other property reads it.
        ''' </summary>
        Public Property SubTotalSinComisiones As Double?
            Get
                Return _SubTotalSinComisiones
            End Get
            Set(value As Double?)
                _SubTotalSinComisiones = value
            End Set
        End Property
        Public Property DescuentoSinComisiones As Double?
            Get
                Return _DescuentoSinComisiones
            End Get
            Set(value As Double?)
                _DescuentoSinComisiones = value
            End Set
        End Property
        Public Property IVAImporteSinComisiones As Double?
            Get
                Return _IVAImporteSinComisiones
            End Get
            Set(value As Double?)
                _IVAImporteSinComisiones = value
            End Set
        End Property
        Public Property IEPSImporteSinComisiones As Double?
            Get
                Return _IEPSImporteSinComisiones
            End Get
            Set(value As Double?)
                _IEPSImporteSinComisiones = value
            End Set
        End Property
        Public Property TotalImpuestosTrasladadosSinComisiones As Double?
            Get
                Return _TotalImpuestosTrasladadosSinComisiones
            End Get
            Set(value As Double?)
                _TotalImpuestosTrasladadosSinComisiones = value
            End Set
        End Property
        ''' <summary>
        ''' TotalSinComisiones is stored independently of Total and of the commission members;
        ''' nothing recalculates it when they change.
        ''' </summary>
        Public Property TotalSinComisiones As Double?
            Get
                Return _TotalSinComisiones
            End Get
            Set(value As Double?)
                _TotalSinComisiones = value
            End Set
        End Property

#End Region

    End Class
End Namespace
