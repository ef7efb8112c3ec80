Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsCancelacion
    
    ''' <summary>
    ''' The binding name and namespace must match the service description. Every operation below
    ''' uses this same namespace for both request and response.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="WSCancelacionesImpPortBinding", [Namespace]:="http://ws.pcc.vital.com/")>  _
    Public Class WSCancelacionesImpService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Holds the callback that InvokeAsync runs when a cancelarComprobantes async call ends. It
        ''' stays Nothing until the first call to the seven-argument cancelarComprobantesAsync, and
        ''' that one delegate then serves every later call on this instance.
        ''' </summary>
        Private cancelarComprobantesOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Cached completion callback for consultarEstatus async calls. It is filled on first use
        ''' and points at OnconsultarEstatusOperationCompleted.
        ''' </summary>
        Private consultarEstatusOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Cached completion callback for cancelarComprobantesSocio async calls. It points at
        ''' OncancelarComprobantesSocioOperationCompleted once set.
        ''' </summary>
        Private cancelarComprobantesSocioOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Cached completion callback for obtenerPeticionesPendientes async calls. It points at
        ''' OnobtenerPeticionesPendientesOperationCompleted once set.
        ''' </summary>
        Private obtenerPeticionesPendientesOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Cached completion callback for aceptarRechazarSolicitud async calls. It points at
        ''' OnaceptarRechazarSolicitudOperationCompleted once set.
        ''' </summary>
        Private aceptarRechazarSolicitudOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Cached completion callback for consultaCfdiRelacionados async calls. It points at
        ''' OnconsultaCfdiRelacionadosOperationCompleted once set.
        ''' </summary>
        Private consultaCfdiRelacionadosOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Cached completion callback for consultaEstatusSAT async calls. It points at
        ''' OnconsultaEstatusSATOperationCompleted once set.
        ''' </summary>
        Private consultaEstatusSATOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Cached completion callback for consultarEstatusSocio async calls. It points at
        ''' OnconsultarEstatusSocioOperationCompleted once set.
        ''' </summary>
        Private consultarEstatusSocioOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' While False, the Url setter may switch default credentials off when the endpoint moves
        ''' from a local address to a non-local one. It becomes True when the constructor sees a
        ''' non-local endpoint or when any caller assigns UseDefaultCredentials, and after that the
        ''' Url setter never touches credentials again.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' Builds a client bound to the endpoint stored in settings and decides, from that
        ''' endpoint, whether the machine's default credentials are sent.
        ''' </summary>
        Public Sub New()
            ' The base constructor must run first, because the Url setter reached on the next line
            ' reads MyBase.Url and MyBase.UseDefaultCredentials.
            MyBase.New
            ' The endpoint comes from application settings. Assigning it via Me.Url runs the
            ' shadowed setter rather than the base one.
            Me.Url = Global.AlraTec.PoS.CFDI_v4.My.MySettings.Default.AlraTec_PoS_CFDI_wsCancelacion_WSCancelacionesImpService
            ' Example: a settings URL on localhost port 8080 is local, so default credentials go
            ' on and the flag stays False. A later switch to a remote host then clears them. A
            ' localhost URL on port 80 is not local, so the base default for credentials is kept
            ' and the flag is set True.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' This goes through the shadowed setter, which also sets
                ' useDefaultCredentialsSetExplicitly to True. The next line must follow it to put
                ' the flag back to False. Swapping the two lines would leave the flag True and
                ' stop the Url setter from ever clearing these credentials.
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For a non-local endpoint the credential choice is frozen from the start. Later
                ' Url changes, even to a local address, do not alter UseDefaultCredentials.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' This property uses Shadows, not Overrides. Code that holds this client as
        ''' SoapHttpClientProtocol sets the base Url directly and skips the credential logic below.
        ''' The same applies to UseDefaultCredentials.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                ' Reads straight from the base, so the value matches what Invoke and InvokeAsync
                ' use for the request.
                Return MyBase.Url
            End Get
            Set
                ' All three tests must hold. The current base URL is local, no explicit credential
                ' choice was made, and the new value is not local. Example: moving from
                ' localhost:8080 to a remote host clears credentials, while moving from
                ' localhost:8080 to localhost:9000 leaves them on. AndAlso short-circuits, so
                ' value is parsed only when the first two tests pass. Only then can a malformed
                ' value throw, and in that case the old URL stays in place.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes to MyBase directly so the explicit flag stays False. Going through
                    ' Me.UseDefaultCredentials would mark the choice as explicit.
                    MyBase.UseDefaultCredentials = false
                End If
                ' The assignment comes after the credential check because that check must read the
                ' old base URL, not the new one.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Writing this property is the only way, besides the constructor, to freeze the credential
        ''' choice against later Url changes.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                ' Returns the base value unchanged. Reading it has no effect on the explicit flag.
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Any assignment, even of the value already in place, counts as explicit. After
                ' that, the Url setter no longer clears the setting.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' Raised only from OncancelarComprobantesOperationCompleted after an async call ends. The
        ''' synchronous cancelarComprobantes never raises it.
        ''' </summary>
        Public Event cancelarComprobantesCompleted As cancelarComprobantesCompletedEventHandler
        
        ''' <summary>
        ''' Raised only when a consultarEstatusAsync call ends, including failed and cancelled
        ''' calls.
        ''' </summary>
        Public Event consultarEstatusCompleted As consultarEstatusCompletedEventHandler
        
        Public Event cancelarComprobantesSocioCompleted As cancelarComprobantesSocioCompletedEventHandler
        
        ''' <summary>
        ''' Raised only when an obtenerPeticionesPendientesAsync call ends. Its args wrap a
        ''' respuestaPeticionesPendientes result rather than a respuestaCancelacion.
        ''' </summary>
        Public Event obtenerPeticionesPendientesCompleted As obtenerPeticionesPendientesCompletedEventHandler
        
        ''' <summary>
        ''' Raised only when an aceptarRechazarSolicitudAsync call ends. Its args wrap a
        ''' respuestaAceptoRechazo result.
        ''' </summary>
        Public Event aceptarRechazarSolicitudCompleted As aceptarRechazarSolicitudCompletedEventHandler
        
        ''' <summary>
        ''' Raised only when a consultaCfdiRelacionadosAsync call ends. Its args wrap a
        ''' respuestaConsultaRelacionados result.
        ''' </summary>
        Public Event consultaCfdiRelacionadosCompleted As consultaCfdiRelacionadosCompletedEventHandler
        
        ''' <summary>
        ''' Raised only when a consultaEstatusSATAsync call ends.
        ''' </summary>
        Public Event consultaEstatusSATCompleted As consultaEstatusSATCompletedEventHandler
        
        ''' <summary>
        ''' Raised only when a consultarEstatusSocioAsync call ends.
        ''' </summary>
        Public Event consultarEstatusSocioCompleted As consultarEstatusSocioCompletedEventHandler
        
        ''' <summary>
        ''' With an RPC/literal binding, the parameter names become the element names in the
        ''' request. Renaming ws_usuario, rfc or any other parameter changes the message the service
        ''' receives. The user name and password travel as ordinary message parameters on every
        ''' call, not as HTTP credentials. The empty first argument is the SOAPAction value.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://ws.pcc.vital.com/", ResponseNamespace:="http://ws.pcc.vital.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal)>  _
        Public Function cancelarComprobantes(ByVal ws_usuario As String, ByVal ws_password As String, ByVal rfc As String, <System.Xml.Serialization.XmlArrayItemAttribute("item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal facturas() As facturaCancelaRequest, ByVal certificadoB64 As String, ByVal llaveB64 As String) As <System.Xml.Serialization.XmlElementAttribute("return")> respuestaCancelacion
            ' Invoke finds this method's SOAP description by the name string, so the string must
            ' stay equal to the method name. The object array must list the arguments in parameter
            ' order. results(0) holds the "return" element. If the response carries none, the
            ' CType yields Nothing.
            Dim results() As Object = Me.Invoke("cancelarComprobantes", New Object() {ws_usuario, ws_password, rfc, facturas, certificadoB64, llaveB64})
            ' The method has one return value and no ByRef parameters, so the result array carries
            ' just that one entry. With Option Strict Off, the CType is checked at run time, and
            ' an entry of another type would throw InvalidCastException.
            Return CType(results(0),respuestaCancelacion)
        End Function
        
        ''' <summary>
        ''' Forwards to the seven-argument overload with the same six values in the same order.
        ''' </summary>
        Public Overloads Sub cancelarComprobantesAsync(ByVal ws_usuario As String, ByVal ws_password As String, ByVal rfc As String, ByVal facturas() As facturaCancelaRequest, ByVal certificadoB64 As String, ByVal llaveB64 As String)
            ' This overload passes Nothing as userState, so the call cannot be told apart from
            ' other calls started without a state.
            Me.cancelarComprobantesAsync(ws_usuario, ws_password, rfc, facturas, certificadoB64, llaveB64, Nothing)
        End Sub
        
        Public Overloads Sub cancelarComprobantesAsync(ByVal ws_usuario As String, ByVal ws_password As String, ByVal rfc As String, ByVal facturas() As facturaCancelaRequest, ByVal certificadoB64 As String, ByVal llaveB64 As String, ByVal userState As Object)
            ' The completion delegate is created on first use and reused for every later async
            ' call of this operation. The same pattern holds for each operation below.
            If (Me.cancelarComprobantesOperationCompleted Is Nothing) Then
                ' AddressOf on a private method of this instance means the callback always reaches
                ' this client's own event, not another instance's.
                Me.cancelarComprobantesOperationCompleted = AddressOf Me.OncancelarComprobantesOperationCompleted
            End If
            ' The response is delivered through OncancelarComprobantesOperationCompleted and the
            ' event, not returned. userState comes back in the event args and is the key that
            ' CancelAsync matches on.
            Me.InvokeAsync("cancelarComprobantes", New Object() {ws_usuario, ws_password, rfc, facturas, certificadoB64, llaveB64}, Me.cancelarComprobantesOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' The base class calls this once per finished async call. arg is the
        ''' InvokeCompletedEventArgs it built for that call.
        ''' </summary>
        Private Sub OncancelarComprobantesOperationCompleted(ByVal arg As Object)
            ' This is the hidden field behind the event. It is Nothing while no handler is
            ' attached. In that case the result, and any error from the call, are dropped without
            ' notice.
            If (Not (Me.cancelarComprobantesCompletedEvent) Is Nothing) Then
                ' A failed or cancelled call still reaches this point. Error and Cancelled are
                ' passed on as they are, so handlers must check them before using the result.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The whole Results array is passed on, not the unpacked respuestaCancelacion.
                ' Unpacking happens only when a handler reads the result from the event args.
                RaiseEvent cancelarComprobantesCompleted(Me, New cancelarComprobantesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' consultarEstatus has the same parameters, array element naming and return type as
        ''' cancelarComprobantes. Only the operation name differs, and that name also becomes the
        ''' request wrapper element.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://ws.pcc.vital.com/", ResponseNamespace:="http://ws.pcc.vital.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal)>  _
        Public Function consultarEstatus(ByVal ws_usuario As String, ByVal ws_password As String, ByVal rfc As String, <System.Xml.Serialization.XmlArrayItemAttribute("item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal facturas() As facturaCancelaRequest, ByVal certificadoB64 As String, ByVal llaveB64 As String) As <System.Xml.Serialization.XmlElementAttribute("return")> respuestaCancelacion
            ' The string must stay equal to the method name, and the six values must stay in
            ' parameter order, or the request is built from the wrong description.
            Dim results() As Object = Me.Invoke("consultarEstatus", New Object() {ws_usuario, ws_password, rfc, facturas, certificadoB64, llaveB64})
            Return CType(results(0),respuestaCancelacion)
        End Function
        
        ''' <summary>
        ''' Passes Nothing as userState, so CancelAsync can only reach this call by passing Nothing
        ''' too.
        ''' </summary>
        Public Overloads Sub consultarEstatusAsync(ByVal ws_usuario As String, ByVal ws_password As String, ByVal rfc As String, ByVal facturas() As facturaCancelaRequest, ByVal certificadoB64 As String, ByVal llaveB64 As String)
            Me.consultarEstatusAsync(ws_usuario, ws_password, rfc, facturas, certificadoB64, llaveB64, Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts the call and returns at once. The result arrives only through
        ''' consultarEstatusCompleted.
        ''' </summary>
        Public Overloads Sub consultarEstatusAsync(ByVal ws_usuario As String, ByVal ws_password As String, ByVal rfc As String, ByVal facturas() As facturaCancelaRequest, ByVal certificadoB64 As String, ByVal llaveB64 As String, ByVal userState As Object)
            If (Me.consultarEstatusOperationCompleted Is Nothing) Then
                Me.consultarEstatusOperationCompleted = AddressOf Me.OnconsultarEstatusOperationCompleted
            End If
            ' The operation name given to InvokeAsync must match the method that carries the SOAP
            ' attribute, which here is consultarEstatus.
            Me.InvokeAsync("consultarEstatus", New Object() {ws_usuario, ws_password, rfc, facturas, certificadoB64, llaveB64}, Me.consultarEstatusOperationCompleted, userState)
        End Sub
        
        Private Sub OnconsultarEstatusOperationCompleted(ByVal arg As Object)
            ' With no handler attached, the result and any error from this call are dropped.
            If (Not (Me.consultarEstatusCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Error and Cancelled are passed through unchanged, so handlers must test them
                ' before reading the result.
                RaiseEvent consultarEstatusCompleted(Me, New consultarEstatusCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same signature and return type as cancelarComprobantes. The difference is only the
        ''' operation name sent to the service.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://ws.pcc.vital.com/", ResponseNamespace:="http://ws.pcc.vital.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal)>  _
        Public Function cancelarComprobantesSocio(ByVal ws_usuario As String, ByVal ws_password As String, ByVal rfc As String, <System.Xml.Serialization.XmlArrayItemAttribute("item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal facturas() As facturaCancelaRequest, ByVal certificadoB64 As String, ByVal llaveB64 As String) As <System.Xml.Serialization.XmlElementAttribute("return")> respuestaCancelacion
            ' Parameter order here must match the declared parameters: user, password, rfc,
            ' facturas, certificate, key.
            Dim results() As Object = Me.Invoke("cancelarComprobantesSocio", New Object() {ws_usuario, ws_password, rfc, facturas, certificadoB64, llaveB64})
            Return CType(results(0),respuestaCancelacion)
        End Function
        
        Public Overloads Sub cancelarComprobantesSocioAsync(ByVal ws_usuario As String, ByVal ws_password As String, ByVal rfc As String, ByVal facturas() As facturaCancelaRequest, ByVal certificadoB64 As String, ByVal llaveB64 As String)
            Me.cancelarComprobantesSocioAsync(ws_usuario, ws_password, rfc, facturas, certificadoB64, llaveB64, Nothing)
        End Sub
        
        ''' <summary>
        ''' Uses its own cached callback, so completions for this operation never reach the
        ''' cancelarComprobantes event.
        ''' </summary>
        Public Overloads Sub cancelarComprobantesSocioAsync(ByVal ws_usuario As String, ByVal ws_password As String, ByVal rfc As String, ByVal facturas() As facturaCancelaRequest, ByVal certificadoB64 As String, ByVal llaveB64 As String, ByVal userState As Object)
            If (Me.cancelarComprobantesSocioOperationCompleted Is Nothing) Then
                Me.cancelarComprobantesSocioOperationCompleted = AddressOf Me.OncancelarComprobantesSocioOperationCompleted
            End If
            Me.InvokeAsync("cancelarComprobantesSocio", New Object() {ws_usuario, ws_password, rfc, facturas, certificadoB64, llaveB64}, Me.cancelarComprobantesSocioOperationCompleted, userState)
        End Sub
        
        Private Sub OncancelarComprobantesSocioOperationCompleted(ByVal arg As Object)
            ' Without a handler on cancelarComprobantesSocioCompleted, the outcome of the call is
            ' lost.
            If (Not (Me.cancelarComprobantesSocioCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent cancelarComprobantesSocioCompleted(Me, New cancelarComprobantesSocioCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This operation takes only three arguments and no certificate or key. Its RFC parameter
        ''' is named rfcReceptor, so that is the element name sent, unlike the rfc element of the
        ''' cancellation calls.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://ws.pcc.vital.com/", ResponseNamespace:="http://ws.pcc.vital.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal)>  _
        Public Function obtenerPeticionesPendientes(ByVal ws_usuario As String, ByVal ws_password As String, ByVal rfcReceptor As String) As <System.Xml.Serialization.XmlElementAttribute("return")> respuestaPeticionesPendientes
            ' The argument array has three entries, matching the three parameters in order.
            Dim results() As Object = Me.Invoke("obtenerPeticionesPendientes", New Object() {ws_usuario, ws_password, rfcReceptor})
            Return CType(results(0),respuestaPeticionesPendientes)
        End Function
        
        ''' <summary>
        ''' Forwards with Nothing as userState.
        ''' </summary>
        Public Overloads Sub obtenerPeticionesPendientesAsync(ByVal ws_usuario As String, ByVal ws_password As String, ByVal rfcReceptor As String)
            Me.obtenerPeticionesPendientesAsync(ws_usuario, ws_password, rfcReceptor, Nothing)
        End Sub
        
        Public Overloads Sub obtenerPeticionesPendientesAsync(ByVal ws_usuario As String, ByVal ws_password As String, ByVal rfcReceptor As String, ByVal userState As Object)
            If (Me.obtenerPeticionesPendientesOperationCompleted Is Nothing) Then
                Me.obtenerPeticionesPendientesOperationCompleted = AddressOf Me.OnobtenerPeticionesPendientesOperationCompleted
            End If
            ' The three-entry array must mirror the synchronous method's parameter order.
            Me.InvokeAsync("obtenerPeticionesPendientes", New Object() {ws_usuario, ws_password, rfcReceptor}, Me.obtenerPeticionesPendientesOperationCompleted, userState)
        End Sub
        
        Private Sub OnobtenerPeticionesPendientesOperationCompleted(ByVal arg As Object)
            ' Without a handler, the list of pending requests returned by the service is
            ' discarded.
            If (Not (Me.obtenerPeticionesPendientesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent obtenerPeticionesPendientesCompleted(Me, New obtenerPeticionesPendientesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Each folioAceptoRechazo is written as an unqualified item element inside the solicitudes
        ''' array element. Renaming the array parameter changes the wrapper element name.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://ws.pcc.vital.com/", ResponseNamespace:="http://ws.pcc.vital.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal)>  _
        Public Function aceptarRechazarSolicitud(ByVal ws_usuario As String, ByVal ws_password As String, ByVal rfcReceptor As String, <System.Xml.Serialization.XmlArrayItemAttribute("item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal solicitudes() As folioAceptoRechazo, ByVal certificadoB64 As String, ByVal llaveB64 As String) As <System.Xml.Serialization.XmlElementAttribute("return")> respuestaAceptoRechazo
            ' solicitudes takes the fourth slot, where the cancellation calls put facturas.
            Dim results() As Object = Me.Invoke("aceptarRechazarSolicitud", New Object() {ws_usuario, ws_password, rfcReceptor, solicitudes, certificadoB64, llaveB64})
            Return CType(results(0),respuestaAceptoRechazo)
        End Function
        
        Public Overloads Sub aceptarRechazarSolicitudAsync(ByVal ws_usuario As String, ByVal ws_password As String, ByVal rfcReceptor As String, ByVal solicitudes() As folioAceptoRechazo, ByVal certificadoB64 As String, ByVal llaveB64 As String)
            Me.aceptarRechazarSolicitudAsync(ws_usuario, ws_password, rfcReceptor, solicitudes, certificadoB64, llaveB64, Nothing)
        End Sub
        
        ''' <summary>
        ''' Same lazy callback pattern as the other operations, tied to
        ''' OnaceptarRechazarSolicitudOperationCompleted.
        ''' </summary>
        Public Overloads Sub aceptarRechazarSolicitudAsync(ByVal ws_usuario As String, ByVal ws_password As String, ByVal rfcReceptor As String, ByVal solicitudes() As folioAceptoRechazo, ByVal certificadoB64 As String, ByVal llaveB64 As String, ByVal userState As Object)
            If (Me.aceptarRechazarSolicitudOperationCompleted Is Nothing) Then
                Me.aceptarRechazarSolicitudOperationCompleted = AddressOf Me.OnaceptarRechazarSolicitudOperationCompleted
            End If
            Me.InvokeAsync("aceptarRechazarSolicitud", New Object() {ws_usuario, ws_password, rfcReceptor, solicitudes, certificadoB64, llaveB64}, Me.aceptarRechazarSolicitudOperationCompleted, userState)
        End Sub
        
        Private Sub OnaceptarRechazarSolicitudOperationCompleted(ByVal arg As Object)
            ' Without a handler, the accept or reject outcome is lost.
            If (Not (Me.aceptarRechazarSolicitudCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent aceptarRechazarSolicitudCompleted(Me, New aceptarRechazarSolicitudCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' uuid is a single string, not an array, so this method has no XmlArrayItem attribute. Its
        ''' element is written like the other scalar parameters.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://ws.pcc.vital.com/", ResponseNamespace:="http://ws.pcc.vital.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal)>  _
        Public Function consultaCfdiRelacionados(ByVal ws_usuario As String, ByVal ws_password As String, ByVal rfcReceptor As String, ByVal uuid As String, ByVal certificadoB64 As String, ByVal llaveB64 As String) As <System.Xml.Serialization.XmlElementAttribute("return")> respuestaConsultaRelacionados
            ' The uuid sits between rfcReceptor and the certificate in the argument array,
            ' matching the declaration.
            Dim results() As Object = Me.Invoke("consultaCfdiRelacionados", New Object() {ws_usuario, ws_password, rfcReceptor, uuid, certificadoB64, llaveB64})
            Return CType(results(0),respuestaConsultaRelacionados)
        End Function
        
        Public Overloads Sub consultaCfdiRelacionadosAsync(ByVal ws_usuario As String, ByVal ws_password As String, ByVal rfcReceptor As String, ByVal uuid As String, ByVal certificadoB64 As String, ByVal llaveB64 As String)
            Me.consultaCfdiRelacionadosAsync(ws_usuario, ws_password, rfcReceptor, uuid, certificadoB64, llaveB64, Nothing)
        End Sub
        
        ''' <summary>
        ''' Cached callback pattern, reusing one delegate for every call of this operation.
        ''' </summary>
        Public Overloads Sub consultaCfdiRelacionadosAsync(ByVal ws_usuario As String, ByVal ws_password As String, ByVal rfcReceptor As String, ByVal uuid As String, ByVal certificadoB64 As String, ByVal llaveB64 As String, ByVal userState As Object)
            If (Me.consultaCfdiRelacionadosOperationCompleted Is Nothing) Then
                Me.consultaCfdiRelacionadosOperationCompleted = AddressOf Me.OnconsultaCfdiRelacionadosOperationCompleted
            End If
            Me.InvokeAsync("consultaCfdiRelacionados", New Object() {ws_usuario, ws_password, rfcReceptor, uuid, certificadoB64, llaveB64}, Me.consultaCfdiRelacionadosOperationCompleted, userState)
        End Sub
        
        Private Sub OnconsultaCfdiRelacionadosOperationCompleted(ByVal arg As Object)
            ' Without a handler, the related-documents answer is dropped.
            If (Not (Me.consultaCfdiRelacionadosCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent consultaCfdiRelacionadosCompleted(Me, New consultaCfdiRelacionadosCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This operation sends only credentials and the invoice array, with no RFC, certificate or
        ''' key. It still returns the same respuestaCancelacion type as the cancellation calls.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://ws.pcc.vital.com/", ResponseNamespace:="http://ws.pcc.vital.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal)>  _
        Public Function consultaEstatusSAT(ByVal ws_usuario As String, ByVal ws_password As String, <System.Xml.Serialization.XmlArrayItemAttribute("item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal facturas() As facturaCancelaRequest) As <System.Xml.Serialization.XmlElementAttribute("return")> respuestaCancelacion
            ' The array has three entries: user, password and facturas.
            Dim results() As Object = Me.Invoke("consultaEstatusSAT", New Object() {ws_usuario, ws_password, facturas})
            Return CType(results(0),respuestaCancelacion)
        End Function
        
        Public Overloads Sub consultaEstatusSATAsync(ByVal ws_usuario As String, ByVal ws_password As String, ByVal facturas() As facturaCancelaRequest)
            Me.consultaEstatusSATAsync(ws_usuario, ws_password, facturas, Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts the status query without blocking. The result comes only through
        ''' consultaEstatusSATCompleted.
        ''' </summary>
        Public Overloads Sub consultaEstatusSATAsync(ByVal ws_usuario As String, ByVal ws_password As String, ByVal facturas() As facturaCancelaRequest, ByVal userState As Object)
            If (Me.consultaEstatusSATOperationCompleted Is Nothing) Then
                Me.consultaEstatusSATOperationCompleted = AddressOf Me.OnconsultaEstatusSATOperationCompleted
            End If
            Me.InvokeAsync("consultaEstatusSAT", New Object() {ws_usuario, ws_password, facturas}, Me.consultaEstatusSATOperationCompleted, userState)
        End Sub
        
        Private Sub OnconsultaEstatusSATOperationCompleted(ByVal arg As Object)
            ' Without a handler, the status result is discarded.
            If (Not (Me.consultaEstatusSATCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent consultaEstatusSATCompleted(Me, New consultaEstatusSATCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same parameters and return type as consultarEstatus. Only the operation name sent
        ''' differs.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://ws.pcc.vital.com/", ResponseNamespace:="http://ws.pcc.vital.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal)>  _
        Public Function consultarEstatusSocio(ByVal ws_usuario As String, ByVal ws_password As String, ByVal rfc As String, <System.Xml.Serialization.XmlArrayItemAttribute("item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal facturas() As facturaCancelaRequest, ByVal certificadoB64 As String, ByVal llaveB64 As String) As <System.Xml.Serialization.XmlElementAttribute("return")> respuestaCancelacion
            ' The name string and the six-value order must match the method declaration.
            Dim results() As Object = Me.Invoke("consultarEstatusSocio", New Object() {ws_usuario, ws_password, rfc, facturas, certificadoB64, llaveB64})
            Return CType(results(0),respuestaCancelacion)
        End Function
        
        Public Overloads Sub consultarEstatusSocioAsync(ByVal ws_usuario As String, ByVal ws_password As String, ByVal rfc As String, ByVal facturas() As facturaCancelaRequest, ByVal certificadoB64 As String, ByVal llaveB64 As String)
            Me.consultarEstatusSocioAsync(ws_usuario, ws_password, rfc, facturas, certificadoB64, llaveB64, Nothing)
        End Sub
        
        ''' <summary>
        ''' Cached callback pattern, tied to OnconsultarEstatusSocioOperationCompleted.
        ''' </summary>
        Public Overloads Sub consultarEstatusSocioAsync(ByVal ws_usuario As String, ByVal ws_password As String, ByVal rfc As String, ByVal facturas() As facturaCancelaRequest, ByVal certificadoB64 As String, ByVal llaveB64 As String, ByVal userState As Object)
            If (Me.consultarEstatusSocioOperationCompleted Is Nothing) Then
                Me.consultarEstatusSocioOperationCompleted = AddressOf Me.OnconsultarEstatusSocioOperationCompleted
            End If
            Me.InvokeAsync("consultarEstatusSocio", New Object() {ws_usuario, ws_password, rfc, facturas, certificadoB64, llaveB64}, Me.consultarEstatusSocioOperationCompleted, userState)
        End Sub
        
        Private Sub OnconsultarEstatusSocioOperationCompleted(ByVal arg As Object)
            ' Without a handler, the result is lost.
            If (Not (Me.consultarEstatusSocioCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent consultarEstatusSocioCompleted(Me, New consultarEstatusSocioCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This only affects pending calls that were started with the same userState object.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Calls are matched by the userState reference given to the async overload. Calls
            ' started through the overloads without userState were all given Nothing.
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Nothing is never treated as a local endpoint.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' The early return keeps Nothing away from the Uri constructor below. Both the
            ' constructor and the Url setter can reach this check with an unset URL.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A relative or malformed URL throws UriFormatException here. This can surface from
            ' the constructor or from the Url setter.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            ' Any host other than localhost, or any port below 1024, ends here.
            Return false
        End Function
    End Class
    
End Namespace
