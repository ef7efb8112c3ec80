' Two token-guarded read endpoints for promotions: one returns a single promotion as a
' PromocionModel, and the other lists the branches a promotion applies to. Each builds a
' urlService string used only in error bodies. Each then validates the token against the caller's
' IP and returns 401 before any query. Both read through the controller's _dbEntities context and
' answer 404 when the id matches no promotion. Otherwise they return 200 with the model or list as
' the body.
Imports System.Data.Entity
Imports System.Data.Entity.Validation
Imports System.Web.Http
Imports System.Net
Imports System.Net.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports System.ComponentModel
Imports OfficeOpenXml
Imports System.Web


Namespace Controllers
    Partial Public Class PromocionController
        Inherits System.Web.Http.ApiController

        <HttpGet(), Route("promocion/getPromocion/{idPromocion}/{token}")>
        Public Function getPromocion(<FromUri> ByVal idPromocion As Integer, <FromUri> ByVal token As String) As HttpResponseMessage
            ' The path text, token included, is echoed only inside error responses so the client
            ' can see which call failed.
            Dim urlService As String = "promocion/getPromocion/" & idPromocion & "/" & token
            Dim ip = HttpContext.Current.Request.UserHostAddress

            ' The token is checked together with the caller's address from the current HTTP
            ' context; any result whose Valido is False stops the request here with 401, so no
            ' database work happens for a rejected token.
            Dim resp = GlobalFunctions.ValidateToken(token, True, ip)
            If Not resp.Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, urlService, "El token es inválido"))
            End If

            Dim promociones = _dbEntities.Promocion
            ' The projection into PromocionModel runs inside the query, so only these columns are
            ' read and the client's RazonSocial comes through the Cliente navigation in the same
            ' query; FirstOrDefault yields Nothing when the id has no row.
            Dim p As PromocionModel = (From q In promociones
                                       Where q.IdPromocion = idPromocion
                                       Select New PromocionModel With {
                                            .IdPromocion = q.IdPromocion,
                                            .Nombre = q.Nombre,
                                            .IdStatus = q.IdStatus,
                                            .IdTipoPromocion = q.IdTipoPromocion,
                                            .IdTipoPublico = q.IdTipoPublico,
                                            .AplicaProductoMenorPrecio = q.AplicaProductoMenorPrecio,
                                            .IdTipoCatProdSegCompra = q.IdTipoCatProdSegCompra,
                                            .IdTipoCatProdSegDescuento = q.IdTipoCatProdSegDescuento,
                                            .FechaInicial = q.FechaInicial,
                                            .FechaFinal = q.FechaFinal,
                                            .Domingo = q.Domingo,
                                            .Lunes = q.Lunes,
                                            .Martes = q.Martes,
                                            .Miercoles = q.Miercoles,
                                            .Jueves = q.Jueves,
                                            .Viernes = q.Viernes,
                                            .Sabado = q.Sabado,
                                            .HoraInicial = q.HoraInicial,
                                            .HoraFinal = q.HoraFinal,
                                            .UrlImagenPoS = q.UrlImagenPoS,
                                            .UrlImagenWeb = q.UrlImagenWeb,
                                            .PoS = q.PoS,
                                            .Web = q.Web,
                                            .Texto = q.Texto,
                                            .Monto = q.Monto,
                                            .Porcentaje = q.Porcentaje,
                                            .Automatica = q.Automatica,
                                            .IdCliente = q.IdCliente,
                                            .ClienteTxt = q.Cliente.RazonSocial,
                                            .GenerarCodigos = q.GenerarCodigos,
                                            .CantidadCodigos = q.CantidadCodigos,
                                            .IdAlmacenTraspaso = q.IdAlmacenTraspaso
                                           }).FirstOrDefault
            If p Is Nothing Then
                Return Request.CreateResponse(HttpStatusCode.NotFound, GlobalFunctions.CreateError(HttpStatusCode.NotFound, urlService, "La promoción no existe"))
            End If
            ' The text forms are filled after the query has run, since a format string like this
            ' is applied in memory rather than in SQL; each date becomes eight digits, year then
            ' zero-padded month and day, so day 3 of month 9 ends in 0903.
            p.FechaInicialTxt = p.FechaInicial.ToString("yyyyMMdd")
            p.FechaFinalTxt = p.FechaFinal.ToString("yyyyMMdd")

            Return Request.CreateResponse(HttpStatusCode.OK, p)
        End Function

        <HttpGet(), Route("promocion/getAllPromocionSucursal/{idPromocion}/{token}")>
        Public Function getAllPromocionSucursal(<FromUri> ByVal idPromocion As Integer, <FromUri> ByVal token As String) As HttpResponseMessage
            Dim urlService As String = "promocion/getPromocionSucursal/" & idPromocion & "/" & token
            Dim ip = HttpContext.Current.Request.UserHostAddress

            Dim resp = GlobalFunctions.ValidateToken(token, True, ip)
            If Not resp.Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, urlService, "El token es inválido"))
            End If

            Dim promociones = _dbEntities.Promocion
            ' SingleOrDefault returns Nothing when no promotion has this id, so the branch lookup
            ' never runs for a missing promotion.
            Dim promocion As ClassLibrary.Promocion = (From p In promociones
                                                       Where p.IdPromocion = idPromocion
                                                       Select p).SingleOrDefault()
            If promocion Is Nothing Then
                Return Request.CreateResponse(HttpStatusCode.NotFound, GlobalFunctions.CreateError(HttpStatusCode.NotFound, urlService, "La promoción no existe"))
            End If

            ' The list starts empty so the response body is always a list, even when the promotion
            ' has no branch rows.
            Dim listSucursales As New List(Of SucursalModel)

            ' A promotion marked for all branches is answered with a single pseudo-branch whose id
            ' is "000" and text "Todas" instead of listing every branch, so callers must recognise
            ' that marker.
            If promocion.TodasSucursales Then
                listSucursales.Add(New SucursalModel With {.IdSucursal = "000", .SucursalTxt = "Todas"})
            Else
                ' Only branches linked through PromocionSucursal rows for this promotion are
                ' returned, sorted by the branch Orden column; SucursalTxt joins id and name with
                ' a space, so id "012" named "Norte" shows as "012 Norte".
                listSucursales = (From s In _dbEntities.Sucursal
                                  Join ps In _dbEntities.PromocionSucursal On s.IdSucursal Equals ps.IdSucursal
                                  Where ps.IdPromocion = idPromocion
                                  Order By s.Orden
                                  Select New SucursalModel With
                                  {
                                      .IdSucursal = s.IdSucursal,
                                      .SucursalTxt = s.IdSucursal & " " & s.Nombre,
                                      .IdConcesion = s.IdConcesion,
                                      .IdAlmacen = s.IdAlmacen,
                                      .IdStatus = s.IdStatus,
                                      .IdTipoSucursal = s.IdTipoSucursal
                                  }).ToList()
            End If

            ' A promotion with no linked branches and TodasSucursales off still gets 200, with an
            ' empty list.
            Return Request.CreateResponse(HttpStatusCode.OK, listSucursales)
        End Function

    End Class

End Namespace
