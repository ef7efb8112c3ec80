' Returns a branch's active products as ProductoVentaModel rows, optionally narrowed to one
' product code or barcode. The token is checked first, then the database query is materialized and
' filtered in memory. The list then passes through getExistencias and getPrecioPublico, in that
' order, before being sent back.
Imports System.Data.Entity
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers
Partial Public Class CajaController
    Inherits System.Web.Http.ApiController

    <HttpGet>
    <Route("caja/getAllProductos/{idSucursal}/{codigo}/{uber}/{rappi}/{didi}/{token}")>
    Function getAllProductos(
                            <FromUri()> ByVal idSucursal As String,
                            <FromUri()> ByVal codigo As String,
                            <FromUri()> ByVal uber As Boolean,
                            <FromUri()> ByVal rappi As Boolean,
                            <FromUri()> ByVal didi As Boolean,
                            <FromUri()> ByVal token As String) As HttpResponseMessage

        ' Rebuilds the request path only for the error payload; the Boolean flags concatenate as
        ' "True" or "False".
        Dim url As String = "caja/getAllProductos/" & idSucursal & "/" & codigo & "/" & uber & "/" & rappi & "/" & didi & "/" & token
        Dim ip As String = System.Web.HttpContext.Current.Request.UserHostAddress

        ' Any invalid token returns 401 before the database is touched.
        Dim tokenAcceso = ValidateToken(token, True, ip)
        If Not tokenAcceso.Valido Then
            Return Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, url, "El token es inválido"))
        End If

        ' Only pairs where both product and branch link are status "A" are kept, and the category
        ' inventory flag or the product's own Sucursal flag must be set. Ordering by length first
        ' sorts codes numerically, e.g. "2" before "10".
        Dim qProductosJoin = (From p In _dbEntities.Producto
                              Join sp In _dbEntities.SucursalProducto
                              On p.CodigoProducto Equals sp.CodigoProducto
                              Where (p.Categoria.SucursalInventario = True Or p.Sucursal = True) _
                                And (p.IdStatus = "A") _
                                And (sp.IdSucursal = idSucursal) _
                                And (sp.IdStatus = "A")
                              Order By p.CodigoProducto.Length, p.CodigoProducto
                              Select p, sp)

        ' Null Barcode, Kit, IEPS and IVA become "", False and 0. ToList runs the query here, so
        ' later filtering happens in memory.
        Dim qProductos = (From a In qProductosJoin _
                          Select New ProductoVentaModel With {
                                    .IdProducto = a.p.IdProducto,
                                    .ProductoTxt = a.p.Nombre,
                                    .CodigoProducto = a.p.CodigoProducto,
                                    .Barcode = If(a.p.Barcode Is Nothing, "", a.p.Barcode),
                                    .IdCategoria = a.p.IdCategoria,
                                    .CategoriaTxt = a.p.Categoria.Nombre,
                                    .IdTipoSegmento = a.p.IdTipoSegmento,
                                    .TipoSegmentoTxt = a.p.TipoSegmento.Nombre,
                                    .IdStatus = a.p.IdStatus,
                                    .Kit = If(a.p.Kit Is Nothing, False, a.p.Kit),
                                    .IEPSPorcentaje = If(a.p.IEPS Is Nothing, 0, a.p.IEPS),
                                    .IVAPorcentaje = If(a.p.IVA Is Nothing, 0, a.p.IVA)
                                    }).ToList

        ' "all" skips filtering; any other value keeps only products matching it by code or
        ' barcode.
        If codigo <> "all" Then
            Dim codigoBusqueda As String = codigo
            ' A 13-character code such as "7501234567890" is cut to "750123456789" so it can match
            ' a 12-character stored barcode; prefixing "0" to the barcode covers the same case the
            ' other way.
            If codigoBusqueda.Length = 13 Then
                codigoBusqueda = codigoBusqueda.Substring(0, 12)
            End If

            qProductos = (From p In qProductos
                          Where (p.CodigoProducto = codigo Or ("0" & p.Barcode) = codigo Or p.Barcode = codigo Or p.Barcode = codigoBusqueda) _
                          Order By p.CodigoProducto.Length, p.CodigoProducto
                         Select p).ToList
        End If

        ' Prices are applied after the list is fully filtered, with the uber, rappi and didi flags
        ' passed through.
        qProductos = getExistencias(idSucursal, qProductos)
        qProductos = getPrecioPublico(idSucursal, qProductos, uber, rappi, didi)

        Return Request.CreateResponse(HttpStatusCode.OK, qProductos)
    End Function

End Class
End Namespace
