' Client proxy for a SOAP service, built on SoapHttpClientProtocol, that sends each remote
' operation as an RPC-literal call. Each operation has three entry points. A blocking function
' calls Invoke with the operation name and its arguments in order, then casts the first result
' element. A short Async overload passes Nothing as userState to a long overload, which caches a
' completion callback and calls InvokeAsync. That callback turns the base InvokeCompletedEventArgs
' into the operation's typed event args and raises the matching Completed event. The constructor
' reads the endpoint from application settings, and the shadowed Url and UseDefaultCredentials
' properties share a flag that decides whether default credentials were switched on automatically
' for a localhost endpoint.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsCancelacion
    
    ''' <summary>
    ''' WebServiceBinding names the binding whose operations the SoapRpcMethod attributes below map
    ''' to. DebuggerStepThrough makes the debugger step over every member of this class.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="WSCancelacionesImpPortBinding", [Namespace]:="http://ws.pcc.vital.com/")>  _
    Public Class WSCancelacionesImpService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Callback for the async form of obtenerPeticionesPendientes. It is created on the first
        ''' async call and reused on later ones, and it stays Nothing if only the blocking form is
        ''' used.
        ''' </summary>
        Private obtenerPeticionesPendientesOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Cached completion callback for consultarEstatusAsync, created on first use like the one
        ''' above.
        ''' </summary>
        Private consultarEstatusOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Cached completion callback for consultaEstatusSATAsync, created on first use.
        ''' </summary>
        Private consultaEstatusSATOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Cached completion callback for consultarEstatusSocioAsync, created on first use.
        ''' </summary>
        Private consultarEstatusSocioOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Cached completion callback for cancelarComprobantesSocioAsync, created on first use.
        ''' </summary>
        Private cancelarComprobantesSocioOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Cached completion callback for aceptarRechazarSolicitudAsync, created on first use.
        ''' </summary>
        Private aceptarRechazarSolicitudOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Cached completion callback for consultaCfdiRelacionadosAsync, created on first use.
        ''' </summary>
        Private consultaCfdiRelacionadosOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Cached completion callback for cancelarComprobantesAsync, created on first use.
        ''' </summary>
        Private cancelarComprobantesOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only while default credentials are on because the constructor saw a localhost
        ''' endpoint. It becomes True once the caller sets UseDefaultCredentials, or when the
        ''' constructor saw a non-local endpoint. The Url setter reads it to decide whether it may
        ''' turn the credentials back off.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            ' The base constructor runs first, so the Url assignment below goes through the
            ' shadowed setter with the flag still at its default False.
            MyBase.New
            ' The endpoint comes from the settings value, so it can be changed in configuration
            ' without rebuilding. The shadowed setter only clears credentials when the previous
            ' base Url was local, so this first assignment just stores the value.
            Me.Url = Global.AlraTec.PoS.CFDI.My.MySettings.Default.AlraTec_PoS_CFDI_wsCancelacion_WSCancelacionesImpService
            ' Example: a settings URL on host localhost with port 8080 counts as local, and
            ' default credentials are turned on. The same host with no port uses the scheme's
            ' default port, such as 80 for http, and does not count as local.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' Setting the shadowed property also sets the flag to True, which is why the next
                ' line must come after this one.
                Me.UseDefaultCredentials = true
                ' Resets the flag so the credentials are marked as automatic. A later Url change
                ' to a non-local host will then turn them off again.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For a non-local endpoint the flag is set to True, so later Url changes never
                ' alter UseDefaultCredentials on their own.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Hides the base Url so that every change of endpoint goes through the credential check
        ''' before the address is stored.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' All three conditions must hold: the current base Url is local, the credentials
                ' were turned on automatically, and the new value is not local. Example: moving
                ' from localhost port 8080 to any other host clears the credentials, while moving
                ' from localhost 8080 to localhost 9090 keeps them. A non-empty value that
                ' System.Uri cannot parse as an absolute URI throws here, before the base Url
                ' changes.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property directly so the flag stays False. The check
                    ' therefore still applies if the endpoint later moves from local to non-local
                    ' again.
                    MyBase.UseDefaultCredentials = false
                End If
                ' Stored only after the check, because the check compares against the old base
                ' Url.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Hides the base property so the class can tell an explicit caller choice from the
        ''' automatic localhost default.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Any assignment, even of the same value, marks the choice as explicit. After
                ' that, Url changes leave credentials alone.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        Public Event obtenerPeticionesPendientesCompleted As obtenerPeticionesPendientesCompletedEventHandler
        
        '''<remarks/>
        Public Event consultarEstatusCompleted As consultarEstatusCompletedEventHandler
        
        '''<remarks/>
        Public Event consultaEstatusSATCompleted As consultaEstatusSATCompletedEventHandler
        
        '''<remarks/>
        Public Event consultarEstatusSocioCompleted As consultarEstatusSocioCompletedEventHandler
        
        '''<remarks/>
        Public Event cancelarComprobantesSocioCompleted As cancelarComprobantesSocioCompletedEventHandler
        
        '''<remarks/>
        Public Event aceptarRechazarSolicitudCompleted As aceptarRechazarSolicitudCompletedEventHandler
        
        '''<remarks/>
        Public Event consultaCfdiRelacionadosCompleted As consultaCfdiRelacionadosCompletedEventHandler
        
        '''<remarks/>
        Public Event cancelarComprobantesCompleted As cancelarComprobantesCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://ws.pcc.vital.com/", ResponseNamespace:="http://ws.pcc.vital.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal)>  _
        Public Function obtenerPeticionesPendientes(ByVal ws_usuario As String, ByVal ws_password As String, ByVal rfcReceptor As String) As <System.Xml.Serialization.XmlElementAttribute("return")> respuestaPeticionesPendientes
            ' Invoke serializes the array in the order of the operation's parameters, so the array
            ' order must match the method signature. It returns the response parts with the return
            ' value at index 0. A SOAP fault or transport failure comes out of Invoke as an
            ' exception, so nothing is returned in that case.
            Dim results() As Object = Me.Invoke("obtenerPeticionesPendientes", New Object() {ws_usuario, ws_password, rfcReceptor})
            ' The cast throws InvalidCastException if the deserialized return part is not a
            ' respuestaPeticionesPendientes.
            Return CType(results(0),respuestaPeticionesPendientes)
        End Function
        
        '''<remarks/>
        Public Overloads Sub obtenerPeticionesPendientesAsync(ByVal ws_usuario As String, ByVal ws_password As String, ByVal rfcReceptor As String)
            ' Passes Nothing as userState. This form suits callers that do not need to tell
            ' concurrent calls apart or cancel them by token.
            Me.obtenerPeticionesPendientesAsync(ws_usuario, ws_password, rfcReceptor, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub obtenerPeticionesPendientesAsync(ByVal ws_usuario As String, ByVal ws_password As String, ByVal rfcReceptor As String, ByVal userState As Object)
            ' The delegate is built only once per proxy instance and reused for every later async
            ' call of this operation.
            If (Me.obtenerPeticionesPendientesOperationCompleted Is Nothing) Then
                Me.obtenerPeticionesPendientesOperationCompleted = AddressOf Me.OnobtenerPeticionesPendientesOperationCompleted
            End If
            ' InvokeAsync returns at once. The completion callback is delivered later, with the
            ' response, error or cancellation packed into an InvokeCompletedEventArgs, and
            ' userState is handed back unchanged.
            Me.InvokeAsync("obtenerPeticionesPendientes", New Object() {ws_usuario, ws_password, rfcReceptor}, Me.obtenerPeticionesPendientesOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Bridges the untyped base completion to the typed public event. arg is always the
        ''' InvokeCompletedEventArgs produced by InvokeAsync.
        ''' </summary>
        Private Sub OnobtenerPeticionesPendientesOperationCompleted(ByVal arg As Object)
            ' obtenerPeticionesPendientesCompletedEvent is the backing delegate field VB creates
            ' for the event. When no handler is attached, the outcome, including any error, is
            ' dropped without being raised.
            If (Not (Me.obtenerPeticionesPendientesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error, Cancelled and UserState are passed through as they are, so
                ' handlers must check Error and Cancelled before reading the result.
                RaiseEvent obtenerPeticionesPendientesCompleted(Me, New obtenerPeticionesPendientesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://ws.pcc.vital.com/", ResponseNamespace:="http://ws.pcc.vital.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal)>  _
        Public Function consultarEstatus(ByVal ws_usuario As String, ByVal ws_password As String, ByVal rfc As String, <System.Xml.Serialization.XmlArrayItemAttribute("item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal facturas() As facturaCancelaRequest, ByVal certificadoB64 As String, ByVal llaveB64 As String) As <System.Xml.Serialization.XmlElementAttribute("return")> respuestaCancelacion
            ' The facturas array is written as repeated unqualified "item" elements, as its
            ' XmlArrayItem attribute specifies. The certificate and key go over as strings in the
            ' fifth and sixth positions.
            Dim results() As Object = Me.Invoke("consultarEstatus", New Object() {ws_usuario, ws_password, rfc, facturas, certificadoB64, llaveB64})
            ' The return part is cast to respuestaCancelacion, the same response type used by the
            ' cancellation and status operations below.
            Return CType(results(0),respuestaCancelacion)
        End Function
        
        '''<remarks/>
        Public Overloads Sub consultarEstatusAsync(ByVal ws_usuario As String, ByVal ws_password As String, ByVal rfc As String, ByVal facturas() As facturaCancelaRequest, ByVal certificadoB64 As String, ByVal llaveB64 As String)
            ' Forwards with a Nothing userState to the overload that does the work.
            Me.consultarEstatusAsync(ws_usuario, ws_password, rfc, facturas, certificadoB64, llaveB64, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub consultarEstatusAsync(ByVal ws_usuario As String, ByVal ws_password As String, ByVal rfc As String, ByVal facturas() As facturaCancelaRequest, ByVal certificadoB64 As String, ByVal llaveB64 As String, ByVal userState As Object)
            ' Creates the completion delegate only on the first async consultarEstatus call.
            If (Me.consultarEstatusOperationCompleted Is Nothing) Then
                Me.consultarEstatusOperationCompleted = AddressOf Me.OnconsultarEstatusOperationCompleted
            End If
            ' Builds the argument array in the same order as the blocking consultarEstatus.
            ' Changing the order here without also changing it there would send different requests
            ' for the same inputs.
            Me.InvokeAsync("consultarEstatus", New Object() {ws_usuario, ws_password, rfc, facturas, certificadoB64, llaveB64}, Me.consultarEstatusOperationCompleted, userState)
        End Sub
        
        Private Sub OnconsultarEstatusOperationCompleted(ByVal arg As Object)
            ' Raises consultarEstatusCompleted only when a handler is attached; otherwise the
            ' outcome is discarded.
            If (Not (Me.consultarEstatusCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent consultarEstatusCompleted(Me, New consultarEstatusCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://ws.pcc.vital.com/", ResponseNamespace:="http://ws.pcc.vital.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal)>  _
        Public Function consultaEstatusSAT(ByVal ws_usuario As String, ByVal ws_password As String, <System.Xml.Serialization.XmlArrayItemAttribute("item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal facturas() As facturaCancelaRequest) As <System.Xml.Serialization.XmlElementAttribute("return")> respuestaCancelacion
            ' Sends only the credentials and the facturas array. No rfc, certificate or key is
            ' part of this request.
            Dim results() As Object = Me.Invoke("consultaEstatusSAT", New Object() {ws_usuario, ws_password, facturas})
            Return CType(results(0),respuestaCancelacion)
        End Function
        
        '''<remarks/>
        Public Overloads Sub consultaEstatusSATAsync(ByVal ws_usuario As String, ByVal ws_password As String, ByVal facturas() As facturaCancelaRequest)
            ' Forwards with a Nothing userState.
            Me.consultaEstatusSATAsync(ws_usuario, ws_password, facturas, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub consultaEstatusSATAsync(ByVal ws_usuario As String, ByVal ws_password As String, ByVal facturas() As facturaCancelaRequest, ByVal userState As Object)
            ' Completion delegate created once and reused.
            If (Me.consultaEstatusSATOperationCompleted Is Nothing) Then
                Me.consultaEstatusSATOperationCompleted = AddressOf Me.OnconsultaEstatusSATOperationCompleted
            End If
            ' Three-element argument array matching the blocking consultaEstatusSAT.
            Me.InvokeAsync("consultaEstatusSAT", New Object() {ws_usuario, ws_password, facturas}, Me.consultaEstatusSATOperationCompleted, userState)
        End Sub
        
        Private Sub OnconsultaEstatusSATOperationCompleted(ByVal arg As Object)
            ' Typed event raised only when subscribed.
            If (Not (Me.consultaEstatusSATCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent consultaEstatusSATCompleted(Me, New consultaEstatusSATCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://ws.pcc.vital.com/", ResponseNamespace:="http://ws.pcc.vital.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal)>  _
        Public Function consultarEstatusSocio(ByVal ws_usuario As String, ByVal ws_password As String, ByVal rfc As String, <System.Xml.Serialization.XmlArrayItemAttribute("item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal facturas() As facturaCancelaRequest, ByVal certificadoB64 As String, ByVal llaveB64 As String) As <System.Xml.Serialization.XmlElementAttribute("return")> respuestaCancelacion
            ' Same six-part request shape as consultarEstatus, sent under the operation name
            ' consultarEstatusSocio.
            Dim results() As Object = Me.Invoke("consultarEstatusSocio", New Object() {ws_usuario, ws_password, rfc, facturas, certificadoB64, llaveB64})
            Return CType(results(0),respuestaCancelacion)
        End Function
        
        '''<remarks/>
        Public Overloads Sub consultarEstatusSocioAsync(ByVal ws_usuario As String, ByVal ws_password As String, ByVal rfc As String, ByVal facturas() As facturaCancelaRequest, ByVal certificadoB64 As String, ByVal llaveB64 As String)
            ' Forwards with a Nothing userState.
            Me.consultarEstatusSocioAsync(ws_usuario, ws_password, rfc, facturas, certificadoB64, llaveB64, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub consultarEstatusSocioAsync(ByVal ws_usuario As String, ByVal ws_password As String, ByVal rfc As String, ByVal facturas() As facturaCancelaRequest, ByVal certificadoB64 As String, ByVal llaveB64 As String, ByVal userState As Object)
            ' Completion delegate created once and reused.
            If (Me.consultarEstatusSocioOperationCompleted Is Nothing) Then
                Me.consultarEstatusSocioOperationCompleted = AddressOf Me.OnconsultarEstatusSocioOperationCompleted
            End If
            ' The argument order must match the blocking consultarEstatusSocio.
            Me.InvokeAsync("consultarEstatusSocio", New Object() {ws_usuario, ws_password, rfc, facturas, certificadoB64, llaveB64}, Me.consultarEstatusSocioOperationCompleted, userState)
        End Sub
        
        Private Sub OnconsultarEstatusSocioOperationCompleted(ByVal arg As Object)
            ' Typed event raised only when subscribed.
            If (Not (Me.consultarEstatusSocioCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent consultarEstatusSocioCompleted(Me, New consultarEstatusSocioCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://ws.pcc.vital.com/", ResponseNamespace:="http://ws.pcc.vital.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal)>  _
        Public Function cancelarComprobantesSocio(ByVal ws_usuario As String, ByVal ws_password As String, ByVal rfc As String, <System.Xml.Serialization.XmlArrayItemAttribute("item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal facturas() As facturaCancelaRequest, ByVal certificadoB64 As String, ByVal llaveB64 As String) As <System.Xml.Serialization.XmlElementAttribute("return")> respuestaCancelacion
            ' Same six-part request as cancelarComprobantes, sent under the operation name
            ' cancelarComprobantesSocio and returning respuestaCancelacion.
            Dim results() As Object = Me.Invoke("cancelarComprobantesSocio", New Object() {ws_usuario, ws_password, rfc, facturas, certificadoB64, llaveB64})
            Return CType(results(0),respuestaCancelacion)
        End Function
        
        '''<remarks/>
        Public Overloads Sub cancelarComprobantesSocioAsync(ByVal ws_usuario As String, ByVal ws_password As String, ByVal rfc As String, ByVal facturas() As facturaCancelaRequest, ByVal certificadoB64 As String, ByVal llaveB64 As String)
            ' Forwards with a Nothing userState.
            Me.cancelarComprobantesSocioAsync(ws_usuario, ws_password, rfc, facturas, certificadoB64, llaveB64, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub cancelarComprobantesSocioAsync(ByVal ws_usuario As String, ByVal ws_password As String, ByVal rfc As String, ByVal facturas() As facturaCancelaRequest, ByVal certificadoB64 As String, ByVal llaveB64 As String, ByVal userState As Object)
            ' Completion delegate created once and reused.
            If (Me.cancelarComprobantesSocioOperationCompleted Is Nothing) Then
                Me.cancelarComprobantesSocioOperationCompleted = AddressOf Me.OncancelarComprobantesSocioOperationCompleted
            End If
            ' The argument order must match the blocking cancelarComprobantesSocio.
            Me.InvokeAsync("cancelarComprobantesSocio", New Object() {ws_usuario, ws_password, rfc, facturas, certificadoB64, llaveB64}, Me.cancelarComprobantesSocioOperationCompleted, userState)
        End Sub
        
        Private Sub OncancelarComprobantesSocioOperationCompleted(ByVal arg As Object)
            ' Typed event raised only when subscribed.
            If (Not (Me.cancelarComprobantesSocioCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent cancelarComprobantesSocioCompleted(Me, New cancelarComprobantesSocioCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://ws.pcc.vital.com/", ResponseNamespace:="http://ws.pcc.vital.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal)>  _
        Public Function aceptarRechazarSolicitud(ByVal ws_usuario As String, ByVal ws_password As String, ByVal rfcReceptor As String, <System.Xml.Serialization.XmlArrayItemAttribute("item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal solicitudes() As folioAceptoRechazo, ByVal certificadoB64 As String, ByVal llaveB64 As String) As <System.Xml.Serialization.XmlElementAttribute("return")> respuestaAceptoRechazo
            ' Takes a folioAceptoRechazo array, written as unqualified "item" elements, and
            ' returns respuestaAceptoRechazo rather than respuestaCancelacion.
            Dim results() As Object = Me.Invoke("aceptarRechazarSolicitud", New Object() {ws_usuario, ws_password, rfcReceptor, solicitudes, certificadoB64, llaveB64})
            Return CType(results(0),respuestaAceptoRechazo)
        End Function
        
        '''<remarks/>
        Public Overloads Sub aceptarRechazarSolicitudAsync(ByVal ws_usuario As String, ByVal ws_password As String, ByVal rfcReceptor As String, ByVal solicitudes() As folioAceptoRechazo, ByVal certificadoB64 As String, ByVal llaveB64 As String)
            ' Forwards with a Nothing userState.
            Me.aceptarRechazarSolicitudAsync(ws_usuario, ws_password, rfcReceptor, solicitudes, certificadoB64, llaveB64, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub aceptarRechazarSolicitudAsync(ByVal ws_usuario As String, ByVal ws_password As String, ByVal rfcReceptor As String, ByVal solicitudes() As folioAceptoRechazo, ByVal certificadoB64 As String, ByVal llaveB64 As String, ByVal userState As Object)
            ' Completion delegate created once and reused.
            If (Me.aceptarRechazarSolicitudOperationCompleted Is Nothing) Then
                Me.aceptarRechazarSolicitudOperationCompleted = AddressOf Me.OnaceptarRechazarSolicitudOperationCompleted
            End If
            ' The argument order must match the blocking aceptarRechazarSolicitud.
            Me.InvokeAsync("aceptarRechazarSolicitud", New Object() {ws_usuario, ws_password, rfcReceptor, solicitudes, certificadoB64, llaveB64}, Me.aceptarRechazarSolicitudOperationCompleted, userState)
        End Sub
        
        Private Sub OnaceptarRechazarSolicitudOperationCompleted(ByVal arg As Object)
            ' Typed event raised only when subscribed.
            If (Not (Me.aceptarRechazarSolicitudCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent aceptarRechazarSolicitudCompleted(Me, New aceptarRechazarSolicitudCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://ws.pcc.vital.com/", ResponseNamespace:="http://ws.pcc.vital.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal)>  _
        Public Function consultaCfdiRelacionados(ByVal ws_usuario As String, ByVal ws_password As String, ByVal rfcReceptor As String, ByVal uuid As String, ByVal certificadoB64 As String, ByVal llaveB64 As String) As <System.Xml.Serialization.XmlElementAttribute("return")> respuestaConsultaRelacionados
            ' Sends a single uuid string instead of an array and returns
            ' respuestaConsultaRelacionados.
            Dim results() As Object = Me.Invoke("consultaCfdiRelacionados", New Object() {ws_usuario, ws_password, rfcReceptor, uuid, certificadoB64, llaveB64})
            Return CType(results(0),respuestaConsultaRelacionados)
        End Function
        
        '''<remarks/>
        Public Overloads Sub consultaCfdiRelacionadosAsync(ByVal ws_usuario As String, ByVal ws_password As String, ByVal rfcReceptor As String, ByVal uuid As String, ByVal certificadoB64 As String, ByVal llaveB64 As String)
            ' Forwards with a Nothing userState.
            Me.consultaCfdiRelacionadosAsync(ws_usuario, ws_password, rfcReceptor, uuid, certificadoB64, llaveB64, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub consultaCfdiRelacionadosAsync(ByVal ws_usuario As String, ByVal ws_password As String, ByVal rfcReceptor As String, ByVal uuid As String, ByVal certificadoB64 As String, ByVal llaveB64 As String, ByVal userState As Object)
            ' Completion delegate created once and reused.
            If (Me.consultaCfdiRelacionadosOperationCompleted Is Nothing) Then
                Me.consultaCfdiRelacionadosOperationCompleted = AddressOf Me.OnconsultaCfdiRelacionadosOperationCompleted
            End If
            ' The argument order must match the blocking consultaCfdiRelacionados.
            Me.InvokeAsync("consultaCfdiRelacionados", New Object() {ws_usuario, ws_password, rfcReceptor, uuid, certificadoB64, llaveB64}, Me.consultaCfdiRelacionadosOperationCompleted, userState)
        End Sub
        
        Private Sub OnconsultaCfdiRelacionadosOperationCompleted(ByVal arg As Object)
            ' Typed event raised only when subscribed.
            If (Not (Me.consultaCfdiRelacionadosCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent consultaCfdiRelacionadosCompleted(Me, New consultaCfdiRelacionadosCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://ws.pcc.vital.com/", ResponseNamespace:="http://ws.pcc.vital.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal)>  _
        Public Function cancelarComprobantes(ByVal ws_usuario As String, ByVal ws_password As String, ByVal rfc As String, <System.Xml.Serialization.XmlArrayItemAttribute("item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal facturas() As facturaCancelaRequest, ByVal certificadoB64 As String, ByVal llaveB64 As String) As <System.Xml.Serialization.XmlElementAttribute("return")> respuestaCancelacion
            ' Six-part request as in consultarEstatus, sent under the operation name
            ' cancelarComprobantes. A SOAP fault surfaces as an exception from Invoke.
            Dim results() As Object = Me.Invoke("cancelarComprobantes", New Object() {ws_usuario, ws_password, rfc, facturas, certificadoB64, llaveB64})
            Return CType(results(0),respuestaCancelacion)
        End Function
        
        '''<remarks/>
        Public Overloads Sub cancelarComprobantesAsync(ByVal ws_usuario As String, ByVal ws_password As String, ByVal rfc As String, ByVal facturas() As facturaCancelaRequest, ByVal certificadoB64 As String, ByVal llaveB64 As String)
            ' Forwards with a Nothing userState.
            Me.cancelarComprobantesAsync(ws_usuario, ws_password, rfc, facturas, certificadoB64, llaveB64, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub cancelarComprobantesAsync(ByVal ws_usuario As String, ByVal ws_password As String, ByVal rfc As String, ByVal facturas() As facturaCancelaRequest, ByVal certificadoB64 As String, ByVal llaveB64 As String, ByVal userState As Object)
            ' Completion delegate created once and reused.
            If (Me.cancelarComprobantesOperationCompleted Is Nothing) Then
                Me.cancelarComprobantesOperationCompleted = AddressOf Me.OncancelarComprobantesOperationCompleted
            End If
            ' The argument order must match the blocking cancelarComprobantes.
            Me.InvokeAsync("cancelarComprobantes", New Object() {ws_usuario, ws_password, rfc, facturas, certificadoB64, llaveB64}, Me.cancelarComprobantesOperationCompleted, userState)
        End Sub
        
        Private Sub OncancelarComprobantesOperationCompleted(ByVal arg As Object)
            ' Typed event raised only when subscribed.
            If (Not (Me.cancelarComprobantesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent cancelarComprobantesCompleted(Me, New cancelarComprobantesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Forwards to the base class, which cancels the pending async call started with the
            ' same userState object.
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Returns True only for an absolute URI whose host equals "localHost" ignoring case and
        ''' whose port is 1024 or higher. The constructor and both sides of the Url setter depend on
        ''' this rule.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Nothing, or the String.Empty instance, counts as not local, so a proxy with no
            ' address yet never triggers the credential logic.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' System.Uri throws for a relative or malformed address, so any such Url assignment
            ' fails at this point.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
End Namespace
