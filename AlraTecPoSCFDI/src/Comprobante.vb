Imports System.Xml.Serialization

' CFDI 3.3 (namespace http://www.sat.gob.mx/cfd/3) with the members the invoicing code fills.
' Values are strings, written exactly as the caller formats them; an unset one is left out.
' Elements are declared in the order the SAT schema requires.

<XmlRoot([Namespace]:=Comprobante.Cfd, IsNullable:=False), XmlType([Namespace]:=Comprobante.Cfd)>
Public Class Comprobante
    ''' <summary>
    ''' Every XmlRoot and XmlType in this file names this constant, and CFDI.Timbrar binds it to the
    ''' prefix cfdi. The root therefore comes out as cfdi:Comprobante, and changing the value moves
    ''' every element of the document into another namespace.
    ''' </summary>
    Friend Const Cfd As String = "http://www.sat.gob.mx/cfd/3"

    ''' <summary>
    ''' XmlSerializer writes child elements in declaration order. When there are no related CFDIs,
    ''' Emisor becomes the first element written, with nothing in front of it.
    ''' </summary>
    Public Property CfdiRelacionados As ComprobanteCfdiRelacionados
    Public Property Emisor As ComprobanteEmisor
    Public Property Receptor As ComprobanteReceptor
    ''' <summary>
    ''' This is written as a cfdi:Conceptos wrapper holding one cfdi:Concepto per array entry.
    ''' Because IsNullable is False, a Nothing entry is skipped rather than written as a nil
    ''' element.
    ''' </summary>
    <XmlArrayItem("Concepto", IsNullable:=False)> Public Property Conceptos As ComprobanteConcepto()
    Public Property Impuestos As ComprobanteImpuestos

    ''' <summary>
    ''' XmlAttribute members default to unqualified form, so they carry no namespace prefix. Nothing
    ''' leaves the attribute out, while an empty string still writes it with no value.
    ''' </summary>
    <XmlAttribute> Public Property Version As String
    <XmlAttribute> Public Property Serie As String
    <XmlAttribute> Public Property Folio As String
    <XmlAttribute> Public Property Fecha As String
    <XmlAttribute> Public Property FormaPago As String
    <XmlAttribute> Public Property CondicionesDePago As String
    <XmlAttribute> Public Property SubTotal As String
    <XmlAttribute> Public Property Descuento As String
    <XmlAttribute> Public Property Moneda As String
    <XmlAttribute> Public Property Total As String
    <XmlAttribute> Public Property TipoDeComprobante As String
    <XmlAttribute> Public Property MetodoPago As String
    <XmlAttribute> Public Property LugarExpedicion As String
End Class

<XmlType([Namespace]:=Comprobante.Cfd)>
Public Class ComprobanteCfdiRelacionados
    ''' <summary>
    ''' XmlElement on an array repeats cfdi:CfdiRelacionado directly inside CfdiRelacionados with no
    ''' wrapper, unlike Conceptos and Traslados, which use XmlArrayItem and get one.
    ''' </summary>
    <XmlElement("CfdiRelacionado")> Public Property CfdiRelacionado As ComprobanteCfdiRelacionadosCfdiRelacionado()
    <XmlAttribute> Public Property TipoRelacion As String
End Class

<XmlType([Namespace]:=Comprobante.Cfd)>
Public Class ComprobanteCfdiRelacionadosCfdiRelacionado
    ''' <summary>
    ''' Each entry names one related stamped CFDI by its UUID. The type of relation is given once,
    ''' on the parent's TipoRelacion, and covers every entry.
    ''' </summary>
    <XmlAttribute> Public Property UUID As String
End Class

<XmlType([Namespace]:=Comprobante.Cfd)>
Public Class ComprobanteEmisor
    <XmlAttribute> Public Property Rfc As String
    <XmlAttribute> Public Property Nombre As String
    <XmlAttribute> Public Property RegimenFiscal As String
End Class

<XmlType([Namespace]:=Comprobante.Cfd)>
Public Class ComprobanteReceptor
    <XmlAttribute> Public Property Rfc As String
    <XmlAttribute> Public Property Nombre As String
    <XmlAttribute> Public Property UsoCFDI As String
End Class

<XmlType([Namespace]:=Comprobante.Cfd)>
Public Class ComprobanteConcepto
    ''' <summary>
    ''' These are per-line taxes. Nothing in this model sums them or checks them against the
    ''' Comprobante-level Impuestos, so whoever fills both keeps them consistent.
    ''' </summary>
    Public Property Impuestos As ComprobanteConceptoImpuestos

    <XmlAttribute> Public Property ClaveProdServ As String
    <XmlAttribute> Public Property NoIdentificacion As String
    <XmlAttribute> Public Property Cantidad As String
    <XmlAttribute> Public Property ClaveUnidad As String
    <XmlAttribute> Public Property Unidad As String
    <XmlAttribute> Public Property Descripcion As String
    <XmlAttribute> Public Property ValorUnitario As String
    <XmlAttribute> Public Property Importe As String
    <XmlAttribute> Public Property Descuento As String
End Class

<XmlType([Namespace]:=Comprobante.Cfd)>
Public Class ComprobanteConceptoImpuestos
    ''' <summary>
    ''' This uses the same wrapper pattern as Conceptos: a cfdi:Traslados element around repeated
    ''' cfdi:Traslado items, and Nothing entries are skipped.
    ''' </summary>
    <XmlArrayItem("Traslado", IsNullable:=False)> Public Property Traslados As ComprobanteConceptoImpuestosTraslado()
End Class

<XmlType([Namespace]:=Comprobante.Cfd)>
Public Class ComprobanteConceptoImpuestosTraslado
    <XmlAttribute> Public Property Base As String
    <XmlAttribute> Public Property Impuesto As String
    <XmlAttribute> Public Property TipoFactor As String
    <XmlAttribute> Public Property TasaOCuota As String
    <XmlAttribute> Public Property Importe As String
End Class

<XmlType([Namespace]:=Comprobante.Cfd)>
Public Class ComprobanteImpuestos
    ''' <summary>
    ''' These are the invoice-wide totals. TotalImpuestosTrasladados is a string like every other
    ''' value here, so its rounding and decimal format are whatever the caller wrote.
    ''' </summary>
    <XmlArrayItem("Traslado", IsNullable:=False)> Public Property Traslados As ComprobanteImpuestosTraslado()
    <XmlAttribute> Public Property TotalImpuestosTrasladados As String
End Class

<XmlType([Namespace]:=Comprobante.Cfd)>
Public Class ComprobanteImpuestosTraslado
    <XmlAttribute> Public Property Impuesto As String
    <XmlAttribute> Public Property TipoFactor As String
    <XmlAttribute> Public Property TasaOCuota As String
    <XmlAttribute> Public Property Importe As String
End Class
