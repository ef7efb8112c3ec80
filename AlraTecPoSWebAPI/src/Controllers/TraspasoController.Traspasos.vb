' Exposes two GET endpoints for stock transfers between branches. Each first checks the route
' token against the caller's host address and returns 401 with an error body if it is invalid. One
' reads shipped transfer quantities of a single product from the current day onward, switching to
' the warehouse connection on the central server, and turns each row into a transfer model holding
' one product. The other picks a product-list helper by transfer type and returns that list sorted
' by product code.
Imports System.Data.Entity
Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Web
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports SKIA.PrintTicket

Namespace Controllers
    Partial Public Class TraspasoController
        Inherits System.Web.Http.ApiController

#Region "Traspasos entre sucursal"


        <HttpGet()>
        <Route("traspaso/getAllTraspasosAllSucursales/{codigo}/{token}")>
        Public Function getAllTraspasosAllSucursales(<FromUri()> codigo As String, <FromUri()> token As String) As HttpResponseMessage
            Dim urlAPI As String = "traspaso/getAllTraspasosAllSucursales/" & codigo & "/" & token
            Dim userHost As String = HttpContext.Current.Request.UserHostAddress
            If GlobalFunctions.ValidateToken(token, False, userHost).Valido = False Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, urlAPI, "El token es inválido"))
            End If

            ' The cutoff is today's date in Mexico time, sent as a yyyy-MM-dd string, so
            ' FechaEnvio >= @fechaTxt keeps shipments from midnight of that day onward.
            Dim fecha As DateTime = GlobalFunctions.MexicoTime(Now)
            Dim fechaTxt As String = fecha.ToString("yyyy-MM-dd")

            ' Only tags of process TRA on orders with status ENV count. Grouping also on IdPedido
            ' and folio gives one row per order rather than per branch, so a branch with two
            ' shipped orders of the product appears twice, each with its own summed quantity.
            Dim SqlQuery As String = "SELECT 
									p.IdSucursal, suc.IdAlmacen + ' - ' + suc.Nombre as SucursalTxt, 
									p.IdStatus, sts.nombre as StatusTxt,
									t.codigoProducto, pp.Nombre as ProductoTxt, 
									sum(t.Cantidad) as CantidadTraspaso
								FROM pedido p
									JOIN tag t ON t.IdPedido = p.IdPedido
									JOIN Sucursal suc ON p.IdSucursal = suc.IdSucursal
									JOIN Producto pp ON pp.IdProducto = t.IdProducto
									JOIN Status sts ON sts.IdStatus = p.IdStatus
								WHERE t.IdTipoProceso = 'TRA' 
									AND p.IdStatus = 'ENV'
									AND p.FechaEnvio >= @fechaTxt
									AND t.CodigoProducto = @codigo
								GROUP BY 
									p.IdSucursal, suc.IdAlmacen, suc.Nombre, 
									p.IdPedido, p.folio, 
									p.IdStatus, sts.nombre,
									t.codigoProducto, pp.Nombre, pp.IdCategoria"
            ' Both route values are bound as SQL parameters instead of being concatenated into the
            ' query text.
            Dim params As New List(Of SqlParameter)
            params.Add(New SqlParameter("@fechaTxt", fechaTxt))
            params.Add(New SqlParameter("@codigo", codigo))

            Dim cx = New AlraTecPoSEntities
            ' On the central server, the query runs against the AlraTecAlmacenCnx connection
            ' instead of the default one.
            If My.Settings.ServidorCentral = True Then
                cx.Dispose()
                cx = New AlraTecPoSEntities("AlraTecAlmacenCnx")
            End If
            Dim tmpEntity As List(Of ProductoModel)
            ' The Finally disposes the context even when the query throws, and the exception still
            ' reaches the caller.
            Try
                tmpEntity = cx.Database.SqlQuery(Of ProductoModel)(SqlQuery, params.ToArray()).ToList()
            Finally
                cx.Dispose()
            End Try

            Dim lstTraspasos = New List(Of TraspasoModel)
            ' Each grouped row becomes its own TraspasoModel with a one-element product list; rows
            ' are not merged by branch.
            For Each item In tmpEntity
                Dim traspaso = New TraspasoModel
                traspaso.IdSucursal = item.IdSucursal
                traspaso.SucursalTxt = item.SucursalTxt
                traspaso.IdStatus = item.IdStatus
                traspaso.StatusTxt = item.StatusTxt
                Dim newProducto = New ProductoSaveModel
                newProducto.CodigoProducto = item.CodigoProducto
                newProducto.ProductoTxt = item.ProductoTxt
                newProducto.CantidadTraspaso = item.CantidadTraspaso
                traspaso.AllProductos = New List(Of ProductoSaveModel)
                traspaso.AllProductos.Add(newProducto)
                lstTraspasos.Add(traspaso)
            Next

            Return Request.CreateResponse(HttpStatusCode.OK, lstTraspasos)
        End Function

#End Region

        <HttpGet()>
        <Route("traspaso/getAllProductos/{tipo}/{idTraspaso}/{token}")>
        Public Function getAllProductos(<FromUri()> tipo As String, <FromUri()> idTraspaso As String, <FromUri()> token As String) As HttpResponseMessage
            Dim urlAPI As String = "traspaso/getAllProductos/" & idTraspaso & "/" & token
            Dim userHost As String = HttpContext.Current.Request.UserHostAddress
            If GlobalFunctions.ValidateToken(token, True, userHost).Valido = False Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, urlAPI, "El token es inválido"))
            End If

            ' An unrecognised tipo leaves this list empty, so the endpoint answers 200 with no
            ' products; the tipo comparisons are case-sensitive.
            Dim lstProductos As New List(Of ProductoTraspasoModel)
            If tipo = "PT" Then
                ' The id is parsed as Int64 and then narrowed; non-numeric text throws
                ' FormatException and a value outside the Int32 range throws OverflowException,
                ' and neither is caught here.
                lstProductos = getAllPedidoProductos(CInt(Convert.ToInt64(idTraspaso)))
            ElseIf tipo = "PTSinPedido" Then
                lstProductos = getAllTraspasoPTProductos(CInt(Convert.ToInt64(idTraspaso)))
            ElseIf tipo = "CV" Then
                lstProductos = getAllTraspasoCVProductos(CInt(Convert.ToInt64(idTraspaso)))
            ElseIf tipo = "Suc" Then
                ' For Suc the id is passed through as text without parsing.
                lstProductos = getAllTraspasoSucProductos(idTraspaso)
            End If

            ' Sorting by length first and then by text puts numeric-looking codes in natural
            ' order, giving "9", "10", "100" instead of "10", "100", "9".
            lstProductos = (From a In lstProductos
                            Order By a.CodigoProducto.Length, a.CodigoProducto
                            Select a).ToList()

            Return Request.CreateResponse(HttpStatusCode.OK, lstProductos)
        End Function

    End Class
End Namespace
