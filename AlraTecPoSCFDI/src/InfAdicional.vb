Imports System.Xml.Serialization

' The PAC's additional data for the printed invoice and its e-mail. AlraTecPoSCFDIv4 compiles this
' file too, so each library has its own copy of these classes in its root namespace.

''' <summary>
''' Sent to the PAC with the CFDI as XML (root InfAdicional, no namespace, values as attributes).
''' </summary>
Public Class InfAdicional
    Public Property DomicilioEmisor As InfAdicionalDomicilioEmisor
    Public Property DomicilioReceptor As InfAdicionalDomicilioReceptor
    Public Property Venta As InfAdicionalVenta
    Public Property Correos As InfAdicionalCorreos
End Class

Public MustInherit Class InfAdicionalDomicilio
    <XmlAttribute> Public Property calle As String
    <XmlAttribute> Public Property noExterior As String
    <XmlAttribute> Public Property colonia As String
    <XmlAttribute> Public Property municipio As String
    <XmlAttribute> Public Property estado As String
    <XmlAttribute> Public Property pais As String
    <XmlAttribute> Public Property codigoPostal As String
End Class

Public Class InfAdicionalDomicilioEmisor
    Inherits InfAdicionalDomicilio
End Class

Public Class InfAdicionalDomicilioReceptor
    Inherits InfAdicionalDomicilio
End Class

Public Class InfAdicionalVenta
    <XmlAttribute> Public Property NoCliente As String
    <XmlAttribute> Public Property Notas As String
    <XmlAttribute> Public Property Idpdf As String
    <XmlAttribute> Public Property OC As String
    <XmlAttribute> Public Property Vencimiento As String
    <XmlAttribute> Public Property ExpedidoEn As String
End Class

''' <summary>
''' correos: the addresses the PAC mails the stamped invoice to (comma separated); Leyenda: the
''' body of that e-mail.
''' </summary>
Public Class InfAdicionalCorreos
    <XmlAttribute> Public Property correos As String
    <XmlAttribute> Public Property Leyenda As String
End Class
