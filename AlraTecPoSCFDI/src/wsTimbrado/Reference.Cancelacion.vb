' Declares two XmlSerializer data shapes for a cancellation reply. cancelacionVital holds an
' overall acuse, error text and status code, plus a run of estatusCancelacion entries. Each entry
' has its own cancelled flag, status, message, uuid and two XML texts. Every property only wraps
' its private field, and the attributes alone decide the XML layout. Option Strict Off lets the
' file rely on late binding and implicit narrowing conversions.
Option Strict Off
Option Explicit On

Namespace wsTimbrado
    
    ''' <summary>
    ''' The XmlType namespace applies to the type itself. Form Unqualified on every property makes
    ''' the child elements carry no namespace, so a reply must match both for the serializer to fill
    ''' these fields.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ws.pcc.vital.com/")>  _
    Public Class cancelacionVital
        
        Private acuseField As String
        
        Private ecArrayField() As estatusCancelacion
        
        Private errorField As String
        
        ''' <summary>
        ''' Being an Integer, a reply without an estatus element leaves 0 here, which cannot be told
        ''' apart from a real status of 0.
        ''' </summary>
        Private estatusField As Integer
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property acuse() As String
            Get
                Return Me.acuseField
            End Get
            Set
                Me.acuseField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Each item is written as its own ecArray element directly under the parent, with no
        ''' wrapping element. IsNullable writes a Nothing item as an empty element marked xsi:nil.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("ecArray", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property ecArray() As estatusCancelacion()
            Get
                Return Me.ecArrayField
            End Get
            Set
                Me.ecArrayField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The square brackets escape Error, a Visual Basic keyword; the XML element name stays
        ''' error.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property [error]() As String
            Get
                Return Me.errorField
            End Get
            Set
                Me.errorField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property estatus() As Integer
            Get
                Return Me.estatusField
            End Get
            Set
                Me.estatusField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Element type of cancelacionVital.ecArray, one instance per entry the reply lists.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ws.pcc.vital.com/")>  _
    Public Class estatusCancelacion
        
        ''' <summary>
        ''' Being a Boolean, a missing cancelado element reads as False, the same as an explicit
        ''' false.
        ''' </summary>
        Private canceladoField As Boolean
        
        Private estatusField As Integer
        
        Private mensajeField As String
        
        Private uuidField As String
        
        Private xmlField As String
        
        Private xmlAcuseField As String
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property cancelado() As Boolean
            Get
                Return Me.canceladoField
            End Get
            Set
                Me.canceladoField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property estatus() As Integer
            Get
                Return Me.estatusField
            End Get
            Set
                Me.estatusField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property mensaje() As String
            Get
                Return Me.mensajeField
            End Get
            Set
                Me.mensajeField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property uuid() As String
            Get
                Return Me.uuidField
            End Get
            Set
                Me.uuidField = value
            End Set
        End Property
        
        ''' <summary>
        ''' xml and xmlAcuse carry XML documents as plain strings. The serializer escapes their
        ''' markup as element text, so a caller gets the text back and must parse it itself, as
        ''' Timbrado.Timbrar does with XDocument.Parse on its own reply.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property xml() As String
            Get
                Return Me.xmlField
            End Get
            Set
                Me.xmlField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property xmlAcuse() As String
            Get
                Return Me.xmlAcuseField
            End Get
            Set
                Me.xmlAcuseField = value
            End Set
        End Property
    End Class
    
End Namespace
