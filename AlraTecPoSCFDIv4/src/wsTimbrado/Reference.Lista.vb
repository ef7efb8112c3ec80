' Declares two XmlSerializer data shapes. respuestaTimbradoLista pairs a success flag with a flat
' run of respuestaTimbrado entries. objetoTimbrar holds three strings that pair a CFDI's XML with
' e-mail addresses and additional data. Each property wraps its private field, and the attributes
' fix the XML: types in the service's namespace, child elements unqualified.
Option Strict Off
Option Explicit On

Namespace wsTimbrado
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.4084.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ws.pcc.vital.com/")>  _
    Public Class respuestaTimbradoLista
        
        ''' <summary>
        ''' exito defaults to False, so a reply that lacks this element reads as a failure.
        ''' </summary>
        Private exitoField As Boolean
        
        Private loteField() As respuestaTimbrado
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property exito() As Boolean
            Get
                Return Me.exitoField
            End Get
            Set
                Me.exitoField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Entries appear as repeated lote elements with no wrapping element. IsNullable writes a
        ''' Nothing entry as an element marked xsi:nil.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("lote", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property lote() As respuestaTimbrado()
            Get
                Return Me.loteField
            End Get
            Set
                Me.loteField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' By name, its three fields match the values Timbrado.Timbrar passes one by one to
    ''' timbrarComprobanteCorreo: the CFDI XML, the comma-separated addresses from
    ''' InfAdicionalCorreos, and the InfAdicional text built by Timbrado.Serializar.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.4084.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ws.pcc.vital.com/")>  _
    Public Class objetoTimbrar
        
        Private correosField As String
        
        ''' <summary>
        ''' Like xml, this holds a whole XML document as a string, so its markup is escaped as
        ''' element text when sent.
        ''' </summary>
        Private infAdicionalField As String
        
        Private xmlField As String
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property correos() As String
            Get
                Return Me.correosField
            End Get
            Set
                Me.correosField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property infAdicional() As String
            Get
                Return Me.infAdicionalField
            End Get
            Set
                Me.infAdicionalField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property xml() As String
            Get
                Return Me.xmlField
            End Get
            Set
                Me.xmlField = value
            End Set
        End Property
    End Class
    
End Namespace
