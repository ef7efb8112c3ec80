' Serves a GET endpoint that returns products for configuration screens, narrowed by optional
' route values. The token is checked against the caller's address before any data is read. All
' products are loaded with their category, segment and status names, sorted by code length and
' then by code, and materialized as a list. Each filter then narrows that list in memory. A route
' value of "-" skips its filter.
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers
    Partial Public Class ProductoController
        Inherits ApiController

        <HttpGet>
        <Route("producto/getAllProductosParaConfiguracion/{idCategoria}/{idSegmento}/{idStatus}/{kit}/{texto}/{token}")>
        Public Function getAllProductosParaConfiguracion(<FromUri> idCategoria As String, <FromUri> idSegmento As String, <FromUri> idStatus As String, <FromUri> kit As String, <FromUri> texto As String, <FromUri> token As String) As HttpResponseMessage
            Dim rutaAcceso As String
            Dim productos As List(Of ProductoConfiguracionModel2)
            Try
                ' The route is rebuilt from the received values so the error body can show which
                ' request failed.
                rutaAcceso = "producto/getAllProductosParaConfiguracion/" + idCategoria + "/" + idSegmento + "/" + idStatus + "/" + kit + "/" + texto + "/" + token
                Dim UserHostAddress As String = HttpContext.Current.Request.UserHostAddress
                ' Validation also takes the caller's host address; on failure nothing is read and
                ' 401 is returned.
                If ValidateToken(token, True, UserHostAddress).Valido = False Then
                    Return Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, rutaAcceso, "El token es inválido"))
                End If

                Dim qProd = (
                    From p In _dbEntities.Producto
                    Order By p.CodigoProducto.Length, p.CodigoProducto
                    Select New ProductoConfiguracionModel2 With {
                        .IdProducto = p.IdProducto,
                        .CodigoProducto = p.CodigoProducto,
                        .Nombre = p.Nombre,
                        .ProductoTxt = p.CodigoProducto + " - " + p.Nombre,
                        .IdCategoria = p.IdCategoria,
                        .CategoriaTxt = p.Categoria.Nombre,
                        .IdTipoSegmento = p.IdTipoSegmento,
                        .TipoSegmentoTxt = p.TipoSegmento.Nombre,
                        .IdStatus = p.IdStatus,
                        .StatusTxt = p.Status.Nombre,
                        .Kit = If(p.Kit Is Nothing, False, p.Kit)
                    }
                )

                ' ToList runs the query once; the filters below work on the loaded list, not the
                ' database.
                productos = qProd.ToList()

                ' "-" stands for any value, since every route segment must be present in the URL.
                If idCategoria <> "-" Then
                    productos = (From a In productos Where a.IdCategoria = idCategoria Order By a.CodigoProducto.Length, a.CodigoProducto Select a).ToList
                End If
                If idSegmento <> "-" Then
                    productos = (From a In productos Where a.IdTipoSegmento = idSegmento Order By a.CodigoProducto.Length, a.CodigoProducto Select a).ToList
                End If
                If idStatus <> "-" Then
                    productos = (From a In productos Where a.IdStatus = idStatus Order By a.CodigoProducto.Length, a.CodigoProducto Select a).ToList
                End If
                If kit <> "-" Then
                    productos = (From a In productos Where a.Kit = kit Order By a.CodigoProducto.Length, a.CodigoProducto Select a).ToList
                End If
                If texto <> "-" Then
                    ' Both sides are lower-cased, so the text matches anywhere in "code - name"
                    ' regardless of case.
                    productos = (From a In productos Where a.ProductoTxt.ToLower.Contains(texto.ToLower) Order By a.CodigoProducto.Length, a.CodigoProducto Select a).ToList
                End If

                Return Request.CreateResponse(HttpStatusCode.OK, productos)
            Catch ex As Exception
                ' Any exception returns 202 Accepted with only the exception message as the body.
                Return Request.CreateResponse(HttpStatusCode.Accepted, ex.Message.ToString)
            End Try

        End Function

    End Class
End Namespace
