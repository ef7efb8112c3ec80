' Builds, for one branch, a report of the stock movements that the central server flags as
' differing, grouped by the document that produced them. The method validates the token and
' resolves the branch. It then posts the branch's local movement ids to the server's
' getAllSyncExistDiferencias endpoint and keeps only the ids returned with Tipo "F". Those
' movements are reloaded through the controller's _dbEntities context and split into seven passes:
' Pedido PT, branch transfers, PT transfers, Compra-Venta transfers, Alta, Baja and Venta. Each
' pass emits one SyncExistenciasDiferenciaModel2 per distinct document id, and the combined list
' is returned sorted by date.
Imports System.Data.Entity
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports Flurl
Imports Flurl.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports Newtonsoft.Json

Namespace Controllers
    Partial Public Class SyncController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' The token travels in the URL path and is forwarded unchanged to the server call below,
        ''' so both this API and the server must accept the same token.
        ''' </summary>
        <Route("sync/getAllSyncExistDiferencia/sucursal/{idSucursal}/{token}")>
        <HttpGet()>
        Public Async Function getAllSyncExistDiferenciasSucursal(<FromUri()> idSucursal As String, <FromUri()> token As String) As Task(Of HttpResponseMessage)
            ' funcionName only labels the error payload returned on a failed token check; routing
            ' does not use it.
            Dim funcionName As String = "sync/getAllSyncExistDiferenciasSucursal/" & idSucursal & "/" & token
            ' The caller's address goes to ValidateToken along with the token. On failure the
            ' method returns 401 before touching the database or the server.
            Dim ipClient As String = HttpContext.Current.Request.UserHostAddress
            ' Validar token
            If Not GlobalFunctions.ValidateToken(token, True, ipClient).Valido Then Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, funcionName, "El token es inválido"))

            ' A dash stands for the current branch, so the first IdSucursal in SucursalActiva is
            ' used. First throws if that table is empty, so this shortcut needs at least one
            ' active branch row.
            If idSucursal = "-" Then idSucursal = _dbEntities.SucursalActiva.Select(Function(s) s.IdSucursal).First

            ' Single requires exactly one matching branch, so an unknown id throws instead of
            ' producing an empty report. SucTxt joins IdAlmacen and Nombre: almacen 5 and name
            ' Centro give "5 - Centro". Every report entry reuses these two values.
            Dim sucMatriz = _dbEntities.Sucursal.Where(Function(s) s.IdSucursal = idSucursal).Select(Function(s) New With {.IdSuc = s.IdSucursal, .SucTxt = s.IdAlmacen & " - " & s.Nombre}).Single
            ' The whole Producto table is loaded once so that the product label lookups in every
            ' pass run in memory instead of issuing one query per movement.
            Dim allProductos = _dbEntities.Producto.Select(Function(p) p).ToList

            ' This is the distinct id of every local movement for the branch. It is sent as the
            ' JSON body so the server can compare it against its own records.
            Dim idsMovs = _dbEntities.SucursalMovimiento.Where(Function(m) m.IdSucursal = idSucursal).Select(Function(m) m.IdSucursalMovimiento).Distinct.ToList

            ' The URL is ServidorWebAPI plus
            ' /sync/getAllSyncExistDiferencias/servidor/{idSucursal}/{token}. Flurl's WithTimeout
            ' takes seconds, so the call may wait up to 30 minutes. A timeout or a non-success
            ' status raises a Flurl exception, which ends this request without a report.
            Dim allDiferencias = Await String.Concat(My.Settings.ServidorWebAPI & "/sync/getAllSyncExistDiferencias/servidor/" & idSucursal, "/", token).WithTimeout(1800).PostJsonAsync(idsMovs).ReceiveJson(Of List(Of SyncExistenciasDiferenciaModel))

            ' idsMovs is reused here and now holds only the distinct movement ids of entries whose
            ' Tipo is "F". Every other entry returned by the server is dropped at this point.
            idsMovs = allDiferencias.Where(Function(a) a.Tipo = "F").Select(Function(a) a.IdSucMov).Distinct.ToList
            ' Contains on the in-memory list becomes an IN filter in the query, which loads the
            ' full movement rows the passes below work on. If the server returned no "F" entries,
            ' this list is empty and the response is an empty array with status 200.
            Dim allMovs = _dbEntities.SucursalMovimiento.Where(Function(s) idsMovs.Contains(s.IdSucursalMovimiento)).Select(Function(s) s).ToList

            ' The integer links are nullable: comparing a missing one gives Nothing, taken as False.
            ' Each group below adds one entry per source document. A movement linked to several
            ' documents appears in each matching group.
            Dim allSyncDiferencias As New List(Of SyncExistenciasDiferenciaModel2)
            'Pedidos PT
            For Each pedidoId In allMovs.Where(Function(a) If(a.IdPedido > 0, False)).Select(Function(a) a.IdPedido).Distinct.ToList
                ' Every entry carries the branch id and label resolved once above, whatever
                ' document type it describes.
                Dim syncDif As New SyncExistenciasDiferenciaModel2
                syncDif.IdSucursal = sucMatriz.IdSuc
                syncDif.SucursalTxt = sucMatriz.SucTxt
                syncDif.Tipo = "Pedido PT"
                syncDif.Id = pedidoId

                ' Single throws if the order row referenced by a movement is absent from the local
                ' database, and that failure aborts the whole request.
                Dim pedido = _dbEntities.Pedido.Where(Function(p) p.IdPedido = pedidoId).Select(Function(p) p).Single
                syncDif.Folio = pedido.Folio
                syncDif.Fecha = pedido.Fecha
                syncDif.FechaTxt = GlobalFunctions.FechaMayusculasMinusculas(pedido.Fecha)

                ' The group cannot be empty because pedidoId was taken from allMovs, so First
                ' never fails. When the movements of one order have different types, only the type
                ' of the first one in query order is reported.
                syncDif.IdTipoMovimiento = allMovs.Where(Function(m) If(m.IdPedido = pedido.IdPedido, False)).Select(Function(a) a.IdTipoMovimiento).First
                syncDif.CantidadMovs = allMovs.Where(Function(m) If(m.IdPedido = pedido.IdPedido, False)).Select(Function(a) a).Count
                ' Sorting by code length and then by code puts shorter codes first, so codes "10",
                ' "2" and "100" come out as "2", "10", "100" rather than in plain text order.
                syncDif.AllProductos = allMovs.Where(Function(m) If(m.IdPedido = pedidoId, False)).OrderBy(Function(m) m.CodigoProducto.Length).ThenBy(Function(m) m.CodigoProducto).Select(Function(b) New SyncExistenciasProductoModel() With {.IdSucursalMovimiento = b.IdSucursalMovimiento, .IdProducto = b.IdProducto, .CodigoProducto = b.CodigoProducto, .Cantidad = b.Cantidad}).ToList
                For Each producto In syncDif.AllProductos
                    ' ProductoTxt is filled after the list is built, from the in-memory product
                    ' table. Single throws if the movement's product id is not present in
                    ' Producto.
                    producto.ProductoTxt = allProductos.Where(Function(p) p.IdProducto = producto.IdProducto).Select(Function(a) a.CodigoProducto & " - " & a.Nombre).Single
                Next

                allSyncDiferencias.Add(syncDif)
            Next

            'Traspaso Entre Sucursales
            For Each traspasoId In allMovs.Where(Function(a) a.IdTraspasoSucursal IsNot Nothing).Select(Function(a) a.IdTraspasoSucursal).Distinct.ToList
                ' This pass has the same shape as the order pass, but it is keyed by
                ' IdTraspasoSucursal and adds a Detalle text naming both branches.
                Dim syncDif As New SyncExistenciasDiferenciaModel2
                syncDif.IdSucursal = sucMatriz.IdSuc
                syncDif.SucursalTxt = sucMatriz.SucTxt
                syncDif.Tipo = "Traspaso entre Sucursales"
                syncDif.Id = traspasoId

                Dim traspaso = _dbEntities.TraspasoSucursal.Where(Function(p) p.IdTraspasoSucursal = traspasoId).Select(Function(p) p).Single
                ' The transfer id doubles as the folio for this document type.
                syncDif.Folio = traspaso.IdTraspasoSucursal
                syncDif.Fecha = traspaso.FechaTraspaso
                syncDif.FechaTxt = GlobalFunctions.FechaMayusculasMinusculas(traspaso.FechaTraspaso)

                syncDif.IdTipoMovimiento = allMovs.Where(Function(m) m.IdTraspasoSucursal = traspasoId).Select(Function(a) a.IdTipoMovimiento).First
                syncDif.CantidadMovs = allMovs.Where(Function(m) m.IdTraspasoSucursal = traspasoId).Select(Function(a) a).Count
                ' The origin and destination names are each looked up with Single and joined with
                ' an HTML <br/>, so Detalle holds markup rather than plain text.
                syncDif.Detalle = "Suc Origen: " & _dbEntities.Sucursal.Where(Function(s) s.IdSucursal = traspaso.IdSucursalOrigen).Select(Function(s) s.Nombre).Single
                syncDif.Detalle &= "<br/>Suc Destino: " & _dbEntities.Sucursal.Where(Function(s) s.IdSucursal = traspaso.IdSucursalDestino).Select(Function(s) s.Nombre).Single
                syncDif.AllProductos = allMovs.Where(Function(m) m.IdTraspasoSucursal = traspasoId).OrderBy(Function(m) m.CodigoProducto.Length).ThenBy(Function(m) m.CodigoProducto).Select(Function(b) New SyncExistenciasProductoModel() With {.IdSucursalMovimiento = b.IdSucursalMovimiento, .IdProducto = b.IdProducto, .CodigoProducto = b.CodigoProducto, .Cantidad = b.Cantidad}).ToList
                For Each producto In syncDif.AllProductos
                    producto.ProductoTxt = allProductos.Where(Function(p) p.IdProducto = producto.IdProducto).Select(Function(a) a.CodigoProducto & " - " & a.Nombre).Single
                Next

                allSyncDiferencias.Add(syncDif)
            Next

            'Traspaso PT Sin Pedido
            For Each traspasoId In allMovs.Where(Function(a) a.IdTraspasoPT IsNot Nothing AndAlso a.IdTraspasoPT > 0).Select(Function(a) a.IdTraspasoPT).Distinct.ToList
                ' PT transfers are keyed by IdTraspasoPT, and only positive ids qualify, so zero
                ' or Nothing links are skipped.
                Dim syncDif As New SyncExistenciasDiferenciaModel2
                syncDif.IdSucursal = sucMatriz.IdSuc
                syncDif.SucursalTxt = sucMatriz.SucTxt
                syncDif.Tipo = "Traspaso PT Sin Pedido"
                syncDif.Id = traspasoId

                Dim traspaso = _dbEntities.TraspasoPT.Where(Function(p) p.IdTraspasoPT = traspasoId).Select(Function(p) p).Single
                ' The folio comes from SAPStockTransferDocNum rather than from the transfer's own
                ' id.
                syncDif.Folio = traspaso.SAPStockTransferDocNum
                syncDif.Fecha = traspaso.FechaTraspaso
                syncDif.FechaTxt = GlobalFunctions.FechaMayusculasMinusculas(traspaso.FechaTraspaso)

                syncDif.IdTipoMovimiento = allMovs.Where(Function(m) If(m.IdTraspasoPT = traspasoId, False)).Select(Function(a) a.IdTipoMovimiento).First
                syncDif.CantidadMovs = allMovs.Where(Function(m) If(m.IdTraspasoPT = traspasoId, False)).Select(Function(a) a).Count
                syncDif.AllProductos = allMovs.Where(Function(m) If(m.IdTraspasoPT = traspasoId, False)).OrderBy(Function(m) m.CodigoProducto.Length).ThenBy(Function(m) m.CodigoProducto).Select(Function(b) New SyncExistenciasProductoModel() With {.IdSucursalMovimiento = b.IdSucursalMovimiento, .IdProducto = b.IdProducto, .CodigoProducto = b.CodigoProducto, .Cantidad = b.Cantidad}).ToList
                For Each producto In syncDif.AllProductos
                    producto.ProductoTxt = allProductos.Where(Function(p) p.IdProducto = producto.IdProducto).Select(Function(a) a.CodigoProducto & " - " & a.Nombre).Single
                Next

                allSyncDiferencias.Add(syncDif)
            Next

            'Traspasos Compra-Venta
            For Each traspasoCVId In allMovs.Where(Function(a) a.IdTraspasoCV IsNot Nothing AndAlso a.IdTraspasoCV > 0).Select(Function(a) a.IdTraspasoCV).Distinct.ToList
                ' Compra-Venta transfers follow the PT transfer pattern: only positive
                ' IdTraspasoCV values qualify, and the folio again comes from
                ' SAPStockTransferDocNum.
                Dim syncDif As New SyncExistenciasDiferenciaModel2
                syncDif.IdSucursal = sucMatriz.IdSuc
                syncDif.SucursalTxt = sucMatriz.SucTxt
                syncDif.Tipo = "Traspaso Compra-Venta"
                syncDif.Id = traspasoCVId

                ' Single throws if the transfer row is absent locally, and that failure aborts the
                ' request.
                Dim traspaso = _dbEntities.TraspasoCV.Where(Function(p) p.IdTraspasoCV = traspasoCVId).Select(Function(p) p).Single
                syncDif.Folio = traspaso.SAPStockTransferDocNum
                syncDif.Fecha = traspaso.FechaTraspaso
                syncDif.FechaTxt = GlobalFunctions.FechaMayusculasMinusculas(traspaso.FechaTraspaso)

                syncDif.IdTipoMovimiento = allMovs.Where(Function(m) If(m.IdTraspasoCV = traspasoCVId, False)).Select(Function(a) a.IdTipoMovimiento).First
                syncDif.CantidadMovs = allMovs.Where(Function(m) If(m.IdTraspasoCV = traspasoCVId, False)).Select(Function(a) a).Count
                syncDif.AllProductos = allMovs.Where(Function(m) If(m.IdTraspasoCV = traspasoCVId, False)).OrderBy(Function(m) m.CodigoProducto.Length).ThenBy(Function(m) m.CodigoProducto).Select(Function(b) New SyncExistenciasProductoModel() With {.IdSucursalMovimiento = b.IdSucursalMovimiento, .IdProducto = b.IdProducto, .CodigoProducto = b.CodigoProducto, .Cantidad = b.Cantidad}).ToList
                For Each producto In syncDif.AllProductos
                    producto.ProductoTxt = allProductos.Where(Function(p) p.IdProducto = producto.IdProducto).Select(Function(a) a.CodigoProducto & " - " & a.Nombre).Single
                Next

                allSyncDiferencias.Add(syncDif)
            Next

            'Altas
            For Each altaId In allMovs.Where(Function(a) a.IdAlta IsNot Nothing).Select(Function(a) a.IdAlta).Distinct.ToList
                ' Alta entries use the Alta id as both Id and Folio. Here any link that is not
                ' Nothing qualifies, with no positive check.
                Dim syncDif As New SyncExistenciasDiferenciaModel2
                syncDif.IdSucursal = sucMatriz.IdSuc
                syncDif.SucursalTxt = sucMatriz.SucTxt
                syncDif.Tipo = "Alta"
                syncDif.Id = altaId

                Dim alta = _dbEntities.Alta.Where(Function(p) p.IdAlta = altaId).Select(Function(p) p).Single
                syncDif.Folio = alta.IdAlta
                syncDif.Fecha = alta.Fecha
                syncDif.FechaTxt = GlobalFunctions.FechaMayusculasMinusculas(alta.Fecha)

                syncDif.IdTipoMovimiento = allMovs.Where(Function(m) m.IdAlta = altaId).Select(Function(a) a.IdTipoMovimiento).First
                syncDif.CantidadMovs = allMovs.Where(Function(m) m.IdAlta = altaId).Select(Function(a) a).Count
                syncDif.AllProductos = allMovs.Where(Function(m) m.IdAlta = altaId).OrderBy(Function(m) m.CodigoProducto.Length).ThenBy(Function(m) m.CodigoProducto).Select(Function(b) New SyncExistenciasProductoModel() With {.IdSucursalMovimiento = b.IdSucursalMovimiento, .IdProducto = b.IdProducto, .CodigoProducto = b.CodigoProducto, .Cantidad = b.Cantidad}).ToList
                For Each producto In syncDif.AllProductos
                    producto.ProductoTxt = allProductos.Where(Function(p) p.IdProducto = producto.IdProducto).Select(Function(a) a.CodigoProducto & " - " & a.Nombre).Single
                Next

                allSyncDiferencias.Add(syncDif)
            Next

            'Bajas
            For Each bajaId In allMovs.Where(Function(a) a.IdBaja IsNot Nothing).Select(Function(a) a.IdBaja).Distinct.ToList
                ' Baja entries mirror the Alta pass field for field, keyed by IdBaja.
                Dim syncDif As New SyncExistenciasDiferenciaModel2
                syncDif.IdSucursal = sucMatriz.IdSuc
                syncDif.SucursalTxt = sucMatriz.SucTxt
                syncDif.Tipo = "Baja"
                syncDif.Id = bajaId

                Dim baja = _dbEntities.Baja.Where(Function(p) p.IdBaja = bajaId).Select(Function(p) p).Single
                syncDif.Folio = baja.IdBaja
                syncDif.Fecha = baja.Fecha
                syncDif.FechaTxt = GlobalFunctions.FechaMayusculasMinusculas(baja.Fecha)

                syncDif.IdTipoMovimiento = allMovs.Where(Function(m) m.IdBaja = bajaId).Select(Function(a) a.IdTipoMovimiento).First
                syncDif.CantidadMovs = allMovs.Where(Function(m) m.IdBaja = bajaId).Select(Function(a) a).Count
                syncDif.AllProductos = allMovs.Where(Function(m) m.IdBaja = bajaId).OrderBy(Function(m) m.CodigoProducto.Length).ThenBy(Function(m) m.CodigoProducto).Select(Function(b) New SyncExistenciasProductoModel() With {.IdSucursalMovimiento = b.IdSucursalMovimiento, .IdProducto = b.IdProducto, .CodigoProducto = b.CodigoProducto, .Cantidad = b.Cantidad}).ToList
                For Each producto In syncDif.AllProductos
                    producto.ProductoTxt = allProductos.Where(Function(p) p.IdProducto = producto.IdProducto).Select(Function(a) a.CodigoProducto & " - " & a.Nombre).Single
                Next

                allSyncDiferencias.Add(syncDif)
            Next

            'Ventas
            For Each ventaId In allMovs.Where(Function(a) If(a.IdVenta > 0, False)).Select(Function(a) a.IdVenta).Distinct.ToList
                ' Venta entries require a positive IdVenta and use the sale id as the folio.
                Dim syncDif As New SyncExistenciasDiferenciaModel2
                syncDif.IdSucursal = sucMatriz.IdSuc
                syncDif.SucursalTxt = sucMatriz.SucTxt
                syncDif.Tipo = "Venta"
                syncDif.Id = ventaId

                Dim venta = _dbEntities.Venta.Where(Function(p) p.IdVenta = ventaId).Select(Function(p) p).Single
                syncDif.Folio = venta.IdVenta
                syncDif.Fecha = venta.Fecha
                syncDif.FechaTxt = GlobalFunctions.FechaMayusculasMinusculas(venta.Fecha)

                syncDif.IdTipoMovimiento = allMovs.Where(Function(m) If(m.IdVenta = ventaId, False)).Select(Function(a) a.IdTipoMovimiento).First
                syncDif.CantidadMovs = allMovs.Where(Function(m) If(m.IdVenta = ventaId, False)).Select(Function(a) a).Count
                syncDif.AllProductos = allMovs.Where(Function(m) If(m.IdVenta = ventaId, False)).OrderBy(Function(m) m.CodigoProducto.Length).ThenBy(Function(m) m.CodigoProducto).Select(Function(b) New SyncExistenciasProductoModel() With {.IdSucursalMovimiento = b.IdSucursalMovimiento, .IdProducto = b.IdProducto, .CodigoProducto = b.CodigoProducto, .Cantidad = b.Cantidad}).ToList
                For Each producto In syncDif.AllProductos
                    producto.ProductoTxt = allProductos.Where(Function(p) p.IdProducto = producto.IdProducto).Select(Function(a) a.CodigoProducto & " - " & a.Nombre).Single
                Next

                allSyncDiferencias.Add(syncDif)
            Next

            ' OrderBy is stable, so entries with the same Fecha keep their pass order: Pedido PT,
            ' branch transfers, PT, Compra-Venta, Alta, Baja, Venta.
            allSyncDiferencias = allSyncDiferencias.OrderBy(Function(a) a.Fecha).Select(Function(a) a).ToList
            ' The list is serialized through Web API content negotiation, and an empty list still
            ' yields status 200.
            Return Request.CreateResponse(HttpStatusCode.OK, allSyncDiferencias)
        End Function

    End Class
End Namespace
