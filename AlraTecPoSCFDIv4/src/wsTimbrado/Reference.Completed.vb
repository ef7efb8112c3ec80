Option Strict Off
Option Explicit On

' Completion delegates and event data of the asynchronous calls of WSTimbradoRFCImpService.
' This file is compiled by both CFDI libraries (AlraTecPoSCFDI links it).
Namespace wsTimbrado
    
    ''' <summary>
    ''' Every operation here pairs a delegate with an args class derived from
    ''' AsyncCompletedEventArgs. The args class holds the call's return values next to the error,
    ''' cancelled flag and user state the base class keeps.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub timbrarComprobanteSocioCompletedEventHandler(ByVal sender As Object, ByVal e As timbrarComprobanteSocioCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class timbrarComprobanteSocioCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' These are the finished call's return values, stored untyped. Result reads only element
        ''' 0.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' The constructor is Friend, so only code in this assembly builds these args. exception,
        ''' cancelled and userState go to the base class, which exposes them as Error, Cancelled and
        ''' UserState.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As respuestaTimbrado
            Get
                ' This throws when the call failed or was cancelled: a TargetInvocationException
                ' wrapping Error, or an InvalidOperationException for Cancelled. Handlers should
                ' test e.Error and e.Cancelled before reading Result, and because the check comes
                ' first, results is never indexed after a failure.
                Me.RaiseExceptionIfNecessary
                ' With Option Strict Off, this CType converts at run time. A Nothing element stays
                ' Nothing, while an element of another type throws InvalidCastException.
                Return CType(Me.results(0),respuestaTimbrado)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' This is a separate type from the wsCancelacion delegate of the same name. Its Result is
    ''' cancelacionVital (acuse, ecArray, error, estatus), not the response with valido and
    ''' estatusUuids that CFDI.Cancelar reads.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub cancelarComprobantesCompletedEventHandler(ByVal sender As Object, ByVal e As cancelarComprobantesCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class cancelarComprobantesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As cancelacionVital
            Get
                Me.RaiseExceptionIfNecessary
                ' Result hands back the cancelacionVital as received. Per-UUID outcomes are in its
                ' ecArray, and the caller still has to look through those entries.
                Return CType(Me.results(0),cancelacionVital)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Timbrado.Timbrar calls timbrarComprobanteCorreo synchronously, so these args appear only
    ''' when the asynchronous form of that operation is used.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub timbrarComprobanteCorreoCompletedEventHandler(ByVal sender As Object, ByVal e As timbrarComprobanteCorreoCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class timbrarComprobanteCorreoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Four of the six args classes here (Socio, Correo, Sello, Txt) return respuestaTimbrado.
        ''' Timbrado.Timbrar reads valido, uuid, codigoError, mensaje, xmlString and timbreBytes
        ''' from that type.
        ''' </summary>
        Public ReadOnly Property Result() As respuestaTimbrado
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),respuestaTimbrado)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub timbrarComprobanteSelloCompletedEventHandler(ByVal sender As Object, ByVal e As timbrarComprobanteSelloCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class timbrarComprobanteSelloCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As respuestaTimbrado
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),respuestaTimbrado)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub timbrarComprobanteMasivoCompletedEventHandler(ByVal sender As Object, ByVal e As timbrarComprobanteMasivoCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class timbrarComprobanteMasivoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' The batch operation returns one respuestaTimbradoLista for the whole batch rather than a
        ''' respuestaTimbrado. Each invoice's result has to be taken from its lote array.
        ''' </summary>
        Public ReadOnly Property Result() As respuestaTimbradoLista
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),respuestaTimbradoLista)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub timbrarComprobanteTxtCompletedEventHandler(ByVal sender As Object, ByVal e As timbrarComprobanteTxtCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class timbrarComprobanteTxtCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' This follows the same throw-then-cast path as the other args classes, so a failed Txt
        ''' call surfaces only when Result is read.
        ''' </summary>
        Public ReadOnly Property Result() As respuestaTimbrado
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),respuestaTimbrado)
            End Get
        End Property
    End Class
    
End Namespace
