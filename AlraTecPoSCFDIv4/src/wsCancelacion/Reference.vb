' Defines the XML message types and async completion arguments used by a SOAP client for invoice
' cancellation. facturaCancelaRequest carries one invoice's cancellation data out to the service.
' Replies come back as respuestaCancelacion, respuestaAceptoRechazo, respuestaPeticionesPendientes
' or respuestaConsultaRelacionados, which nest facturaCancela, folioAceptoRechazo and uuidRelacion
' records in arrays. XmlSerializer maps each public property to a child element of the same name,
' so property names and their casing form the wire contract. Each CompletedEventArgs class wraps
' the object array from an async call and returns its first element as the typed reply, after
' rethrowing any error or cancellation.
Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsCancelacion
    
    ''' <summary>
    ''' Holds one invoice's cancellation input. Every member is a String, so values go on the wire
    ''' exactly as the caller formats them, and nothing here pads, rounds or validates them.
    ''' XmlSerializer omits the element for any property left as Nothing rather than sending an
    ''' empty element.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.4084.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ws.pcc.vital.com/")>  _
    Public Class facturaCancelaRequest
        
        ''' <summary>
        ''' The backing fields hold values exactly as they were set. XmlSerializer reads and writes
        ''' only the public properties, so these field names never reach the XML.
        ''' </summary>
        Private folioSustitucionField As String
        
        Private motivoField As String
        
        Private rfcEmisorField As String
        
        Private rfcReceptorField As String
        
        Private totalField As String
        
        Private uuidField As String
        
        ''' <summary>
        ''' Form Unqualified writes the child element in no namespace, even though the enclosing
        ''' type is namespaced. Changing Form would move every element into the type's namespace,
        ''' and the service would no longer match them.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property folioSustitucion() As String
            Get
                Return Me.folioSustitucionField
            End Get
            Set
                Me.folioSustitucionField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property motivo() As String
            Get
                Return Me.motivoField
            End Get
            Set
                Me.motivoField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property rfcEmisor() As String
            Get
                Return Me.rfcEmisorField
            End Get
            Set
                Me.rfcEmisorField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property rfcReceptor() As String
            Get
                Return Me.rfcReceptorField
            End Get
            Set
                Me.rfcReceptorField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Sent as text with no numeric handling. A caller that sets "1160.00" sends "1160.00", and
        ''' one that sets "1160" sends "1160", so the caller chooses the decimal format.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property total() As String
            Get
                Return Me.totalField
            End Get
            Set
                Me.totalField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Serialized as a lowercase "uuid" element, while the reply records use "UUID". XML names
        ''' are case-sensitive, so the two cannot be swapped.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property uuid() As String
            Get
                Return Me.uuidField
            End Get
            Set
                Me.uuidField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' A related-invoice record. One instance is created for each hijos or padres element in a
    ''' respuestaConsultaRelacionados reply.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.4084.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ws.pcc.vital.com/")>  _
    Public Class uuidRelacion
        
        Private rfcEmisorField As String
        
        Private rfcReceptorField As String
        
        Private uUIDField As String
        
        ''' <summary>
        ''' Has its own backing field and maps to its own "_rfcReceptor" element. Values in
        ''' rfcReceptor and _rfcReceptor are stored and serialized independently, so reading one
        ''' never returns what was set on the other.
        ''' </summary>
        Private _rfcReceptorField As String
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property rfcEmisor() As String
            Get
                Return Me.rfcEmisorField
            End Get
            Set
                Me.rfcEmisorField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property rfcReceptor() As String
            Get
                Return Me.rfcReceptorField
            End Get
            Set
                Me.rfcReceptorField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The element name is the property name "UUID", in uppercase, even though the backing
        ''' field starts with a lowercase letter.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property UUID() As String
            Get
                Return Me.uUIDField
            End Get
            Set
                Me.uUIDField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property _rfcReceptor() As String
            Get
                Return Me._rfcReceptorField
            End Get
            Set
                Me._rfcReceptorField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' The reply to a related-invoice query. It carries the queried UUID, request and result status
    ''' strings, a binary acknowledgement, and the parent and child relations as separate arrays.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.4084.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ws.pcc.vital.com/")>  _
    Public Class respuestaConsultaRelacionados
        
        Private acuseConsultaField() As Byte
        
        Private estatusPeticionField As String
        
        Private hijosField() As uuidRelacion
        
        Private padresField() As uuidRelacion
        
        Private resultadoField As String
        
        Private uUIDConsultadoField As String
        
        ''' <summary>
        ''' With DataType base64Binary, XmlSerializer decodes the element text into bytes on read
        ''' and encodes the bytes on write. Every four base64 characters yield three bytes.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, DataType:="base64Binary")>  _
        Public Property acuseConsulta() As Byte()
            Get
                Return Me.acuseConsultaField
            End Get
            Set
                Me.acuseConsultaField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property estatusPeticion() As String
            Get
                Return Me.estatusPeticionField
            End Get
            Set
                Me.estatusPeticionField = value
            End Set
        End Property
        
        ''' <summary>
        ''' An element name given on an array with no XmlArray attribute makes each item a repeated
        ''' sibling "hijos" element with no wrapper element. Because IsNullable is true, an item
        ''' sent as xsi:nil becomes a Nothing entry, and a Nothing entry is written as a nil element
        ''' rather than skipped.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("hijos", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property hijos() As uuidRelacion()
            Get
                Return Me.hijosField
            End Get
            Set
                Me.hijosField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Follows the same repeated-element and nil rules as hijos, but fills a separate array
        ''' from the "padres" elements.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("padres", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property padres() As uuidRelacion()
            Get
                Return Me.padresField
            End Get
            Set
                Me.padresField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property resultado() As String
            Get
                Return Me.resultadoField
            End Get
            Set
                Me.resultadoField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property UUIDConsultado() As String
            Get
                Return Me.uUIDConsultadoField
            End Get
            Set
                Me.uUIDConsultadoField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' The reply to an accept-or-reject request. It carries a binary acknowledgement, an error
    ''' string and one folioAceptoRechazo per folio reported.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.4084.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ws.pcc.vital.com/")>  _
    Public Class respuestaAceptoRechazo
        
        Private acuseCancelacionField() As Byte
        
        Private errorField As String
        
        Private foliosCancelacionField() As folioAceptoRechazo
        
        ''' <summary>
        ''' Decoded from base64 text into raw bytes. The property returns the stored array itself,
        ''' so changing its contents changes what this object holds.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, DataType:="base64Binary")>  _
        Public Property acuseCancelacion() As Byte()
            Get
                Return Me.acuseCancelacionField
            End Get
            Set
                Me.acuseCancelacionField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The brackets escape the VB keyword Error. The property and its element are still named
        ''' "error" on the wire.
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
        
        ''' <summary>
        ''' Each folio arrives as a repeated "foliosCancelacion" element directly under the reply. A
        ''' nil element yields a Nothing entry in the array.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("foliosCancelacion", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property foliosCancelacion() As folioAceptoRechazo()
            Get
                Return Me.foliosCancelacionField
            End Get
            Set
                Me.foliosCancelacionField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Pairs a UUID with its status as two plain strings. No value is parsed or checked here, so
    ''' callers compare the status text directly.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.4084.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ws.pcc.vital.com/")>  _
    Public Class folioAceptoRechazo
        
        Private estatusUUIDField As String
        
        Private uUIDField As String
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property estatusUUID() As String
            Get
                Return Me.estatusUUIDField
            End Get
            Set
                Me.estatusUUIDField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property UUID() As String
            Get
                Return Me.uUIDField
            End Get
            Set
                Me.uUIDField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' The reply listing pending requests. It carries a binary acknowledgement, an error string and
    ''' the UUIDs as a string array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.4084.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ws.pcc.vital.com/")>  _
    Public Class respuestaPeticionesPendientes
        
        Private acusePeticionesPendientesField() As Byte
        
        Private errorField As String
        
        Private uuidField() As String
        
        ''' <summary>
        ''' Decoded from base64 on read, like the other acknowledgement properties. Any further
        ''' interpretation of the bytes is left to callers.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, DataType:="base64Binary")>  _
        Public Property acusePeticionesPendientes() As Byte()
            Get
                Return Me.acusePeticionesPendientesField
            End Get
            Set
                Me.acusePeticionesPendientesField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property [error]() As String
            Get
                Return Me.errorField
            End Get
            Set
                Me.errorField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Each pending UUID is a separate repeated "uuid" element. Three such elements produce an
        ''' array of length 3, and a nil element yields a Nothing string in its slot.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("uuid", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property uuid() As String()
            Get
                Return Me.uuidField
            End Get
            Set
                Me.uuidField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' A per-UUID status record returned inside respuestaCancelacion.estatusUuids. Every member is
    ''' a String, including esCancelable and codigoEstatus, so flags and codes reach callers as text
    ''' that this class never parses.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.4084.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ws.pcc.vital.com/")>  _
    Public Class facturaCancela
        
        ''' <summary>
        ''' acuseCancela and acuseConsultaEstatus are plain strings, unlike the byte-array
        ''' acknowledgements in other replies. Their text is kept exactly as received.
        ''' </summary>
        Private acuseCancelaField As String
        
        Private acuseConsultaEstatusField As String
        
        Private codigoEstatusField As String
        
        Private esCancelableField As String
        
        Private estadoField As String
        
        Private estatusCancelacionField As String
        
        Private estatusVitalPCCField As String
        
        Private uuidField As String
        
        ''' <summary>
        ''' Maps to an "nError" element. The capital E is significant, because XML element names are
        ''' case-sensitive.
        ''' </summary>
        Private nErrorField As String
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property acuseCancela() As String
            Get
                Return Me.acuseCancelaField
            End Get
            Set
                Me.acuseCancelaField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property acuseConsultaEstatus() As String
            Get
                Return Me.acuseConsultaEstatusField
            End Get
            Set
                Me.acuseConsultaEstatusField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property codigoEstatus() As String
            Get
                Return Me.codigoEstatusField
            End Get
            Set
                Me.codigoEstatusField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property esCancelable() As String
            Get
                Return Me.esCancelableField
            End Get
            Set
                Me.esCancelableField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property estado() As String
            Get
                Return Me.estadoField
            End Get
            Set
                Me.estadoField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property estatusCancelacion() As String
            Get
                Return Me.estatusCancelacionField
            End Get
            Set
                Me.estatusCancelacionField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property estatusVitalPCC() As String
            Get
                Return Me.estatusVitalPCCField
            End Get
            Set
                Me.estatusVitalPCCField = value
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
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property nError() As String
            Get
                Return Me.nErrorField
            End Get
            Set
                Me.nErrorField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' The reply type shared by five of the completion argument classes below. It holds the
    ''' acknowledgement text, a message, a validity flag, an error string and one facturaCancela for
    ''' each UUID.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.4084.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ws.pcc.vital.com/")>  _
    Public Class respuestaCancelacion
        
        Private acuseField As String
        
        Private estatusUuidsField() As facturaCancela
        
        Private mensajeField As String
        
        ''' <summary>
        ''' Boolean is a value type, so it starts as False. A reply that omits "valido" leaves it
        ''' False, which cannot be told apart from an explicit false. On read, XmlSerializer accepts
        ''' the xs:boolean forms "true", "false", "1" and "0".
        ''' </summary>
        Private validoField As Boolean
        
        Private nErrorField As String
        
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
        ''' Each UUID status is a repeated "estatusUuids" element directly under the reply. A nil
        ''' element yields a Nothing entry, so callers walking the array should expect Nothing
        ''' items.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("estatusUuids", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=true)>  _
        Public Property estatusUuids() As facturaCancela()
            Get
                Return Me.estatusUuidsField
            End Get
            Set
                Me.estatusUuidsField = value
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
        
        ''' <summary>
        ''' Always written, because a Boolean has no Nothing state. An object that was never set
        ''' serializes as "false".
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property valido() As Boolean
            Get
                Return Me.validoField
            End Get
            Set
                Me.validoField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property nError() As String
            Get
                Return Me.nErrorField
            End Get
            Set
                Me.nErrorField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Delivered when an async cancellation call completes. It exposes the typed reply through
    ''' Result, while Error, Cancelled and UserState come from AsyncCompletedEventArgs.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class cancelarComprobantesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the return values of the async invocation. Only index 0, the reply object, is ever
        ''' read.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' The constructor is Friend, so only code in this assembly can create these arguments. It
        ''' passes the exception, cancellation flag and user state to the base class so that the
        ''' inherited properties report them.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As respuestaCancelacion
            Get
                ' RaiseExceptionIfNecessary throws InvalidOperationException if the call was
                ' cancelled. If the call failed, it throws TargetInvocationException wrapping
                ' Error. Reading Result after a failed call therefore throws instead of returning
                ' Nothing, so handlers should check Error and Cancelled first.
                Me.RaiseExceptionIfNecessary
                ' CType passes a Nothing reply through as Nothing, and an object of another type
                ' raises InvalidCastException. An empty results array raises
                ' IndexOutOfRangeException at index 0.
                Return CType(Me.results(0),respuestaCancelacion)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Has the same shape as the class above and also yields a respuestaCancelacion. Only the call
    ''' it is raised for differs.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class consultarEstatusCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Like the other Result properties, this one rethrows a stored error or cancellation
        ''' before it casts the first result.
        ''' </summary>
        Public ReadOnly Property Result() As respuestaCancelacion
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),respuestaCancelacion)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Another completion argument whose Result is a respuestaCancelacion. Its rethrow and cast
    ''' rules match those of the classes above.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class cancelarComprobantesSocioCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As respuestaCancelacion
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),respuestaCancelacion)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' The only completion argument that returns respuestaPeticionesPendientes. A handler casting
    ''' Result to respuestaCancelacion would fail to compile, because the property is typed.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class obtenerPeticionesPendientesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As respuestaPeticionesPendientes
            Get
                Me.RaiseExceptionIfNecessary
                ' If results(0) holds a different reply type, this cast throws
                ' InvalidCastException. The check happens when Result is read, not when the event
                ' is raised.
                Return CType(Me.results(0),respuestaPeticionesPendientes)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Returns respuestaAceptoRechazo, the reply that carries per-folio status entries.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class aceptarRechazarSolicitudCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As respuestaAceptoRechazo
            Get
                Me.RaiseExceptionIfNecessary
                ' Reached only when the call neither failed nor was cancelled, because the line
                ' above throws in both of those cases.
                Return CType(Me.results(0),respuestaAceptoRechazo)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Returns respuestaConsultaRelacionados, with the parent and child relations in separate
    ''' arrays.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class consultaCfdiRelacionadosCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As respuestaConsultaRelacionados
            Get
                Me.RaiseExceptionIfNecessary
                ' The reply's hijos and padres arrays may contain Nothing entries, as described on
                ' those properties.
                Return CType(Me.results(0),respuestaConsultaRelacionados)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Another respuestaCancelacion completion argument. Its Error, Cancelled and UserState values
    ''' come straight from the constructor arguments.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class consultaEstatusSATCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As respuestaCancelacion
            Get
                ' A handler that reads Result twice after a failure gets an exception on each
                ' read, because the check is repeated on every access.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),respuestaCancelacion)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' The last of the five completion argument classes that return respuestaCancelacion. Its
    ''' constructor and Result follow the same pattern as the classes above.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class consultarEstatusSocioCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As respuestaCancelacion
            Get
                ' Reading Result rethrows the stored error or cancellation first. The valido flag
                ' on the returned reply is False whenever the service omitted it.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),respuestaCancelacion)
            End Get
        End Property
    End Class
    
End Namespace
