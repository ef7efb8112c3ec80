Option Strict Off
Option Explicit On

' Completion delegates of the asynchronous calls of WSCancelacionesImpService.
' This file is compiled by both CFDI libraries (AlraTecPoSCFDI links it).
Namespace wsCancelacion
    
    ''' <summary>
    ''' Each delegate takes sender plus an args type named after one operation. A handler written
    ''' for one operation's completion event therefore cannot be attached to another's, because the
    ''' delegate types differ.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub obtenerPeticionesPendientesCompletedEventHandler(ByVal sender As Object, ByVal e As obtenerPeticionesPendientesCompletedEventArgs)
    
    ''' <summary>
    ''' consultarEstatus and consultaEstatusSAT are separate operations, each with its own delegate
    ''' and its own args type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub consultarEstatusCompletedEventHandler(ByVal sender As Object, ByVal e As consultarEstatusCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub consultaEstatusSATCompletedEventHandler(ByVal sender As Object, ByVal e As consultaEstatusSATCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub consultarEstatusSocioCompletedEventHandler(ByVal sender As Object, ByVal e As consultarEstatusSocioCompletedEventArgs)
    
    ''' <summary>
    ''' The Socio cancellation has a delegate distinct from the cancelarComprobantes one below, so
    ''' the two completion events take different handlers.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub cancelarComprobantesSocioCompletedEventHandler(ByVal sender As Object, ByVal e As cancelarComprobantesSocioCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub aceptarRechazarSolicitudCompletedEventHandler(ByVal sender As Object, ByVal e As aceptarRechazarSolicitudCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub consultaCfdiRelacionadosCompletedEventHandler(ByVal sender As Object, ByVal e As consultaCfdiRelacionadosCompletedEventArgs)
    
    ''' <summary>
    ''' CFDI.Cancelar calls cancelarComprobantes synchronously, so this handler type is not on its
    ''' path. wsTimbrado declares a delegate with the same name, and only the namespace keeps the
    ''' two apart.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub cancelarComprobantesCompletedEventHandler(ByVal sender As Object, ByVal e As cancelarComprobantesCompletedEventArgs)
    
End Namespace
