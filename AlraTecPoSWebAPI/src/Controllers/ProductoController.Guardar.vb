' Two endpoints over the shared _dbEntities context: one lists every active product and marks
' which ones belong to a given product's kit, and the other creates or updates a product. Both
' check the route token with ValidateToken before reading any data, and return 401 with an error
' naming the called route if the token is invalid. Saving runs in a fixed order: the product row
' is committed first, then its images, kit rows and branch rows. After that come the "Productos"
' sync row, a log entry and a reload of the stored product for the response.
Option Infer On

Imports System.Data.Entity
Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports System.Web
Imports OfficeOpenXml
Imports Flurl.Http
Imports Newtonsoft.Json

Namespace Controllers
Partial Public Class ProductoController
    Inherits ApiController

    <Route("producto/getAllProductosKit/{idProducto}/{token}")>
    <HttpGet>
    Function getAllProductosKit(<FromUri()> ByVal idProducto As String, <FromUri()> ByVal token As String) As HttpResponseMessage
        Dim ip As String = HttpContext.Current.Request.UserHostAddress
        Dim methodo As String = "producto/getAllProductosKit/" & idProducto & "/" & token

        ' This check runs before any query, so an invalid token never reaches the database.
        Dim valToken = ValidateToken(token, True, ip)

        If valToken.Valido = False Then
            Return Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, methodo, "El token es inválido"))
        End If

        Dim retModel As New List(Of ProductoKitModel)

        ' Sorting by code length and then by code gives numeric-looking codes a natural order: "9"
        ' comes before "10", while plain string order would put "10" first. Cantidad starts at 0
        ' so that a product with no kit row counts as not included.
        Dim Prods As List(Of ProductoKitModel) = (From p In _dbEntities.Producto
                                                  Where p.IdStatus = "A"
                                                  Order By p.CodigoProducto.Length, p.CodigoProducto
                                                  Select New ProductoKitModel With {.IdProducto = p.IdProducto,
                                                                              .CodigoProducto = p.CodigoProducto,
                                                                              .ProductoTxt = p.Nombre,
                                                                              .IdCategoria = p.IdCategoria,
                                                                              .CategoriaTxt = p.Categoria.Nombre,
                                                                              .Cantidad = 0}).ToList()

        ' Loads this product's kit rows into memory once, so the loop below matches against a list
        ' instead of querying once per product.
        Dim kit = (From p In _dbEntities.ProductoKit Where p.IdProductoCompra = CDbl(idProducto) Select p).ToList()

        For Each ite In Prods
            ' If several kit rows name the same included product, only the first is used. A
            ' product with no row keeps its kit fields unset and Cantidad 0.
            Dim ele = kit.Where(Function(p) p.IdProductoIncluido = ite.IdProducto).FirstOrDefault()
            If ele IsNot Nothing Then
                ite.IdProductoCompra = ele.IdProductoCompra
                ite.CodigoProductoCompra = ele.CodigoProductoCompra
                ite.IdProductoIncluido = ele.IdProductoIncluido
                ite.CodigoProductoIncluido = ele.CodigoProductoIncluido
                ite.Cantidad = ele.Cantidad
            End If
        Next

        ' Included products (Cantidad > 0) come first and the rest follow, each group in the same
        ' length-then-code order. For example, codes 12 (in the kit), 3 and 100 are returned as
        ' 12, 3, 100.
        Dim tempRic = (From a In Prods Where a.Cantidad > 0 Order By a.CodigoProducto.Length, a.CodigoProducto Select a).ToList()
        retModel.AddRange(tempRic)

        Dim tempRec = (From a In Prods Where a.Cantidad = 0 Order By a.CodigoProducto.Length, a.CodigoProducto Select a).ToList()
        retModel.AddRange(tempRec)

        Return Request.CreateResponse(HttpStatusCode.OK, retModel)
    End Function

    <Route("producto/guardar/{UUID}/{token}")>
    <HttpPost>
    Function guardar(<FromBody> ByVal producto As ProductoConfiguracionModel, <FromUri()> ByVal UUID As String, <FromUri()> ByVal token As String) As HttpResponseMessage
        Dim ip As String = HttpContext.Current.Request.UserHostAddress
        Dim methodo As String = "producto/guardar/" & UUID & "/" & token

        Dim valToken = ValidateToken(token, True, ip)

        If valToken.Valido = False Then
            Return Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, methodo, "El token es inválido"))
        End If

        ' The model is checked only after the token, so a bad token gets 401 even when the body is
        ' also invalid.
        If Not ModelState.IsValid Then
            Return Request.CreateResponse(HttpStatusCode.MethodNotAllowed, CreateError(HttpStatusCode.MethodNotAllowed, methodo, "El modelo envíado al WebAPI es inválido"))
        End If

        ' Looks the product up by its posted id. No match means an insert, and SingleOrDefault
        ' throws if the id matches more than one row.
        Dim ProductoDB As Producto = (From pp In _dbEntities.Producto Where pp.IdProducto = producto.IdProducto).SingleOrDefault()
        If ProductoDB Is Nothing Then
            ProductoDB = New Producto()
            ' A new id is the current highest plus one, e.g. 41 becomes 42, and 1 for the first product.
            ProductoDB.IdProducto = (From pp In _dbEntities.Producto Select pp.IdProducto).DefaultIfEmpty().Max() + 1
            _dbEntities.Producto.Add(ProductoDB)
            ProductoDB.IdStatus = producto.IdStatus
            ProductoDB.FechaCreacion = MexicoTime(Now)
            ProductoDB.UsuarioCreacion = ValidateToken(token, False, "").Usuario
        Else
            ' An update sets only the edit date and user, so the creation fields keep their first
            ' values.
            ProductoDB.FechaEdicion = MexicoTime(Now)
            ProductoDB.UsuarioEdicion = ValidateToken(token, False, "").Usuario
        End If

        ProductoDB.CodigoProducto = producto.CodigoProducto
        ProductoDB.Nombre = producto.Nombre
        ProductoDB.IdCategoria = producto.IdCategoria
        ProductoDB.IdTipoSegmento = producto.IdTipoSegmento
        ProductoDB.IdStatus = producto.IdStatus
        ProductoDB.Barcode = producto.Barcode
        ProductoDB.UtilizaTagRFID = producto.UtilizaTagRFID
        ProductoDB.ProductosPorTagRFID = producto.ProductosPorTagRFID
        ' Imagen receives the same value as UrlImagenPoS.
        ProductoDB.Imagen = producto.UrlImagenPoS
        ProductoDB.UrlImagenPoS = producto.UrlImagenPoS
        ProductoDB.UrlImagenWeb = producto.UrlImagenWeb
        ProductoDB.IdArchivoImagenPoS = producto.IdArchivoImagenPoS
        ProductoDB.IdArchivoImagenWeb = producto.IdArchivoImagenWeb
        ProductoDB.IEPS = producto.IEPS
        ProductoDB.IVA = producto.IVA
        ProductoDB.IdClaveProdServicio = producto.IdClaveProdServicio
        ProductoDB.IdClaveUnidad = producto.IdClaveUnidad
        ' Sucursal is always set to True, whatever was posted.
        ProductoDB.Sucursal = True
        ProductoDB.PedidoManual = producto.PedidoManual
        ProductoDB.PedidoAutomatico = producto.PedidoAutomatico
        ProductoDB.MaximoSucursal = producto.MaximoSucursal
        ProductoDB.MedioSucursal = producto.MedioSucursal
        ProductoDB.MinimoSucursal = producto.MinimoSucursal
        ProductoDB.PesoEnKilos = producto.PesoEnKilos
        ProductoDB.Kit = producto.Kit

        ' This first SaveChanges commits the product on its own, so the image, kit and branch
        ' steps below can rely on its id being stored.
        Try
            _dbEntities.SaveChanges()
        Catch ex As Exception
            Dim retProdRet As New Models.ProductoConfiguracionModel()
            retProdRet.Ok = False
            ' Foreign key errors from the database arrive two exceptions deep. The two SAT key
            ' constraints are mapped to readable messages, and any other error reports the deepest
            ' message available.
            If (ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException.Message.Contains("FK_Producto_SATProductoServicio")) Then
                retProdRet.Msg = "La clave de producto o servicio del SAT está equivocada."
            ElseIf ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException.Message.Contains("FK_Producto_SATUnidad") Then
                retProdRet.Msg = "La clave de unidad del SAT está equivocada."
            ElseIf ex.InnerException Is Nothing Then
                retProdRet.Msg = ex.Message
            ElseIf ex.InnerException.InnerException Is Nothing Then
                retProdRet.Msg = ex.InnerException.Message
            Else
                retProdRet.Msg = ex.InnerException.InnerException.Message
            End If
            ' Failures come back as 200 with Ok = False, so callers must check Ok rather than the
            ' status code.
            Return Request.CreateResponse(HttpStatusCode.OK, retProdRet)
        End Try

        ' The images are saved under the stored id, which for a new product is the one generated
        ' above.
        saveImagenPoS(ProductoDB.IdProducto, producto)
        saveImagenWeb(ProductoDB.IdProducto, producto)
        ' A new product's kit rows take the id it was just given, not the 0 it was posted with.
        producto.IdProducto = ProductoDB.IdProducto
        saveProductosKit(producto)

        ' Branch rows get the tracked entity plus both posted branch lists.
        saveSucursalProductos(ProductoDB, producto.AllSucursalProducto1N, producto.AllSucursalProducto3N, token)

        ' Updates the date and user of the "Productos" sync row. Single throws if that row is
        ' missing or duplicated, and by then the product and its related rows are already saved.
        Dim s = (From a In _dbEntities.Sync Where a.IdSync = "Productos").Single()
        s.FechaEdicion = MexicoTime(Now)
        s.UsuarioEdicion = ValidateToken(token, False, "").Usuario
        _dbEntities.SaveChanges()

        ' The log row records the device UUID, the IP and user taken from the token, and the
        ' product's id and code.
        Dim log = New Log()
        log.Equipo = UUID
        log.IP = ValidateToken(token, False, "").IP
        log.Fecha = MexicoTime(Now)
        log.Usuario = ValidateToken(token, False, "").Usuario
        log.TipoItem1 = "Producto"
        log.Item1 = ProductoDB.IdProducto
        log.TipoItem2 = "Producto"
        log.Item2 = ProductoDB.CodigoProducto
        log.Detalle = "SE GUARDO EL PRODUCTO"
        _dbEntities.Log.Add(log)
        _dbEntities.SaveChanges()

        ' The response is rebuilt from the database through getProdParaConfiguracion, so it shows
        ' what was stored rather than echoing the posted model.
        Dim objRet As ProductoConfiguracionModel = getProdParaConfiguracion(ProductoDB.IdProducto)
        Return Request.CreateResponse(HttpStatusCode.OK, objRet)
    End Function

End Class
End Namespace
