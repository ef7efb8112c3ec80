' Two token-protected GET endpoints read a points promotion by its id: one returns the promotion's
' fields, and the other returns the branches it applies to. Each endpoint first builds an endpoint
' string for error bodies and reads the caller's IP. It then validates the token and returns 401
' before touching the database. A missing promotion gives 404. The branch endpoint either returns
' a single "Todas" placeholder when the promotion covers all branches, or joins branches to the
' promotion's branch link rows.
Imports System.Data.Entity
Imports System.Data.Entity.Infrastructure
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http

Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers
    Partial Public Class PromocionPuntosController
        Inherits System.Web.Http.ApiController

        <HttpGet>
        <Route("promocionPuntos/getPromocionPuntos/{idPromocionPuntos}/{token}")>
        Public Function getPromocionPuntos(<FromUri> idPromocionPuntos As Integer, <FromUri> token As String) As HttpResponseMessage
            ' The endpoint text repeats the route, token included, and is only used inside error
            ' bodies built by CreateError.
            Dim EndPoint As String = $"promocionPuntos/getPromocionPuntos/{idPromocionPuntos}/{token}"
            ' The IP comes from the current ASP.NET request context, so this method must run
            ' inside a live request; it is passed along to token validation.
            Dim ClientIp As String = System.Web.HttpContext.Current.Request.UserHostAddress

            Dim respValidateToken = GlobalFunctions.ValidateToken(token, True, ClientIp)
            ' Validation runs before any query, so a bad token gets 401 whether or not the
            ' promotion exists.
            If Not respValidateToken.Valido Then
                Return MyBase.Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, EndPoint, "El token es inválido"))
            End If

            ' The projection runs inside the query, so only these columns are read. ClienteTxt
            ' follows the Cliente navigation to take its RazonSocial. FirstOrDefault takes the
            ' first match without checking for duplicate ids.
            Dim PromocionPuntos As PromocionPuntosModel = (From p In _dbEntities.PromocionPuntos Where p.IdPromocionPuntos = idPromocionPuntos
                                              Select New PromocionPuntosModel With {
                                                     .IdPromocionPuntos = p.IdPromocionPuntos,
                                                     .Nombre = p.Nombre,
                                                     .IdStatus = p.IdStatus,
                                                     .IdTipoPromocion = p.IdTipoPromocion,
                                                     .IdTipoPublico = p.IdTipoPublico,
                                                     .AplicaProductoMenorPrecio = p.AplicaProductoMenorPrecio,
                                                     .IdTipoCatProdSegCompra = p.IdTipoCatProdSegCompra,
                                                     .IdTipoCatProdSegDescuento = p.IdTipoCatProdSegDescuento,
                                                     .FechaInicial = p.FechaInicial,
                                                     .FechaFinal = p.FechaFinal,
                                                     .Domingo = p.Domingo,
                                                     .Lunes = p.Lunes,
                                                     .Martes = p.Martes,
                                                     .Miercoles = p.Miercoles,
                                                     .Jueves = p.Jueves,
                                                     .Viernes = p.Viernes,
                                                     .Sabado = p.Sabado,
                                                     .HoraInicial = p.HoraInicial,
                                                     .HoraFinal = p.HoraFinal,
                                                     .UrlImagenPoS = p.UrlImagenPoS,
                                                     .UrlImagenWeb = p.UrlImagenWeb,
                                                     .PoS = p.PoS,
                                                     .Web = p.Web,
                                                     .Texto = p.Texto,
                                                     .Monto = p.Monto,
                                                     .Porcentaje = p.Porcentaje,
                                                     .Automatica = p.Automatica,
                                                     .IdCliente = p.IdCliente,
                                                     .ClienteTxt = p.Cliente.RazonSocial,
                                                     .GenerarCodigos = p.GenerarCodigos,
                                                     .CantidadCodigos = p.CantidadCodigos,
                                                     .IdAlmacenTraspaso = p.IdAlmacenTraspaso,
                                                     .AplicaAcumulacion = p.AplicaAcumulacion,
                                                     .AplicaCanje = p.AplicaCanje
                                                     }).FirstOrDefault
            ' Nothing here means no row has this id.
            If PromocionPuntos Is Nothing Then
                Return MyBase.Request.CreateResponse(HttpStatusCode.NotFound, GlobalFunctions.CreateError(HttpStatusCode.NotFound, EndPoint, "La promoción no existe"))
            End If
            ' The text dates are filled after the query because a formatted ToString cannot be
            ' translated by LINQ to Entities. Each becomes eight digits, year then month then day,
            ' with no separators.
            PromocionPuntos.FechaInicialTxt = PromocionPuntos.FechaInicial.ToString("yyyyMMdd")
            PromocionPuntos.FechaFinalTxt = PromocionPuntos.FechaFinal.ToString("yyyyMMdd")

            ' The response is 200 with the model, holding both the original dates and their text
            ' forms.
            Return MyBase.Request.CreateResponse(HttpStatusCode.OK, PromocionPuntos)

        End Function

        <HttpGet>
        <Route("promocionPuntos/getAllPromocionPuntosSucursal/{idPromocionPuntos}/{token}")>
        Public Function getAllPromocionSucursal(<FromUri> idPromocionPuntos As Integer, <FromUri> token As String) As HttpResponseMessage
            Dim EndPoint As String = $"promocionPuntos/getAllPromocionPuntosSucursal/{idPromocionPuntos}/{token}"
            Dim ClientIp As String = System.Web.HttpContext.Current.Request.UserHostAddress

            ' The token is checked exactly as in getPromocionPuntos, and the second argument is
            ' also True here.
            Dim respValidateToken = GlobalFunctions.ValidateToken(token, True, ClientIp)
            If Not respValidateToken.Valido Then
                Return MyBase.Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, EndPoint, "El token es inválido"))
            End If

            ' SingleOrDefault returns Nothing when no promotion has this id, which gives a 404,
            ' and throws when more than one has it.
            Dim promocionPuntos = (From p In _dbEntities.PromocionPuntos Where p.IdPromocionPuntos = idPromocionPuntos
                                   Select p).SingleOrDefault
            If promocionPuntos Is Nothing Then
                Return MyBase.Request.CreateResponse(HttpStatusCode.NotFound, GlobalFunctions.CreateError(HttpStatusCode.NotFound, EndPoint, "La promoción no existe"))
            End If

            ' The result starts empty and is replaced in the Else branch, so a promotion with no
            ' link rows returns an empty list with 200, not 404.
            Dim result As New List(Of SucursalModel)

            ' When TodasSucursales is set, the link table is never read. The reply is one
            ' placeholder entry with IdSucursal "000" and text "Todas", and its other fields are
            ' left at their defaults.
            If promocionPuntos.TodasSucursales Then
                result.Add(New SucursalModel With {.IdSucursal = "000", .SucursalTxt = "Todas"})
            Else
                ' The inner join keeps only branches that have a link row for this promotion, and
                ' sorts them by each branch's Orden. SucursalTxt joins id and name with a space,
                ' so branch "012" named "Centro" gives "012 Centro".
                result = (From s In _dbEntities.Sucursal
                          Join ps In _dbEntities.PromocionPuntosSucursal On s.IdSucursal Equals ps.IdSucursal
                          Where ps.IdPromocionPuntos = idPromocionPuntos
                          Order By s.Orden
                          Select New SucursalModel With {
                              .IdSucursal = s.IdSucursal,
                              .SucursalTxt = s.IdSucursal & " " & s.Nombre,
                              .IdConcesion = s.IdConcesion,
                              .IdAlmacen = s.IdAlmacen,
                              .IdStatus = s.IdStatus,
                              .IdTipoSucursal = s.IdTipoSucursal
                          }).ToList
            End If


            ' The list holds either the single placeholder or zero or more linked branches.
            Return MyBase.Request.CreateResponse(HttpStatusCode.OK, result)


        End Function

    End Class
End Namespace
