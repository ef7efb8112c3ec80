' Two GET endpoints return the categories and the products linked to one points promotion. Each
' checks the token against the caller's host address and answers 401 with an error body if it is
' invalid. Otherwise it joins a catalog table with the promotion's link table through the shared
' _dbEntities context and returns the list with 200.
Imports System.Data.Entity
Imports System.Linq
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers
    Partial Public Class PromocionPuntosController
        Inherits ApiController

        <HttpGet>
        <Route("promocionPuntos/getAllPromocionPuntosCategoria/{idPromocionPuntos}/{token}")>
        Public Function getAllPromocionPuntosCategoria(<FromUri> idPromocionPuntos As Integer, <FromUri> token As String) As HttpResponseMessage
            ' The name includes the token and is used only to label the error body when the token
            ' check fails.
            Dim serviceName As String = "promocionPuntos/getAllPromocionPuntosCategoria/" & idPromocionPuntos & "/" & token

            Dim hostAddress As String = HttpContext.Current.Request.UserHostAddress
            Dim tokenResult As TokenModel = GlobalFunctions.ValidateToken(token, True, hostAddress)

            If Not tokenResult.Valido Then Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, serviceName, "El token es inválido"))

            ' Because this is an inner join, categories with no link row for this promotion are
            ' left out. IdTipoCompraDescuento comes from the link row, not the category. If
            ' nothing matches, an empty list is still returned with 200.
            Dim categoriaModels = (From c In _dbEntities.Categoria Join pc In _dbEntities.PromocionPuntosCategoria On c.IdCategoria Equals pc.IdCategoria Where pc.IdPromocionPuntos = idPromocionPuntos Order By c.Orden
                                   Select New CategoriaModel() With {.IdCategoria = c.IdCategoria, .Nombre = c.Nombre, .IdTipoCompraDescuento = pc.IdTipoCompraDescuento, .Orden = c.Orden}).ToList()
            Return Request.CreateResponse(HttpStatusCode.OK, categoriaModels)
        End Function

        <HttpGet>
        <Route("promocionPuntos/getAllPromocionPuntosProducto/{idPromocionPuntos}/{token}")>
        Public Function getAllPromocionProducto(<FromUri> idPromocionPuntos As Integer, <FromUri> token As String) As HttpResponseMessage
            Dim serviceName As String = "promocionPuntos/getAllPromocionPuntosProducto/" & idPromocionPuntos & "/" & token

            Dim hostAddress As String = HttpContext.Current.Request.UserHostAddress
            Dim tokenResult As TokenModel = GlobalFunctions.ValidateToken(token, True, hostAddress)

            If Not tokenResult.Valido Then Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, serviceName, "El token es inválido"))

            ' Sorting by code length before the code gives numeric-like order for digit codes:
            ' "9", "10", "100" rather than "10", "100", "9".
            Dim productoModels = (From p In _dbEntities.Producto Join pp In _dbEntities.PromocionPuntosProducto On p.IdProducto Equals pp.IdProducto Where pp.IdPromocionPuntos = idPromocionPuntos Order By p.CodigoProducto.Length, p.CodigoProducto
                                  Select New ProductoModel() With {.IdProducto = p.IdProducto, .CodigoProducto = p.CodigoProducto, .Nombre = p.Nombre, .IdCategoria = p.IdCategoria, .IdTipoCompraDescuento = pp.IdTipoCompraDescuento}).ToList()
            Return Request.CreateResponse(HttpStatusCode.OK, productoModels)
        End Function

    End Class
End Namespace
