' Sends documents to a remote SOAP service for stamping, either as XML text, as a byte file or as
' a list, and asks the same service to cancel documents by their UUIDs. It also defines the
' classes that the XML serializer fills from the replies. Each remote operation has a blocking
' method and a pair of event-based asynchronous methods. All of them pack their arguments into an
' object array and hand it to the SoapHttpClientProtocol base class, which builds the RPC-literal
' envelope and returns the decoded "return" element as the first result. Asynchronous calls create
' one SendOrPostCallback per operation on first use, and that callback re-raises the base class's
' completion data as a typed event. The Url and UseDefaultCredentials wrappers share a flag:
' credentials switched on automatically for a localhost endpoint are switched off again when the
' endpoint moves to another host.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsTimbrado
    
    ''' <summary>
    ''' Client proxy for one service binding. The endpoint address is read from application settings
    ''' at construction. The request and response namespace given on every method must match what
    ''' the server expects, or the server will not recognise the calls.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="WSTimbradoRFCImpPortBinding", [Namespace]:="http://ws.pcc.vital.com/")>  _
    Public Class WSTimbradoRFCImpService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Each completion callback field stays Nothing until the first asynchronous call of its
        ''' operation. After that the same delegate is reused for every later call, so each
        ''' operation allocates at most one delegate for the proxy's lifetime.
        ''' </summary>
        Private cancelarComprobantesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private timbrarComprobanteMasivoOperationCompleted As System.Threading.SendOrPostCallback
        
        Private timbrarComprobanteTxtOperationCompleted As System.Threading.SendOrPostCallback
        
        Private timbrarComprobanteSocioOperationCompleted As System.Threading.SendOrPostCallback
        
        Private timbrarComprobanteSelloOperationCompleted As System.Threading.SendOrPostCallback
        
        Private timbrarComprobanteCorreoOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once the caller has set UseDefaultCredentials, or when the initial endpoint was not
        ''' local. While it is False, the Url setter may turn default credentials off again on its
        ''' own.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            ' Assigned through the shadowed Url property rather than MyBase, so the credential
            ' rule in its setter applies to this first address as well.
            Me.Url = My.MySettings.Default.AlraTec_PoS_CFDI_wsTimbrado_WSTimbradoRFCImpService
            ' A localhost endpoint on port 1024 or above gets the current user's default
            ' credentials, but this is not recorded as an explicit choice, so a later move to a
            ' remote Url drops them. Any other endpoint marks the choice as explicit and keeps the
            ' base default.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows the base property to enforce the credential rule. Default credentials are
        ''' cleared only when the old URL is local, the new one is not, and nobody has set
        ''' UseDefaultCredentials. Example: a proxy built against localhost on port 8080 has
        ''' credentials on and the flag False; pointing it at a remote host on port 443 passes all
        ''' three tests, so credentials go off before the new URL is stored.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' The old address is read from MyBase before the assignment below, so the test
                ' compares the previous address with the incoming one. Swapping the two steps
                ' would compare the new URL with itself.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes MyBase directly, so this automatic change is not recorded as an
                    ' explicit credential choice.
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Any assignment counts as explicit, even one that repeats the current value. From then on
        ''' the Url setter never clears credentials automatically for this proxy.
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
        ''' Raised when the matching ...Async call finishes. If no handler is attached, the result
        ''' of an asynchronous call is discarded.
        ''' </summary>
        Public Event cancelarComprobantesCompleted As cancelarComprobantesCompletedEventHandler
        
        Public Event timbrarComprobanteMasivoCompleted As timbrarComprobanteMasivoCompletedEventHandler
        
        Public Event timbrarComprobanteTxtCompleted As timbrarComprobanteTxtCompletedEventHandler
        
        Public Event timbrarComprobanteSocioCompleted As timbrarComprobanteSocioCompletedEventHandler
        
        Public Event timbrarComprobanteSelloCompleted As timbrarComprobanteSelloCompletedEventHandler
        
        Public Event timbrarComprobanteCorreoCompleted As timbrarComprobanteCorreoCompletedEventHandler
        
        ''' <summary>
        ''' Blocks until the server answers. The uuid array is sent as unqualified "item" elements,
        ''' and the single returned element is cast to cancelacionVital. A SOAP fault or a transport
        ''' error surfaces as an exception from Invoke, not as a returned value. The order of the
        ''' object array must follow this method's parameter list.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://ws.pcc.vital.com/", ResponseNamespace:="http://ws.pcc.vital.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal)>  _
        Public Function cancelarComprobantes(ByVal rfc As String, ByVal ws_usuario As String, ByVal ws_password As String, <System.Xml.Serialization.XmlArrayItemAttribute("item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal uuid() As String, ByVal certificado As String, ByVal llave As String) As <System.Xml.Serialization.XmlElementAttribute("return")> cancelacionVital
            Dim results() As Object = Me.Invoke("cancelarComprobantes", New Object() {rfc, ws_usuario, ws_password, uuid, certificado, llave})
            Return CType(results(0),cancelacionVital)
        End Function
        
        ''' <summary>
        ''' Passes Nothing as userState, so this call cannot be singled out later by CancelAsync.
        ''' </summary>
        Public Overloads Sub cancelarComprobantesAsync(ByVal rfc As String, ByVal ws_usuario As String, ByVal ws_password As String, ByVal uuid() As String, ByVal certificado As String, ByVal llave As String)
            Me.cancelarComprobantesAsync(rfc, ws_usuario, ws_password, uuid, certificado, llave, Nothing)
        End Sub
        
        ''' <summary>
        ''' Returns at once, and the base class runs the request in the background. The callback is
        ''' posted through the synchronization context captured here, so a call started on a UI
        ''' thread raises its completion event on that thread. The base class needs a distinct
        ''' userState for each call that is still pending at the same time; userState is also echoed
        ''' in the event arguments.
        ''' </summary>
        Public Overloads Sub cancelarComprobantesAsync(ByVal rfc As String, ByVal ws_usuario As String, ByVal ws_password As String, ByVal uuid() As String, ByVal certificado As String, ByVal llave As String, ByVal userState As Object)
            If (Me.cancelarComprobantesOperationCompleted Is Nothing) Then
                Me.cancelarComprobantesOperationCompleted = AddressOf Me.OncancelarComprobantesOperationCompleted
            End If
            Me.InvokeAsync("cancelarComprobantes", New Object() {rfc, ws_usuario, ws_password, uuid, certificado, llave}, Me.cancelarComprobantesOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Receives the base class's InvokeCompletedEventArgs and rewraps Results, Error, Cancelled
        ''' and UserState in the typed arguments. When Error is set or Cancelled is True, a handler
        ''' should check those before reading a result.
        ''' </summary>
        Private Sub OncancelarComprobantesOperationCompleted(ByVal arg As Object)
            ' Tests the hidden backing field that Visual Basic creates for the event, so no
            ' arguments object is built when no handler is attached.
            If (Not (Me.cancelarComprobantesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent cancelarComprobantesCompleted(Me, New cancelarComprobantesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends every objetoTimbrar in lista as "item" elements in one request and gets back a
        ''' single respuestaTimbradoLista. ws_usuario and ws_password travel in the message body as
        ''' ordinary parameters, not as HTTP credentials.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://ws.pcc.vital.com/", ResponseNamespace:="http://ws.pcc.vital.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal)>  _
        Public Function timbrarComprobanteMasivo(ByVal ws_usuario As String, ByVal ws_password As String, <System.Xml.Serialization.XmlArrayItemAttribute("item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal lista() As objetoTimbrar) As <System.Xml.Serialization.XmlElementAttribute("return")> respuestaTimbradoLista
            ' Invoke returns the decoded out-values in order, and the return element is always at
            ' index 0.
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
        ''' The txt bytes are sent base64-encoded inside the message, so the payload grows by about
        ''' a third; for example, 3,000 raw bytes become 4,000 characters.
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
        ''' Takes the same three arguments as timbrarComprobanteSello. Only the operation name sent
        ''' to the server differs, so calling one in place of the other still compiles but runs a
        ''' different remote operation.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://ws.pcc.vital.com/", ResponseNamespace:="http://ws.pcc.vital.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal)>  _
        Public Function timbrarComprobanteSocio(ByVal xml As String, ByVal ws_usuario As String, ByVal ws_password As String) As <System.Xml.Serialization.XmlElementAttribute("return")> respuestaTimbrado
            Dim results() As Object = Me.Invoke("timbrarComprobanteSocio", New Object() {xml, ws_usuario, ws_password})
            Return CType(results(0),respuestaTimbrado)
        End Function
        
        Public Overloads Sub timbrarComprobanteSocioAsync(ByVal xml As String, ByVal ws_usuario As String, ByVal ws_password As String)
            Me.timbrarComprobanteSocioAsync(xml, ws_usuario, ws_password, Nothing)
        End Sub
        
        Public Overloads Sub timbrarComprobanteSocioAsync(ByVal xml As String, ByVal ws_usuario As String, ByVal ws_password As String, ByVal userState As Object)
            If (Me.timbrarComprobanteSocioOperationCompleted Is Nothing) Then
                Me.timbrarComprobanteSocioOperationCompleted = AddressOf Me.OntimbrarComprobanteSocioOperationCompleted
            End If
            Me.InvokeAsync("timbrarComprobanteSocio", New Object() {xml, ws_usuario, ws_password}, Me.timbrarComprobanteSocioOperationCompleted, userState)
        End Sub
        
        Private Sub OntimbrarComprobanteSocioOperationCompleted(ByVal arg As Object)
            If (Not (Me.timbrarComprobanteSocioCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent timbrarComprobanteSocioCompleted(Me, New timbrarComprobanteSocioCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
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
        ''' correos and infAdicional come in the opposite order from the infAdicional and correo
        ''' parameters of timbrarComprobanteTxt. Callers moving between the two must follow each
        ''' method's own parameter list.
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
        ''' Cancels the pending asynchronous call that was started with this userState. If its
        ''' completion event is handled, the event reports Cancelled.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Treats an endpoint as local when its host is localhost, ignoring case, and its port is
        ''' 1024 or higher. For example, localhost on 8080 gives True, while localhost on 80 or a
        ''' remote host on 8080 gives False.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal serviceUrl As String) As Boolean
            If ((serviceUrl Is Nothing)  _
                        OrElse (serviceUrl Is String.Empty)) Then
                Return false
            End If
            ' A URL that is not absolute or is malformed makes the Uri constructor throw
            ' UriFormatException. The exception propagates out of the constructor or the Url
            ' setter that called this check.
            Dim wsUri As System.Uri = New System.Uri(serviceUrl)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    ''' <summary>
    ''' Reply of cancelarComprobantes. It holds an overall estatus, error text and acuse, plus the
    ''' estatusCancelacion entries in ecArray. Each property maps to an unqualified child element of
    ''' the same name.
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
        ''' There is no XmlArray wrapper, so each entry appears as its own repeated ecArray element.
        ''' IsNullable lets an entry arrive as a nil element, which leaves a Nothing slot in the
        ''' array. If no entries arrive at all, the property stays Nothing.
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
        ''' Bracketed because Error is a reserved word in Visual Basic; the XML element name is
        ''' still "error".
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
        ''' This is a value type, so a reply without this element leaves 0 rather than Nothing.
        ''' </summary>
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
    ''' One entry of cancelacionVital.ecArray, filled from unqualified child elements with the
    ''' property names.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ws.pcc.vital.com/")>  _
    Public Class estatusCancelacion
        
        Private canceladoField As Boolean
        
        Private estatusField As Integer
        
        Private mensajeField As String
        
        Private uuidField As String
        
        Private xmlField As String
        
        Private xmlAcuseField As String
        
        ''' <summary>
        ''' A missing element deserializes to False, which cannot be told apart from an explicit
        ''' false.
        ''' </summary>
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
    
    ''' <summary>
    ''' Reply type of the Txt, Socio, Sello and Correo stamping operations. Its value-type members
    ''' read 0 or False when their elements are absent.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ws.pcc.vital.com/")>  _
    Public Class respuestaTimbrado
        
        Private codigoErrorField As String
        
        Private mensajeField As String
        
        Private nErrorField As Integer
        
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
        
        ''' <summary>
        ''' The element name comes from the property name NError; the lowercase spelling of the
        ''' private field has no effect on the XML.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property NError() As Integer
            Get
                Return Me.nErrorField
            End Get
            Set
                Me.nErrorField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The serializer decodes the base64 text, so callers get raw bytes. timbreString is a
        ''' separate element and is not derived from these bytes.
        ''' </summary>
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
        ''' Defaults to False when the element is absent from the reply.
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
    
End Namespace
