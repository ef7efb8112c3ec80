' Serves two token-checked GET endpoints that read web products from the controller's _dbEntities
' context and return them as ProductoWebModel objects. Each call first validates the device UUID
' and token with GlobalFunctions.ValidatePublicToken and answers 401 with an error body if that
' check fails. The list endpoint filters and sorts products, then runs a second query over
' ProductoWebTamano to attach one PoS image URL to each product. The single endpoint takes its
' image URLs directly from the product row.
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers
    Partial Public Class ProductoController
        Inherits ApiController


        <HttpGet>
        <Route("producto/getAllProductosWeb/{categoriaWebTxt}/{busquedaTxt}/{deviceUUID}/{token}")>
        Public Function getAllProductosWeb(<FromUri> categoriaWebTxt As String, <FromUri> busquedaTxt As String, <FromUri> deviceUUID As String, <FromUri> token As String) As HttpResponseMessage
            Dim validationResult As TokenModel
            Dim methodName As String
            Dim userHostAddress = System.Web.HttpContext.Current.Request.UserHostAddress
            Dim productoWebModels As List(Of ProductoWebModel)
            Dim productoWebIds As List(Of Integer)


            ' The route text, rebuilt from the arguments, labels the error body that is created
            ' when the token is rejected.
            methodName = "producto/getAllProductosWeb/" & categoriaWebTxt & "/" & busquedaTxt & "/" & deviceUUID & "/" & token
            validationResult = GlobalFunctions.ValidatePublicToken(deviceUUID, token)
            If Not validationResult.Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized,
                                              GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, methodName, "El token es inválido"))
            End If

            ' A dash in the search slot is turned into "*-*" and then upper-cased, so the name
            ' filter matches only names containing that literal text. Case is ignored because both
            ' sides of the comparison are upper-cased.
            If busquedaTxt = "-" Then busquedaTxt = "*-*"
            busquedaTxt = busquedaTxt.ToUpper
            ' Only products with status "A" are returned. A product qualifies if its category name
            ' equals categoriaWebTxt exactly or its name contains the search text. For example,
            ' category "X" with search "-" gives every active product in X plus any whose name
            ' contains "*-*".
            productoWebModels = (From p As ProductoWeb In _dbEntities.ProductoWeb
                                 Where p.IdStatus = "A" And (p.CategoriaWeb.Nombre = categoriaWebTxt Or p.Nombre.ToUpper.Contains(busquedaTxt))
                                 Order By p.Nombre
                                 Select New ProductoWebModel With {.IdProductoWeb = p.IdProductoWeb,
                                     .Nombre = p.Nombre,
                                     .IdStatus = p.IdStatus,
                                     .StatusTxt = p.Status.Nombre,
                                     .IdCategoriaWeb = p.IdCategoriaWeb,
                                     .CategoriaTxt = p.CategoriaWeb.Nombre,
                                     .IdTipoSegmento = p.IdTipoSegmento,
                                     .TipoSegmentoTxt = p.TipoSegmento.Nombre}).ToList

            ' The distinct ids limit the size query below to the products already found.
            productoWebIds = productoWebModels.Select(Function(a) a.IdProductoWeb).Distinct.ToList

            ' A size counts only when its linked Producto has a non-null UrlImagenPoS.
            Dim tamanosConImagen = From p As ProductoWebTamano In _dbEntities.ProductoWebTamano
                                 Where productoWebIds.Contains(p.IdProductoWeb) And p.Producto.UrlImagenPoS IsNot Nothing

            Dim tuplas = tamanosConImagen.Select(Function(p) New With {p.IdProductoWeb, p.Producto.UrlImagenPoS, p.Producto.UrlImagenWeb}).Distinct.ToList
            For Each producto As ProductoWebModel In productoWebModels
                ' When a product has several sizes with images, whichever tuple comes first in the
                ' unordered list supplies the URL.
                producto.UrlImagen = tuplas.Where(Function(a) a.IdProductoWeb = producto.IdProductoWeb).Select(Function(p) p.UrlImagenPoS).FirstOrDefault
                ' In Visual Basic, comparing a string to Nothing with = is true for both Nothing
                ' and an empty string, so either case falls back to blank.jpg.
                If producto.UrlImagen = Nothing Then producto.UrlImagen = "blank.jpg"
            Next

            Return Request.CreateResponse(HttpStatusCode.OK, productoWebModels)
        End Function

        <HttpGet>
        <Route("producto/getProductoWeb/{idProductoWeb}/{deviceUUID}/{token}")>
        Public Function getProductoWeb(<FromUri> idProductoWeb As Integer, <FromUri> deviceUUID As String, <FromUri> token As String) As HttpResponseMessage
            Dim validationResult As TokenModel
            Dim methodName As String
            Dim userHostAddress = System.Web.HttpContext.Current.Request.UserHostAddress
            Dim productoWeb As ProductoWebModel


            methodName = "producto/getProductoWeb/" & idProductoWeb & "/" & deviceUUID & "/" & token
            validationResult = GlobalFunctions.ValidatePublicToken(deviceUUID, token)
            If Not validationResult.Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized,
                                              GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, methodName, "El token es inválido"))
            End If

            ' Unlike the list endpoint, no status filter is applied here, so inactive products are
            ' returned too. SingleOrDefault throws if more than one row shares the id.
            productoWeb = (From p As ProductoWeb In _dbEntities.ProductoWeb
                                 Where p.IdProductoWeb = idProductoWeb
                                 Select New ProductoWebModel With {.IdProductoWeb = p.IdProductoWeb,
                                     .Nombre = p.Nombre,
                                     .IdStatus = p.IdStatus,
                                     .StatusTxt = p.Status.Nombre,
                                     .IdCategoriaWeb = p.IdCategoriaWeb,
                                     .CategoriaTxt = p.CategoriaWeb.Nombre,
                                     .IdTipoSegmento = p.IdTipoSegmento,
                                     .TipoSegmentoTxt = p.TipoSegmento.Nombre,
                                     .UrlImagen = p.UrlImagen,
                                     .UrlImagenDetalle = p.UrlImagenDetalle}).SingleOrDefault

            ' A missing id still answers 200, with an empty model rather than an error status.
            If productoWeb Is Nothing Then productoWeb = New ProductoWebModel
            Return Request.CreateResponse(HttpStatusCode.OK, productoWeb)
        End Function

    End Class
End Namespace
