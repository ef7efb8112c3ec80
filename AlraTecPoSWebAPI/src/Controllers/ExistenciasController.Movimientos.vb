' Returns the dated stock movements of one product in one branch between two dates, each with a
' running stock balance. The request is rejected as unauthorized unless the token validates for
' the caller's host. The initial-stock row, inventories, entradas, salidas and cancelaciones are
' gathered in that order, then sorted by date and walked once to carry the balance forward.
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports System.Data.Entity
Imports AlraTec.PoS.WebAPI.Models
Imports System.Net
Imports System.Web.Http.Results
Imports System.Net.Http
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports AlraTec.PoS.ClassLibrary.B1
Imports Flurl
Imports Flurl.Http
Namespace Controllers
    Partial Public Class ExistenciasController
        Inherits System.Web.Http.ApiController

        'Movimientos de Productos en una Sucursal 
        <Route("existencias/getAllMovimientos/{idSucursal}/{idProducto}/{fechaInicialTxt}/{fechaFinalTxt}/{token}")> _
        <HttpGet()> _
        Public Async Function getAllMovimientosAsync(<FromUri()> idSucursal As String, <FromUri()> idProducto As String, <FromUri()> fechaInicialTxt As String, <FromUri()> fechaFinalTxt As String, <FromUri()> token As String) As Task(Of HttpResponseMessage)
            Const metodo As String = "existencias/getAllMovimientos"
            ' Rebuilt from the route values only so an error can name the request that failed.
            Dim requestUri = metodo & "/" & idSucursal & "/" & idProducto & "/" & fechaInicialTxt & "/" & fechaFinalTxt & "/" & token
            Dim hostName = System.Web.HttpContext.Current.Request.UserHostAddress
            Dim validacionToken = GlobalFunctions.ValidateToken(token, True, hostName)
            If Not validacionToken.Valido Then
                Return Me.Request.CreateResponse(Of ErrorModel)(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(System.Net.HttpStatusCode.Unauthorized, requestUri, "El token es inválido"))
            End If

            Dim fechaInicial = GlobalFunctions.DateFromWebApp(fechaInicialTxt)
            Dim fechaFinal = GlobalFunctions.DateFromWebApp(fechaFinalTxt)

            ' Yields Nothing when no product matches, and that value is still passed to every
            ' helper below.
            Dim idProductoTxt = (From p In _dbEntities.Producto
                                 Where p.IdProducto = idProducto
                                 Select p.CodigoProducto).FirstOrDefault()

            Dim existenciasIniciales As New List(Of ExistenciasSAPModel)()
            ' The same list goes to the entrada, salida and cancelación helpers in that order, so
            ' anything one leaves in it is seen by the next.
            Dim idOrdenesCV As New List(Of ExistenciasSAPModel)()

            Dim movimientos = New List(Of ProductoMovimientoModel)()
            movimientos.Add(AddExistenciasIniciales(idSucursal, idProducto, idProductoTxt, fechaInicial, existenciasIniciales))
            movimientos.AddRange(AddInventarios(idSucursal, idProducto, idProductoTxt, fechaInicial, fechaFinal))
            movimientos.AddRange(AddEntradas(idSucursal, idProducto, idProductoTxt, fechaInicial, fechaFinal, idOrdenesCV))
            movimientos.AddRange(AddSalidas(idSucursal, idProducto, idProductoTxt, fechaInicial, fechaFinal, idOrdenesCV))
            movimientos.AddRange(AddCancelaciones(idSucursal, idProducto, idProductoTxt, fechaInicial, fechaFinal, idOrdenesCV))
            ' OrderBy is stable, so movements with equal dates keep the order in which they were
            ' added above.
            movimientos = movimientos.OrderBy(Function(a) a.Fecha).Select(Function(a) a).ToList()

            ' For E rows, S rows and VEN cancellations the balance is the running total plus the
            ' row's quantity: 10 then an entrada of 5 gives 15. Any other row keeps its own
            ' CantidadExistencias, which becomes the new base.
            Dim contador As Integer = 0
            For Each mov In movimientos
                If mov.IdTipoMovimiento = "E" Then
                    mov.CantidadExistencias = contador + mov.CantidadEntrada
                End If

                If mov.IdTipoMovimiento = "S" Then
                    mov.CantidadExistencias = contador + mov.CantidadSalida
                End If

                If mov.IdTipoMovimiento = "C" And mov.IdTipoProceso = "VEN" Then
                    mov.CantidadExistencias = contador + mov.CantidadEntrada
                End If

                contador = mov.CantidadExistencias
            Next

            Return Me.Request.CreateResponse(Of List(Of ProductoMovimientoModel))(HttpStatusCode.OK, movimientos)
        End Function
    End Class
End Namespace
