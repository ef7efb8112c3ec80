' Wraps a remote SOAP endpoint as a typed client, so callers can send comprobante XML, text bytes
' or batches for timbrado, request cancellations, and get typed replies back.
' WSTimbradoRFCImpService derives from SoapHttpClientProtocol. Each operation has a blocking
' method that calls Invoke and casts the first result. Each also has two Async overloads that call
' InvokeAsync and route completion through a cached callback into a public Completed event. The
' shadowed Url and UseDefaultCredentials share one flag, so credentials switched on automatically
' for a localhost endpoint are switched off again when the URL moves elsewhere, unless a caller
' set them. respuestaTimbrado, respuestaTimbradoLista and objetoTimbrar are the XML-serialized
' shapes exchanged with the service.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsTimbrado
    
    ''' <summary>
    ''' The binding name and namespace here, together with RequestNamespace and ResponseNamespace on
    ''' each method, fix the element names written to the wire, so changing any of them changes
    ''' every request and reply.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="WSTimbradoRFCImpPortBinding", [Namespace]:="http://ws.pcc.vital.com/")>  _
    Public Class WSTimbradoRFCImpService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Holds one completion callback per operation. Each is created on the first Async call of
        ''' its operation and reused afterwards, and only InvokeAsync reads it.
        ''' </summary>
        Private timbrarComprobanteSocioOperationCompleted As System.Threading.SendOrPostCallback
        
        Private cancelarComprobantesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private timbrarComprobanteCorreoOperationCompleted As System.Threading.SendOrPostCallback
        
        Private timbrarComprobanteSelloOperationCompleted As System.Threading.SendOrPostCallback
        
        Private timbrarComprobanteMasivoOperationCompleted As System.Threading.SendOrPostCallback
        
        Private timbrarComprobanteTxtOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Becomes True once a caller assigns UseDefaultCredentials through the shadowing property,
        ''' or when the constructor finds a non-local URL. While it is False, the Url setter may
        ''' still turn default credentials off.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' The endpoint address comes from application settings. Assigning Me.Url runs the
        ''' shadowing setter, but the base URL is still unset at that moment.
        ''' IsLocalFileSystemWebService therefore returns False for it, and nothing is cleared.
        ''' </summary>
        Public Sub New()
            MyBase.New
            Me.Url = My.MySettings.Default.AlraTec_PoS_CFDI_wsTimbrado_WSTimbradoRFCImpService
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' Going through the shadowing setter marks the value as explicit, so the flag must
                ' be reset on the next line. Swapping the two lines would mean the automatic
                ' credentials are never undone. Example: a localhost URL on port 8080 ends with
                ' default credentials on and the flag False.
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' Any other URL, such as localhost on port 80 or a remote host, leaves credentials
                ' untouched but sets the flag. Later Url changes then never alter
                ' UseDefaultCredentials.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows the base Url so that changing the endpoint can undo credentials the constructor
        ''' enabled only because the old address was local.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' All three conditions must hold: the current address is local, no caller has set
                ' credentials, and the new address is not local. Example: moving from localhost on
                ' port 8080 to a remote host clears default credentials, while moving to another
                ' localhost port of 1024 or above keeps them.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property directly so the explicit flag stays False. A later
                    ' move back to localhost will therefore not turn credentials on again.
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Any assignment, even of the current value, marks credentials as the caller's choice.
        ''' After that, the Url setter no longer changes them.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' Raised once for each finished Async call of the matching operation. It carries the raw
        ''' results, any error, the cancellation flag and the caller's userState.
        ''' </summary>
        Public Event timbrarComprobanteSocioCompleted As timbrarComprobanteSocioCompletedEventHandler
        
        Public Event cancelarComprobantesCompleted As cancelarComprobantesCompletedEventHandler
        
        Public Event timbrarComprobanteCorreoCompleted As timbrarComprobanteCorreoCompletedEventHandler
        
        Public Event timbrarComprobanteSelloCompleted As timbrarComprobanteSelloCompletedEventHandler
        
        Public Event timbrarComprobanteMasivoCompleted As timbrarComprobanteMasivoCompletedEventHandler
        
        Public Event timbrarComprobanteTxtCompleted As timbrarComprobanteTxtCompletedEventHandler
        
        ''' <summary>
        ''' RPC style with literal use. Invoke maps the object array positionally onto this method's
        ''' parameters, so the array order must match the signature. The reply's "return" element
        ''' arrives as results(0), and a SOAP fault surfaces as an exception thrown from Invoke.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://ws.pcc.vital.com/", ResponseNamespace:="http://ws.pcc.vital.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal)>  _
        Public Function timbrarComprobanteSocio(ByVal xml As String, ByVal ws_usuario As String, ByVal ws_password As String) As <System.Xml.Serialization.XmlElementAttribute("return")> respuestaTimbrado
            Dim results() As Object = Me.Invoke("timbrarComprobanteSocio", New Object() {xml, ws_usuario, ws_password})
            Return CType(results(0),respuestaTimbrado)
        End Function
        
        ''' <summary>
        ''' Shorthand that passes userState as Nothing. Completion is reported only through
        ''' timbrarComprobanteSocioCompleted.
        ''' </summary>
        Public Overloads Sub timbrarComprobanteSocioAsync(ByVal xml As String, ByVal ws_usuario As String, ByVal ws_password As String)
            Me.timbrarComprobanteSocioAsync(xml, ws_usuario, ws_password, Nothing)
        End Sub
        
        ''' <summary>
        ''' Returns without waiting for the reply. userState comes back unchanged in the event
        ''' arguments and is the key that CancelAsync uses to find this call.
        ''' </summary>
        Public Overloads Sub timbrarComprobanteSocioAsync(ByVal xml As String, ByVal ws_usuario As String, ByVal ws_password As String, ByVal userState As Object)
            ' Creating the delegate lazily keeps a single instance for every call of this
            ' operation.
            If (Me.timbrarComprobanteSocioOperationCompleted Is Nothing) Then
                Me.timbrarComprobanteSocioOperationCompleted = AddressOf Me.OntimbrarComprobanteSocioOperationCompleted
            End If
            Me.InvokeAsync("timbrarComprobanteSocio", New Object() {xml, ws_usuario, ws_password}, Me.timbrarComprobanteSocioOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs when InvokeAsync finishes. The test reads the event's hidden backing field, so with
        ''' no subscribers the reply, including any error, is dropped without notice.
        ''' </summary>
        Private Sub OntimbrarComprobanteSocioOperationCompleted(ByVal arg As Object)
            If (Not (Me.timbrarComprobanteSocioCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The Results array, Error and Cancelled are passed along as received, so each
                ' subscriber decides how to treat a failed or cancelled call.
                RaiseEvent timbrarComprobanteSocioCompleted(Me, New timbrarComprobanteSocioCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' uuid() is written as a run of unqualified "item" elements, and an empty array sends
        ''' none. certificado and llave travel as plain strings in the same request.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://ws.pcc.vital.com/", ResponseNamespace:="http://ws.pcc.vital.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal)>  _
        Public Function cancelarComprobantes(ByVal rfc As String, ByVal ws_usuario As String, ByVal ws_password As String, <System.Xml.Serialization.XmlArrayItemAttribute("item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal uuid() As String, ByVal certificado As String, ByVal llave As String) As <System.Xml.Serialization.XmlElementAttribute("return")> cancelacionVital
            ' The reply's "return" element is cast to cancelacionVital; a different element type
            ' would make this cast throw.
            Dim results() As Object = Me.Invoke("cancelarComprobantes", New Object() {rfc, ws_usuario, ws_password, uuid, certificado, llave})
            Return CType(results(0),cancelacionVital)
        End Function
        
        Public Overloads Sub cancelarComprobantesAsync(ByVal rfc As String, ByVal ws_usuario As String, ByVal ws_password As String, ByVal uuid() As String, ByVal certificado As String, ByVal llave As String)
            Me.cancelarComprobantesAsync(rfc, ws_usuario, ws_password, uuid, certificado, llave, Nothing)
        End Sub
        
        Public Overloads Sub cancelarComprobantesAsync(ByVal rfc As String, ByVal ws_usuario As String, ByVal ws_password As String, ByVal uuid() As String, ByVal certificado As String, ByVal llave As String, ByVal userState As Object)
            If (Me.cancelarComprobantesOperationCompleted Is Nothing) Then
                Me.cancelarComprobantesOperationCompleted = AddressOf Me.OncancelarComprobantesOperationCompleted
            End If
            ' Keeps the same six-argument order as cancelarComprobantes, which Invoke relies on to
            ' match parameters.
            Me.InvokeAsync("cancelarComprobantes", New Object() {rfc, ws_usuario, ws_password, uuid, certificado, llave}, Me.cancelarComprobantesOperationCompleted, userState)
        End Sub
        
        Private Sub OncancelarComprobantesOperationCompleted(ByVal arg As Object)
            If (Not (Me.cancelarComprobantesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent cancelarComprobantesCompleted(Me, New cancelarComprobantesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same flow as timbrarComprobanteSocio, with correos and infAdicional appended to the
        ''' argument array in that order.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://ws.pcc.vital.com/", ResponseNamespace:="http://ws.pcc.vital.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal)>  _
        Public Function timbrarComprobanteCorreo(ByVal xml As String, ByVal ws_usuario As String, ByVal ws_password As String, ByVal correos As String, ByVal infAdicional As String) As <System.Xml.Serialization.XmlElementAttribute("return")> respuestaTimbrado
            Dim results() As Object = Me.Invoke("timbrarComprobanteCorreo", New Object() {xml, ws_usuario, ws_password, correos, infAdicional})
            Return CType(results(0),respuestaTimbrado)
        End Function
        
        Public Overloads Sub timbrarComprobanteCorreoAsync(ByVal xml As String, ByVal ws_usuario As String, ByVal ws_password As String, ByVal correos As String, ByVal infAdicional As String)
            Me.timbrarComprobanteCorreoAsync(xml, ws_usuario, ws_password, correos, infAdicional, Nothing)
        End Sub
        
        Public Overloads Sub timbrarComprobanteCorreoAsync(ByVal xml As String, ByVal ws_usuario As String, ByVal ws_password As String, ByVal correos As String, ByVal infAdicional As String, ByVal userState As Object)
            If (Me.timbrarComprobanteCorreoOperationCompleted Is Nothing) Then
                Me.timbrarComprobanteCorreoOperationCompleted = AddressOf Me.OntimbrarComprobanteCorreoOperationCompleted
            End If
            Me.InvokeAsync("timbrarComprobanteCorreo", New Object() {xml, ws_usuario, ws_password, correos, infAdicional}, Me.timbrarComprobanteCorreoOperationCompleted, userState)
        End Sub
        
        Private Sub OntimbrarComprobanteCorreoOperationCompleted(ByVal arg As Object)
            If (Not (Me.timbrarComprobanteCorreoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent timbrarComprobanteCorreoCompleted(Me, New timbrarComprobanteCorreoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Takes the same three arguments as timbrarComprobanteSocio and returns the same
        ''' respuestaTimbrado type; only the operation name sent differs.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://ws.pcc.vital.com/", ResponseNamespace:="http://ws.pcc.vital.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal)>  _
        Public Function timbrarComprobanteSello(ByVal xml As String, ByVal ws_usuario As String, ByVal ws_password As String) As <System.Xml.Serialization.XmlElementAttribute("return")> respuestaTimbrado
            Dim results() As Object = Me.Invoke("timbrarComprobanteSello", New Object() {xml, ws_usuario, ws_password})
            Return CType(results(0),respuestaTimbrado)
        End Function
        
        Public Overloads Sub timbrarComprobanteSelloAsync(ByVal xml As String, ByVal ws_usuario As String, ByVal ws_password As String)
            Me.timbrarComprobanteSelloAsync(xml, ws_usuario, ws_password, Nothing)
        End Sub
        
        Public Overloads Sub timbrarComprobanteSelloAsync(ByVal xml As String, ByVal ws_usuario As String, ByVal ws_password As String, ByVal userState As Object)
            If (Me.timbrarComprobanteSelloOperationCompleted Is Nothing) Then
                Me.timbrarComprobanteSelloOperationCompleted = AddressOf Me.OntimbrarComprobanteSelloOperationCompleted
            End If
            Me.InvokeAsync("timbrarComprobanteSello", New Object() {xml, ws_usuario, ws_password}, Me.timbrarComprobanteSelloOperationCompleted, userState)
        End Sub
        
        Private Sub OntimbrarComprobanteSelloOperationCompleted(ByVal arg As Object)
            If (Not (Me.timbrarComprobanteSelloCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent timbrarComprobanteSelloCompleted(Me, New timbrarComprobanteSelloCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' lista is serialized as unqualified "item" elements, one objetoTimbrar each, with
        ''' credentials given once for the whole batch. The single reply is a respuestaTimbradoLista
        ''' whose lote array holds respuestaTimbrado entries.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://ws.pcc.vital.com/", ResponseNamespace:="http://ws.pcc.vital.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal)>  _
        Public Function timbrarComprobanteMasivo(ByVal ws_usuario As String, ByVal ws_password As String, <System.Xml.Serialization.XmlArrayItemAttribute("item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal lista() As objetoTimbrar) As <System.Xml.Serialization.XmlElementAttribute("return")> respuestaTimbradoLista
            Dim results() As Object = Me.Invoke("timbrarComprobanteMasivo", New Object() {ws_usuario, ws_password, lista})
            Return CType(results(0),respuestaTimbradoLista)
        End Function
        
        Public Overloads Sub timbrarComprobanteMasivoAsync(ByVal ws_usuario As String, ByVal ws_password As String, ByVal lista() As objetoTimbrar)
            Me.timbrarComprobanteMasivoAsync(ws_usuario, ws_password, lista, Nothing)
        End Sub
        
        Public Overloads Sub timbrarComprobanteMasivoAsync(ByVal ws_usuario As String, ByVal ws_password As String, ByVal lista() As objetoTimbrar, ByVal userState As Object)
            If (Me.timbrarComprobanteMasivoOperationCompleted Is Nothing) Then
                Me.timbrarComprobanteMasivoOperationCompleted = AddressOf Me.OntimbrarComprobanteMasivoOperationCompleted
            End If
            Me.InvokeAsync("timbrarComprobanteMasivo", New Object() {ws_usuario, ws_password, lista}, Me.timbrarComprobanteMasivoOperationCompleted, userState)
        End Sub
        
        Private Sub OntimbrarComprobanteMasivoOperationCompleted(ByVal arg As Object)
            If (Not (Me.timbrarComprobanteMasivoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent timbrarComprobanteMasivoCompleted(Me, New timbrarComprobanteMasivoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' txt is written as base64Binary text, so arbitrary bytes survive the trip; a 3-byte
        ''' array, for example, becomes 4 characters. The order here puts infAdicional before
        ''' correo, unlike the order in timbrarComprobanteCorreo.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://ws.pcc.vital.com/", ResponseNamespace:="http://ws.pcc.vital.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal)>  _
        Public Function timbrarComprobanteTxt(<System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal txt() As Byte, ByVal ws_usuario As String, ByVal ws_password As String, ByVal infAdicional As String, ByVal correo As String) As <System.Xml.Serialization.XmlElementAttribute("return")> respuestaTimbrado
            Dim results() As Object = Me.Invoke("timbrarComprobanteTxt", New Object() {txt, ws_usuario, ws_password, infAdicional, correo})
            Return CType(results(0),respuestaTimbrado)
        End Function
        
        Public Overloads Sub timbrarComprobanteTxtAsync(ByVal txt() As Byte, ByVal ws_usuario As String, ByVal ws_password As String, ByVal infAdicional As String, ByVal correo As String)
            Me.timbrarComprobanteTxtAsync(txt, ws_usuario, ws_password, infAdicional, correo, Nothing)
        End Sub
        
        Public Overloads Sub timbrarComprobanteTxtAsync(ByVal txt() As Byte, ByVal ws_usuario As String, ByVal ws_password As String, ByVal infAdicional As String, ByVal correo As String, ByVal userState As Object)
            If (Me.timbrarComprobanteTxtOperationCompleted Is Nothing) Then
                Me.timbrarComprobanteTxtOperationCompleted = AddressOf Me.OntimbrarComprobanteTxtOperationCompleted
            End If
            Me.InvokeAsync("timbrarComprobanteTxt", New Object() {txt, ws_usuario, ws_password, infAdicional, correo}, Me.timbrarComprobanteTxtOperationCompleted, userState)
        End Sub
        
        Private Sub OntimbrarComprobanteTxtOperationCompleted(ByVal arg As Object)
            If (Not (Me.timbrarComprobanteTxtCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent timbrarComprobanteTxtCompleted(Me, New timbrarComprobanteTxtCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Makes the base class's protected CancelAsync public. Only a call started with the same
        ''' non-Nothing userState can be matched and cancelled.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            Dim wsUri As System.Uri = New System.Uri(url)
            ' Uri supplies the scheme's default port when none is written. Example: LOCALHOST with
            ' port 8080 gives True, while plain http to localhost gets port 80 and gives False.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    ''' <summary>
    ''' The reply from one timbrado operation, filled by XmlSerializer from the unqualified children
    ''' of "return". Elements missing from the reply keep their defaults: Nothing for the strings
    ''' and timbreBytes, 0 for NError and False for valido.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.4084.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ws.pcc.vital.com/")>  _
    Public Class respuestaTimbrado
        
        Private codigoErrorField As String
        
        Private mensajeField As String
        
        ''' <summary>
        ''' Backing field for NError; the element name read from the wire comes from the property,
        ''' "NError", not from this field.
        ''' </summary>
        Private nErrorField As Integer
        
        ''' <summary>
        ''' Holds bytes already decoded from base64 by the serializer.
        ''' </summary>
        Private timbreBytesField() As Byte
        
        Private timbreStringField As String
        
        Private uuidField As String
        
        Private validoField As Boolean
        
        Private xmlStringField As String
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property codigoError() As String
            Get
                Return Me.codigoErrorField
            End Get
            Set
                Me.codigoErrorField = value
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
        Public Property NError() As Integer
            Get
                Return Me.nErrorField
            End Get
            Set
                Me.nErrorField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, DataType:="base64Binary")>  _
        Public Property timbreBytes() As Byte()
            Get
                Return Me.timbreBytesField
            End Get
            Set
                Me.timbreBytesField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property timbreString() As String
            Get
                Return Me.timbreStringField
            End Get
            Set
                Me.timbreStringField = value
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
        ''' An absent element reads as False, which cannot be told apart from an explicit false.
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
        Public Property xmlString() As String
            Get
                Return Me.xmlStringField
            End Get
            Set
                Me.xmlStringField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' The batch reply returned by timbrarComprobanteMasivo; exito and lote are filled
    ''' independently from their own elements.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.4084.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ws.pcc.vital.com/")>  _
    Public Class respuestaTimbradoLista
        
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
        ''' On an array property, this attribute maps each entry to its own "lote" element directly
        ''' under the parent, with no wrapper element. IsNullable accepts nil elements, so
        ''' individual entries of lote can be Nothing.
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
    ''' One entry of the batch sent by timbrarComprobanteMasivo. It carries the same xml, correos
    ''' and infAdicional values that timbrarComprobanteCorreo takes as separate arguments.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.4084.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ws.pcc.vital.com/")>  _
    Public Class objetoTimbrar
        
        Private correosField As String
        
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
        
        ''' <summary>
        ''' The document is sent as an escaped string element, not as nested XML.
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
    End Class

End Namespace
