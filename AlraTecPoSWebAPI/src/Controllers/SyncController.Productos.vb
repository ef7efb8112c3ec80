' Returns the products created or edited since a given date to a branch that is synchronizing,
' together with the kit component rows and image file records those products point to, and records
' when that branch last fetched products. Each request first checks the token against the caller's
' address and stops with 401 if it fails. It then runs the product query and materializes it,
' because the kit and file queries are filtered by IDs taken from that in-memory list. All reads
' and the final log write go through the controller's `_dbEntities` context, and one `SaveChanges`
' call stores only the log.
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports System.Web
Imports AlraTec.PoS.WebAPI.Models
Imports AlraTec.PoS.ClassLibrary
Imports SKIA.PrintTicket

Namespace Controllers
    Partial Public Class SyncController
        Inherits ApiController
        ''' <summary>
        ''' Obtiene todos los productos del sistema
        ''' </summary>
        ''' <param name="idSucursal">Identificador de la sucursal para grabar el log</param>
        ''' <param name="token">Identificador del token para extraer el usuario</param>
        ''' <returns>Listas con los datos de los registros</returns>
        <HttpGet()>
        <Route("sync/getAllProductos/{idSucursal}/{fechaTxt}/{token}")>
        Public Function getAllProductos(<FromUri> idSucursal As String, <FromUri> fechaTxt As String, <FromUri> token As String) As HttpResponseMessage
            ' Builds the route as it was called. It is passed to `CreateError` so the 401 body
            ' identifies the endpoint and the arguments it received.
            Dim method As String = "sync/getAllProductos/" & idSucursal & "/" & fechaTxt & "/" & token
            ' The client's IP address is passed to `ValidateToken` together with the token, so
            ' validation can take the calling host into account.
            Dim host As String = System.Web.HttpContext.Current.Request.UserHostAddress
            Dim tokenResponse = GlobalFunctions.ValidateToken(token, True, host)
            ' On an invalid token the method returns here, before any query or log write runs. A
            ' rejected caller therefore never updates the branch's sync log.
            If (tokenResponse.Valido = False) Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, method, "El token es inválido"))
            End If
            Dim allProductoSyncModel As New AllProductoSyncModel
            ' `fechaTxt` comes from the URL path and is turned into a `DateTime` by the shared
            ' helper. This value is the lower bound for both product date checks below.
            Dim dtFecha = GlobalFunctions.DateTimeFromWebApp(fechaTxt)
            ' A product is included if it was created on or after `dtFecha`, or if it has an edit
            ' date on or after `dtFecha`. For example, a product created a year ago but edited
            ' after the cutoff is returned, while one never edited and created before the cutoff
            ' is not. Products with a null `FechaEdicion` depend only on their creation date.
            allProductoSyncModel.AllProductos = (From c In _dbEntities.Producto
                                                 Where c.FechaCreacion >= dtFecha Or
                                                     (c.FechaEdicion IsNot Nothing AndAlso c.FechaEdicion >= dtFecha)).Select(Function(c) New ProductoSyncModel() With {
                                                         .IdProducto = c.IdProducto,
                                                         .CodigoProducto = c.CodigoProducto,
                                                         .Nombre = c.Nombre,
                                                         .IdCategoria = c.IdCategoria,
                                                         .IdTipoSegmento = c.IdTipoSegmento,
                                                         .IdStatus = c.IdStatus,
                                                         .Barcode = c.Barcode,
                                                         .Caducidad = c.Caducidad,
                                                         .DiasCaducidad = c.DiasCaducidad,
                                                         .Refrigeracion = c.Refrigeracion,
                                                         .NombreEtiqueta = c.NombreEtiqueta,
                                                         .UtilizaTagRFID = c.UtilizaTagRFID,
                                                         .ProductosPorTagRFID = c.ProductosPorTagRFID,
                                                         .Imagen = c.Imagen,
                                                         .UrlImagenPoS = c.UrlImagenPoS,
                                                         .UrlImagenWeb = c.UrlImagenWeb,
                                                         .IdArchivoImagenPoS = c.IdArchivoImagenPoS,
                                                         .IdArchivoImagenWeb = c.IdArchivoImagenWeb,
                                                         .IEPS = c.IEPS,
                                                         .IVA = c.IVA,
                                                         .IdClaveProdServicio = c.IdClaveProdServicio,
                                                         .IdClaveUnidad = c.IdClaveUnidad,
                                                         .Sucursal = c.Sucursal,
                                                         .PedidoManual = c.PedidoManual,
                                                         .PedidoAutomatico = c.PedidoAutomatico,
                                                         .ProduccionPanificacion = c.ProduccionPanificacion,
                                                         .ProduccionEmpaque = c.ProduccionEmpaque,
                                                         .MaximoSucursal = c.MaximoSucursal,
                                                         .MedioSucursal = c.MedioSucursal,
                                                         .MinimoSucursal = c.MinimoSucursal,
                                                         .Tanda = c.Tanda,
                                                         .TemperaturaHorno = c.TemperaturaHorno,
                                                         .IdLineaPanificacion = c.IdLineaPanificacion,
                                                         .PosicionPanificacion = c.PosicionPanificacion,
                                                         .IdLineaEmpaque = c.IdLineaEmpaque,
                                                         .PosicionEmpaque = c.PosicionEmpaque,
                                                         .IdSabor = c.IdSabor,
                                                         .PanEnRefrigerador = c.PanEnRefrigerador,
                                                         .CantidadPorDiaInventario = c.CantidadPorDiaInventario,
                                                         .MaximoAlmacen = c.MaximoAlmacen,
                                                         .MedioAlmacen = c.MedioAlmacen,
                                                         .MinimoAlmacen = c.MinimoAlmacen,
                                                         .PesoEnKilos = c.PesoEnKilos,
                                                         .FechaCreacion = c.FechaCreacion,
                                                         .UsuarioCreacion = c.UsuarioCreacion,
                                                         .FechaEdicion = c.FechaEdicion,
                                                         .UsuarioEdicion = c.UsuarioEdicion,
                                                         .Kit = c.Kit,
                                                         .MostrarEnWeb = c.MostrarEnWeb,
                                                         .MostrarEnApp = c.MostrarEnApp
                                                     }).ToList()

            ' The product IDs are collected from the already materialized list. The kit query is
            ' thus limited to the products being sent. If no product matched the date, this list
            ' is empty and the kit and file lists come back empty as well.
            Dim idsProductos = allProductoSyncModel.AllProductos.Select(Function(kp) kp.IdProducto).ToList()
            ' Kit rows are selected by the purchased (parent) product, `IdProductoCompra`, not by
            ' the included product. A kit changed since the cutoff brings all its component rows,
            ' even components whose own product record is not in `AllProductos`.
            allProductoSyncModel.AllProductosKit = (From c In _dbEntities.ProductoKit
                                                    Where idsProductos.Contains(c.IdProductoCompra)).Select(Function(c) New ProductoKitSyncModel() With {
                                                        .IdProductoKit = c.IdProductoKit,
                                                        .IdProductoCompra = c.IdProductoCompra,
                                                        .CodigoProductoCompra = c.CodigoProductoCompra,
                                                        .IdProductoIncluido = c.IdProductoIncluido,
                                                        .CodigoProductoIncluido = c.CodigoProductoIncluido,
                                                        .Cantidad = c.Cantidad
                                                    }).ToList()

            ' Only non-null PoS image file IDs are kept, so products without an image add nothing
            ' to the file lookup.
            Dim idsArchivos = allProductoSyncModel.AllProductos.Where(Function(p) p.IdArchivoImagenPoS IsNot Nothing).Select(Function(p) p.IdArchivoImagenPoS).ToList()
            ' `Union` returns distinct values, so a file shared by several products, or used as
            ' both PoS and web image, is requested once. For example, PoS IDs {3, 3, 7} and web
            ' IDs {7, 9} give {3, 7, 9}.
            idsArchivos = idsArchivos.Union(allProductoSyncModel.AllProductos.Where(Function(p) p.IdArchivoImagenWeb IsNot Nothing).Select(Function(p) p.IdArchivoImagenWeb)).ToList()
            ' Only `Archivo` metadata is returned here, never file contents. The client gets the
            ' stored and original names of the images referenced by the returned products.
            allProductoSyncModel.AllArchivos = (From c In _dbEntities.Archivo
                                                Where idsArchivos.Contains(c.IdArchivo)).Select(Function(c) New ArchivoSyncModel() With {
                                                    .IdArchivo = c.IdArchivo,
                                                    .Fecha = c.Fecha,
                                                    .NombreArchivo = c.NombreArchivo,
                                                    .NombreArchivoOriginal = c.NombreArchivoOriginal,
                                                    .Accion = c.Accion,
                                                    .FechaCreacion = c.FechaCreacion,
                                                    .UsuarioCreacion = c.UsuarioCreacion,
                                                    .FechaEdicion = c.FechaEdicion,
                                                    .UsuarioEdicion = c.UsuarioEdicion
                                                }).ToList()
            ' The sync log keeps one row per branch and item name, so `FirstOrDefault` picks the
            ' existing "GetProducto" row for this branch. If several rows match, only the first
            ' one found is updated.
            Dim log = (From l In _dbEntities.LogSync
                       Where l.IdSucursal = idSucursal AndAlso l.Item = "GetProducto").Select(Function(l) l).FirstOrDefault
            ' The first sync for a branch creates the row and attaches it to the context. The same
            ' assignments below then fill either a new or an existing row, and `SaveChanges`
            ' inserts or updates it as needed.
            If log Is Nothing Then
                log = New LogSync()
                _dbEntities.LogSync.Add(log)
            End If
            log.IdSucursal = idSucursal
            ' The log stores the server's current time converted by `MexicoTime`, not the
            ' requested `fechaTxt`.
            log.Fecha = GlobalFunctions.MexicoTime(Now)
            log.Item = "GetProducto"
            ' This save writes only the log entry, since the product, kit and file queries made no
            ' changes. If it throws, the response below is never sent, even though the data was
            ' already read.
            _dbEntities.SaveChanges()

            ' The response is the product, kit and file lists in one body, serialized by the Web
            ' API formatter the request negotiated.
            Return Request.CreateResponse(HttpStatusCode.OK, allProductoSyncModel)
        End Function
    End Class
End Namespace
