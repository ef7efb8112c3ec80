Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports System.Security.Cryptography
Imports System.Data.Entity

Namespace Controllers
    Partial Public Class SyncController
        Inherits ApiController

        ''' <summary>
        ''' Builds the order package a branch downloads: shipped orders, their lines, tags, files,
        ''' routes, trucks and drivers from the warehouse database, plus order types from the main
        ''' database. Along the way it changes the main database, so a GET here writes data. It
        ''' assigns ordered products to the requested branches, reactivates ordered products that
        ''' are inactive or not flagged for branches, and touches the "Sucursales" and "Productos"
        ''' sync rows when it does. For "SUC" orders it then swaps warehouse ids for the ids held in
        ''' IdSync, so the branch receives its own numbering. Finally it records the sync time, but
        ''' only when orders were returned.
        ''' </summary>
        <HttpGet>
        <Route("sync/getAllPedidos/v1/{idSucursal}/{fechaTxt}/{token}")>
        Public Function getAllPedidosV1(<FromUri> ByVal idSucursal As String,
                                <FromUri> ByVal fechaTxt As String,
                                <FromUri> ByVal token As String) As Net.Http.HttpResponseMessage
            Dim controllerName = "sync"
            Dim actionName = "getAllPedidos"
            Dim route = controllerName & "/" & actionName & "/v1/" & idSucursal & "/" & fechaTxt & "/" & token

            ' Orders, lines, files, tags, routes, trucks and drivers come from this second
            ' context. Products, branches, branch products, order types, Sync and LogSync come
            ' from _dbEntities. The 300-second timeout applies only to warehouse queries.
            Using _dbAlmacen As New AlraTecPoSEntities("AlraTecAlmacenCnx")
            _dbAlmacen.Database.CommandTimeout = 300

            Dim fecha As DateTime = GlobalFunctions.DateTimeFromWebApp(fechaTxt)

            ' A date before 2021 is replaced by the latest order date minus seven days. For
            ' example, if the newest Pedido.Fecha is 15 March, fecha becomes 8 March, so a branch
            ' sending an old or default date gets one recent week, not the whole history.
            If fecha < #1/1/2021# Then
                fecha = _dbAlmacen.Pedido.Max(Function(p) p.Fecha).AddDays(-7)
            End If

            Dim res As New Models.AllPedidosSyncModel

            ' An order qualifies if any of its creation, shipping or edit dates is on or after
            ' fecha, and only while its status is "ENV". An order with no type is sent as "UNK".
            res.AllPedidos =
                (From p In _dbAlmacen.Pedido
                 Where (p.FechaCreacion >= fecha Or p.FechaEnvio >= fecha Or p.FechaEdicion >= fecha) And p.IdStatus = "ENV"
                 Select New PedidoSyncModel With {
                 .IdPedido = p.IdPedido,
                 .Folio = p.Folio,
                 .IdTipoPedido = If(p.IdTipoPedido Is Nothing, "UNK", p.IdTipoPedido),
                 .Fecha = p.Fecha,
                 .IdSucursal = p.IdSucursal,
                 .IdStatus = p.IdStatus,
                 .IdArchivo = p.IdArchivo,
                 .EnArmado = p.EnArmado,
                 .Armado = p.Armado,
                 .EnTraspaso_Ant_Tunel = p.EnTraspaso_Ant_Tunel,
                 .EnTraspaso_Ant_Aduana = p.EnTraspaso_Ant_Aduana,
                 .Enviado = p.Enviado,
                 .FechaEnvio = p.FechaEnvio,
                 .UsuarioEnvio = p.UsuarioEnvio,
                 .IdRutaConfiguracion = p.IdRutaConfiguracion,
                 .IdCamion = p.IdCamion,
                 .IdChofer = p.IdChofer,
                 .UsuarioCreacion = p.UsuarioCreacion,
                 .FechaCreacion = p.FechaCreacion,
                 .IdTemporada = p.IdTipoTemporada,
                 .IdNivel = p.IdTipoNivel,
                 .Comentarios = p.Comentarios,
                 .IdSync = p.IdSync
                 }).ToList()

            ' The lines use the same filter applied to their parent order, so they match the
            ' orders selected above. Their own IdStatus is not checked.
            res.AllPedidosProducto =
                (From p In _dbAlmacen.PedidoProducto
                 Where (p.Pedido.FechaCreacion >= fecha Or p.Pedido.FechaEnvio >= fecha Or p.Pedido.FechaEdicion >= fecha) And p.Pedido.IdStatus = "ENV"
                 Select New PedidoProductoSyncModel With {
                  .IdPedidoProducto = p.IdPedidoProducto,
                  .IdPedido = p.IdPedido,
                  .Fecha = p.Fecha,
                  .IdSucursal = p.IdSucursal,
                  .IdProducto = p.IdProducto,
                  .CodigoProducto = p.CodigoProducto,
                  .Cantidad = p.Cantidad,
                  .EnArmado = p.EnArmado,
                  .Armado = p.Armado,
                  .CantidadArmado = p.CantidadArmado,
                  .EnTraspaso = p.EnTraspaso,
                  .Enviado = p.Enviado,
                  .CantidadTraspaso = p.CantidadTraspaso,
                  .IdStatus = p.IdStatus,
                  .FechaCreacion = p.FechaCreacion,
                  .UsuarioCreacion = p.UsuarioCreacion,
                  .Orden = p.Orden,
                  .OrdenTxt = p.OrdenTxt,
                  .IdSync = p.IdSync
                  }).ToList()

            ' Warehouse product ids are replaced by the main database's id for the same product
            ' code. This runs one query per line. A code that is not found gives 0, so the
            ' warehouse id is kept. Branch assignment and product reactivation below rely on these
            ' remapped ids.
            For Each pp In res.AllPedidosProducto
                Dim idProducto As Integer? = (From a In _dbEntities.Producto
                                              Where a.CodigoProducto = pp.CodigoProducto
                                              Select IdProd = a.IdProducto).FirstOrDefault
                If idProducto IsNot Nothing AndAlso idProducto <> 0 Then
                    pp.IdProducto = idProducto
                End If
            Next


            ' Every order type is sent, whatever the date or branch.
            res.AllTipoPedido =
                (From c In _dbEntities.TipoPedido
                 Select New TipoPedidoSyncModel With {
                    .IdTipoPedido = c.IdTipoPedido,
                    .Nombre = c.Nombre,
                    .Orden = c.Orden
                 }).ToList

            ' "000" means all branches. Any other value keeps only that branch's orders and lines,
            ' filtered in memory after the queries. Lines are filtered by their own IdSucursal,
            ' not their order's.
            If idSucursal <> "000" Then
                res.AllPedidos = (From k In res.AllPedidos
                                  Where k.IdSucursal = idSucursal
                                  Select k).ToList

                res.AllPedidosProducto = (From k In res.AllPedidosProducto
                                          Where k.IdSucursal = idSucursal
                                          Select k).ToList
            End If

            ' Only orders with a Folio contribute file ids. The same Folio rule limits the routes,
            ' trucks and drivers below.
            Dim listaPedidosArchivosIds = (From c In res.AllPedidos
                        Where c.Folio IsNot Nothing
                        Select c.IdArchivo).ToList()

            res.AllArchivos =
                (From c In _dbAlmacen.Archivo
                 Where listaPedidosArchivosIds.Contains(c.IdArchivo)
                 Select New ArchivoSyncModel With {.IdArchivo = c.IdArchivo,
                                                    .Fecha = c.Fecha,
                                                    .NombreArchivo = c.NombreArchivo,
                                                    .NombreArchivoOriginal = c.NombreArchivoOriginal,
                                                    .Accion = c.Accion,
                                                    .FechaCreacion = c.FechaCreacion,
                                                    .UsuarioCreacion = c.UsuarioCreacion,
                                                    .FechaEdicion = c.FechaEdicion,
                                                    .UsuarioEdicion = c.UsuarioEdicion}).ToList()

            ' Tags use every order left after the branch filter, with or without a Folio, and only
            ' process type "TRA".
            Dim listaPedidosIds2 = (From c In res.AllPedidos
                        Select c.IdPedido).ToList()

            res.AllTags =
                (From c In _dbAlmacen.Tag
                 Where c.IdTipoProceso = "TRA" And listaPedidosIds2.Contains(c.IdPedido)
                 Select New TagSyncModel With {
                    .IdTag = c.IdTag,
                    .Fecha = c.Fecha,
                    .Hora = c.Hora,
                    .IdTipoProceso = c.IdTipoProceso,
                    .IdStatus = c.IdStatus,
                    .IdStatus2 = c.IdStatus2,
                    .IdPedido = c.IdPedido,
                    .IdPedidoProducto = c.IdPedidoProducto,
                    .Tag = c.Tag1,
                    .IdProducto = c.IdProducto,
                    .CodigoProducto = c.CodigoProducto,
                    .IdLote = c.IdLote,
                    .Cantidad = c.Cantidad,
                    .FechaElaboracion = c.FechaElaboracion,
                    .FechaCaducidad = c.FechaCaducidad,
                    .SAPGoodsReceipt = c.SAPGoodsReceipt,
                    .SAPGoodsReceiptDocNum = c.SAPGoodsReceiptDocNum,
                    .SAPGoodsReceiptDefecto = c.SAPGoodsReceiptDefecto,
                    .SAPGoodsReceiptDocNumDefecto = c.SAPGoodsReceiptDocNumDefecto,
                    .SAPStockTransfer = c.SAPStockTransfer,
                    .SAPStockTransferDocNum = c.SAPStockTransferDocNum,
                    .SAPStockTransferDefecto = c.SAPStockTransferDefecto,
                    .SAPStockTransferDocNumDefecto = c.SAPStockTransferDocNumDefecto,
                    .SAPStockTransferDocNumCancelacion = c.SAPStockTransferDocNumCancelacion,
                    .SAPStockTransferDocNumCancelado = c.SAPStockTransferDocNumCancelado,
                    .SAPStockTransferDocNumTodosCancelados = c.SAPStockTransferDocNumTodosCancelados,
                    .SAPStockTransferDevolucion = c.SAPStockTransferDevolucion,
                    .SAPStockTransferDocNumDevolucion = c.SAPStockTransferDocNumDevolucion,
                    .SAPStockTransferMovimiento = c.SAPStockTransferMovimiento,
                    .SAPStockTransferDocNumMovimiento = c.SAPStockTransferDocNumMovimiento,
                    .SAPGoodsIssue = c.SAPGoodsIssue,
                    .SAPGoodsIssueDocNum = c.SAPGoodsIssueDocNum,
                    .FechaCreacion = c.FechaCreacion,
                    .UsuarioCreacion = c.UsuarioCreacion,
                    .FechaEdicion = c.FechaEdicion,
                    .UsuarioEdicion = c.UsuarioEdicion,
                    .FechaProductoTerminado = c.FechaProductoTerminado,
                    .UsuarioProductoTerminado = c.UsuarioProductoTerminado,
                    .FechaTraspaso = c.FechaTraspaso,
                    .UsuarioTraspaso = c.UsuarioTraspaso,
                    .FechaDefecto = c.FechaDefecto,
                    .UsuarioDefecto = c.UsuarioDefecto,
                    .Caducidad = c.Caducidad,
                    .DiasCaducidad = c.DiasCaducidad,
                    .Refrigeracion = c.Refrigeracion,
                    .FechaVerificacion = c.FechaVerificacion,
                    .UsuarioVerificacion = c.UsuarioVerificacion,
                    .FechaInactivo = c.FechaInactivo,
                    .UsuarioInactivo = c.UsuarioInactivo,
                    .FechaSurtido = c.FechaSurtido,
                    .UsuarioSurtido = c.UsuarioSurtido,
                    .IdTipoDevolucion = c.IdTipoDevolucion,
                    .FechaDevolucion = c.FechaDevolucion,
                    .UsuarioDevolucion = c.UsuarioDevolucion,
                    .IdTagDevolucion = c.IdTagDevolucion,
                    .IdTagMovimiento = c.IdTagMovimiento,
                    .IdAlmacenOrigen = c.IdAlmacenOrigen,
                    .IdAlmacenDestino = c.IdAlmacenDestino,
                    .FechaSalida = c.FechaSalida,
                    .UsuarioSalida = c.UsuarioSalida,
                    .IdTipoSalida = c.IdTipoSalida,
                    .RegistradoEnTraspaso = c.RegistradoEnTraspaso,
                    .IdPedidoTemporal = c.IdPedidoTemporal,
                    .RecepcionEnSucursal = c.RecepcionEnSucursal,
                    .CantidadRecibidaEnSucursal = c.CantidadRecibidaEnSucursal,
                    .FechaRecepcion = c.FechaRecepcion,
                    .UsuarioRecepcion = c.UsuarioRecepcion
                 }).ToList()


            ' Only the listed route fields are read from the warehouse. UsuarioCreacion is fixed
            ' as "soporte" and FechaCreacion is filled afterwards.
            Dim listaPedidosRutasIds = (From c In res.AllPedidos
                    Where c.Folio IsNot Nothing
                     Select c.IdRutaConfiguracion).ToList()
            res.AllRutaConfiguracion = (From c In _dbAlmacen.RutaConfiguracion
                        Where listaPedidosRutasIds.Contains(c.IdRutaConfiguracion)
                        Select New RutaConfiguracionSyncModel With {
                         .IdRutaConfiguracion = c.IdRutaConfiguracion,
                         .Nombre = c.Nombre,
                         .IdTipoRuta = c.IdTipoRuta,
                         .IdTipoFrecuencia = c.IdTipoFrecuencia,
                         .IdAlmacen = c.IdAlmacen,
                         .Orden = c.Orden,
                         .UsuarioCreacion = "soporte"
                    }).ToList

            ' Creation time is the server's Now, not MexicoTime as used for the sync rows. The
            ' same applies to trucks and drivers below.
            For Each cr In res.AllRutaConfiguracion
                cr.FechaCreacion = Now
            Next

            Dim listaPedidosCamionesIds = (From c In res.AllPedidos
                                           Where c.Folio IsNot Nothing
                                           Select c.IdCamion).ToList()

            res.AllCamiones =
                (From c In _dbAlmacen.Camion
                 Where listaPedidosCamionesIds.Contains(c.IdCamion)
                 Select New CamionSyncModel With {
                    .IdCamion = c.IdCamion,
                    .Nombre = c.Nombre,
                    .Orden = c.Orden,
                    .UsuarioCreacion = "soporte"
                 }).ToList

            For Each cr In res.AllCamiones
                cr.FechaCreacion = Now
            Next

            Dim listaPedidosChoferIds = (From c In res.AllPedidos
                                           Where c.Folio IsNot Nothing
                                           Select c.IdChofer).ToList()

            res.AllChoferes =
                (From c In _dbAlmacen.Chofer
                 Where listaPedidosChoferIds.Contains(c.IdChofer)
                 Select New ChoferSyncModel With {
                    .IdChofer = c.IdChofer,
                    .Nombre = c.Nombre,
                    .IdStatus = c.IdStatus,
                    .UsuarioCreacion = "soporte"
                 }).ToList

            For Each cr In res.AllChoferes
                cr.FechaCreacion = Now
            Next

            ' Active branches are listed in id order. For a single branch, the list is narrowed to
            ' that id, so an inactive requested branch leaves it empty and no products are
            ' assigned.
            Dim listaSucursales = (From c In _dbEntities.Sucursal
                                   Where c.IdStatus = "A"
                                   Order By c.IdSucursal
                                   Select IdSuc = c.IdSucursal).ToList

            If idSucursal <> "000" Then
                listaSucursales = (From k In listaSucursales
                                   Where k = idSucursal
                                   Order By k
                                   Select k).ToList
            End If


            ' Stays False unless at least one saveProducto call is made, and it decides whether
            ' the "Sucursales" sync row is touched.
            Dim agregoProductosSucursal = False
            ' For "000", every active branch is checked against every returned line, so each
            ' branch is given any product ordered by any branch.
            For Each s In listaSucursales
                ' Loaded once per branch, so products saved in this loop are not seen here.
                ' listaProductosAsignados covers that gap.
                Dim listaSucursalProducto = (From c In _dbEntities.SucursalProducto
                                             Where c.IdSucursal = s And c.IdStatus = "A"
                                             Select c).ToList
                ' Reset for each branch. It stops a product code that appears on several lines
                ' from being saved twice for the same branch.
                Dim listaProductosAsignados As New List(Of String)
                For Each p In res.AllPedidosProducto
                    Dim existeProductoSucursal = (From k In listaSucursalProducto
                                                  Where k.IdProducto = p.IdProducto
                                                  Select k).ToList
                    Dim existeProductoListaAsignados = listaProductosAsignados.Where(Function(c) c = p.CodigoProducto).Select(Function(k) k).Count > 0
                    ' The existing-assignment check matches by IdProducto, while the in-loop
                    ' duplicate check matches by CodigoProducto.
                    If existeProductoSucursal.Count = 0 And existeProductoListaAsignados = False Then
                        ' A new SucursalController is built for each save, and the caller's token
                        ' is passed on to it.
                        Dim sucursalCtrl As New SucursalController()
                        sucursalCtrl.saveProducto(s, p.IdProducto, p.CodigoProducto, token)
                        listaProductosAsignados.Add(p.CodigoProducto)
                        agregoProductosSucursal = True
                    End If
                Next
            Next

            ' Single throws if the "Sucursales" Sync row is missing or duplicated. That only
            ' matters when a product was assigned.
            If agregoProductosSucursal = True Then
                Dim syncSucursales = (From a In _dbEntities.Sync
                                                Where a.IdSync = "Sucursales"
                                                Select a).Single
                syncSucursales.FechaEdicion = MexicoTime(Now)
                syncSucursales.UsuarioEdicion = "admin"
                _dbEntities.SaveChanges()
            End If

            ' Distinct ids, so a product ordered on many lines is queried once.
            Dim listaProductosIds = (From c In res.AllPedidosProducto
                                  Select c.IdProducto).Distinct.ToList
            ' Ordered products that are inactive, or not flagged for branch use, are reactivated
            ' so the branch can receive them.
            Dim listaProductos = (From p In _dbEntities.Producto
                                  Where listaProductosIds.Contains(p.IdProducto) And (p.IdStatus = "I" Or p.Sucursal = False)
                                  Select p).ToList

            If listaProductos.Count > 0 Then
                For Each k In listaProductos
                    k.IdStatus = "A"
                    k.Sucursal = True
                    k.FechaEdicion = MexicoTime(Now)
                    k.UsuarioEdicion = "admin"
                Next
                ' Products are saved first. The "Productos" sync row is touched only when at least
                ' one product changed, and its Single throws if that row is missing or duplicated.
                _dbEntities.SaveChanges()

                Dim syncProductos = (From a In _dbEntities.Sync
                                        Where a.IdSync = "Productos"
                                        Select a).Single
                syncProductos.FechaEdicion = MexicoTime(Now)
                syncProductos.UsuarioEdicion = "admin"
                _dbEntities.SaveChanges()
            End If

            ' For "SUC" orders, the warehouse id and the IdSync value trade places. For example,
            ' order 120 with IdSync 45 is sent as IdPedido 45 with IdSync 120.
            For Each p In res.AllPedidos
                If p.IdTipoPedido = "SUC" Then
                    Dim idPedidoOrigen = p.IdPedido
                    Dim idPedidoDestino As Integer = p.IdSync

                    p.IdPedido = idPedidoDestino
                    p.IdSync = idPedidoOrigen

                    ' Lines are matched by the original id captured before the swap, since
                    ' p.IdPedido already holds the destination id.
                    Dim listaPedidosProductos = (From k In res.AllPedidosProducto
                                                 Where k.IdPedido = idPedidoOrigen
                                                 Select k).ToList

                    For Each k In listaPedidosProductos
                        Dim IdPedidoProductoOrigen = k.IdPedidoProducto
                        Dim IdPedidoProductoDestino = k.IdSync
                        If IdPedidoProductoDestino IsNot Nothing Then
                            k.IdPedidoProducto = IdPedidoProductoDestino
                        End If
                        k.IdSync = IdPedidoProductoOrigen
                        k.IdPedido = idPedidoDestino

                        ' Tags are found by the line id captured before the change, then repointed
                        ' to the new order and line ids.
                        Dim listaTags = (From c In res.AllTags
                                         Where c.IdPedidoProducto = IdPedidoProductoOrigen And p.IdTipoPedido = "SUC"
                                         Select c).ToList

                        For Each c In listaTags
                            c.IdPedido = idPedidoDestino
                            c.IdPedidoProducto = k.IdPedidoProducto
                        Next
                    Next
                End If
            Next


            ' An empty result leaves the "GetPedido" timestamp unchanged. The first matching row
            ' is reused, so repeated syncs overwrite one row per branch.
            If res.AllPedidos.Count > 0 Then
                'Guardar log
                Dim logSyncItem As LogSync = (From l In _dbEntities.LogSync
                                              Where l.IdSucursal = idSucursal And l.Item = "GetPedido"
                                              Select l).FirstOrDefault
                If logSyncItem Is Nothing Then
                    logSyncItem = New LogSync()
                    _dbEntities.LogSync.Add(logSyncItem)
                End If
                logSyncItem.IdSucursal = idSucursal
                logSyncItem.Fecha = MexicoTime(Now)
                logSyncItem.Item = "GetPedido"
                _dbEntities.SaveChanges()
            End If

            ' The warehouse context is disposed as the Using block exits, after the response
            ' object is built from in-memory lists.
            Return Request.CreateResponse(HttpStatusCode.OK, res)
            End Using
        End Function

    End Class
End Namespace
