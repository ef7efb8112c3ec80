' Two GET endpoints list the categories and the products linked to one promotion. Each endpoint
' first checks the token against the caller's IP address and answers 401 with an error body if it
' fails. Otherwise it joins the base table with the promotion's link table in _dbEntities and
' answers 200 with the list. Each item also carries the link row's IdTipoCompraDescuento.
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports System.Web.Http.Description
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers

    Partial Public Class PromocionController
        Inherits ApiController

        <HttpGet>
        <Route("promocion/getAllPromocionCategoria/{idPromocion}/{token}")>
        Public Function getAllPromocionCategoria(<FromUri> idPromocion As Integer, <FromUri> token As String) As HttpResponseMessage
            ' This path string is used only in the 401 error payload, and it includes the token
            ' exactly as received.
            Dim path As String = "promocion/getPromocionCategoria/" & idPromocion & "/" & token

            Dim requestIP As String = System.Web.HttpContext.Current.Request.UserHostAddress
            Dim validToken As TokenModel = GlobalFunctions.ValidateToken(token, True, requestIP)
            ' The method returns early here, so the query never runs for an invalid token.
            If Not validToken.Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, path, "El token es inválido"))
            End If

            ' The inner join drops any category with no link row for this promotion. An unknown
            ' idPromocion therefore yields an empty list, not an error. CInt converts Orden to the
            ' model's Integer field.
            Dim categorias As List(Of CategoriaModel) = (From c In _dbEntities.Categoria Join pc In _dbEntities.PromocionCategoria On c.IdCategoria Equals pc.IdCategoria Where pc.IdPromocion = idPromocion Order By c.Orden Select New CategoriaModel With {
                                                             .IdCategoria = c.IdCategoria,
                                                             .Nombre = c.Nombre,
                                                             .IdTipoCompraDescuento = pc.IdTipoCompraDescuento,
                                                             .Orden = CInt(c.Orden)
                                                         }).ToList

            ' An empty list is still returned with status 200.
            Return Request.CreateResponse(HttpStatusCode.OK, categorias)
        End Function

        <HttpGet>
        <Route("promocion/getAllPromocionProducto/{idPromocion}/{token}")>
        Public Function getAllPromocionProducto(<FromUri> idPromocion As Integer, <FromUri> token As String) As HttpResponseMessage
            Dim path As String = "promocion/getPromocionProducto/" & idPromocion & "/" & token

            Dim requestIP As String = System.Web.HttpContext.Current.Request.UserHostAddress
            Dim validToken As TokenModel = GlobalFunctions.ValidateToken(token, True, requestIP)
            If Not validToken.Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, path, "El token es inválido"))
            End If

            ' Sorting by code length before the code itself orders codes of the same form
            ' numerically. For example, "9" comes before "10", while a plain string sort would put
            ' "10" first.
            Dim productos As List(Of ProductoModel) = (From p In _dbEntities.Producto Join pp In _dbEntities.PromocionProducto On p.IdProducto Equals pp.IdProducto Where pp.IdPromocion = idPromocion Order By p.CodigoProducto.Length, p.CodigoProducto Select New ProductoModel With {
                                                           .IdProducto = p.IdProducto,
                                                           .CodigoProducto = p.CodigoProducto,
                                                           .Nombre = p.Nombre,
                                                           .IdCategoria = p.IdCategoria,
                                                           .IdTipoCompraDescuento = pp.IdTipoCompraDescuento
                                                       }).ToList

            Return Request.CreateResponse(HttpStatusCode.OK, productos)
        End Function

    End Class

End Namespace
