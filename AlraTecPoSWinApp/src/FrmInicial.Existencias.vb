' Sends the active branch's unsynced inventory counts, their product lines and its stock movements
' to the web API, then marks the sent rows as synced in the local database. SendExistencias reads
' all three sets through one entity context into sync models, fills the text date fields the API
' receives, and posts them together as one JSON body. Only an "OK" reply leads to the rows being
' flagged with Sync and FechaSync, so any other outcome leaves them to be sent again on a later
' call. The result reports how many of each kind were sent.
Imports System.Data.Entity
Imports System.Data.SqlClient
Imports System.Net.Http
Imports Flurl.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WinApp.Models

Partial Public Class FrmInicial
    Inherits Telerik.WinControls.UI.RadForm

#Region "Existencias"
    ''' <summary>
    ''' Returns "inventories:lines:movements", for example 3 headers, 40 product lines and 12
    ''' movements give "3:40:12". A reply other than "OK" raises an exception, and network or
    ''' timeout errors from Flurl propagate to the caller unhandled.
    ''' </summary>
    Private Async Function SendExistencias() As Task(Of String)
        Using _Ctx As New AlraTecPoSEntities

            ' When the branch is "000" nothing is read or sent, and the method returns "0:0:0".
            Dim sucursal_activa As String = GetSucursalActiva()

            If sucursal_activa <> "000" Then

                ' Headers are picked when Sync is False or Nothing and IdStatus is not "TER".
                ' Product lines are picked by the same test on their parent header, not by their
                ' own Sync flag. Movements are filtered on Sync alone. Each ToList runs its query
                ' at once, so what gets posted is a snapshot.
                Dim _AllExistencias As New AllExistenciasSyncModel With {
                    .AllSucursalInventario = _Ctx.SucursalInventario.Where(Function(c) (c.Sync = False Or c.Sync Is Nothing) And c.IdStatus <> "TER").Select(Function(c) New SucursalInventarioSyncModel With {
                        .IdSucursalInventario = c.IdSucursalInventario,
                        .IdTipoInventario = c.IdTipoInventario,
                        .Fecha = c.Fecha,
                        .FechaInventario = c.FechaInventario,
                        .IdSucursal = c.IdSucursal,
                        .IdAlmacen = c.IdAlmacen,
                        .IdStatus = c.IdStatus,
                        .FechaCreacion = c.FechaCreacion,
                        .UsuarioCreacion = c.UsuarioCreacion,
                        .FechaEdicion = c.FechaEdicion,
                        .UsuarioEdicion = c.UsuarioEdicion
                    }).ToList(),
                     .AllSucursalInventarioProducto = _Ctx.SucursalInventarioProducto.Where(Function(c) (c.SucursalInventario.Sync = False Or c.SucursalInventario.Sync Is Nothing) And c.SucursalInventario.IdStatus <> "TER").Select(Function(c) New SucursalInventarioProductoSyncModel With {
                        .IdSucursalInventarioProducto = c.IdSucursalInventarioProducto,
                        .IdSucursalInventario = c.IdSucursalInventario,
                        .Fecha = c.Fecha,
                        .IdProducto = c.IdProducto,
                        .CodigoProducto = c.CodigoProducto,
                        .IdStatus = c.IdStatus,
                        .CantidadExistencias = c.CantidadExistencias,
                        .CantidadInventario = c.CantidadInventario,
                        .FechaCreacion = c.FechaCreacion,
                        .UsuarioCreacion = c.UsuarioCreacion,
                        .FechaEdicion = c.FechaEdicion,
                        .UsuarioEdicion = c.UsuarioEdicion
                    }).ToList(),
                     .AllSucursalMovimiento = _Ctx.SucursalMovimiento.Where(Function(c) c.Sync = False Or c.Sync Is Nothing).Select(Function(c) New SucursalMovimientoSyncModel With {
                         .IdSucursalMovimiento = c.IdSucursalMovimiento,
                         .Fecha = c.Fecha,
                         .IdTipoProceso = c.IdTipoProceso,
                         .IdTipoMovimiento = c.IdTipoMovimiento,
                         .IdSucursal = c.IdSucursal,
                         .IdSucursalOrigen = c.IdSucursalOrigen,
                         .IdSucursalDestino = c.IdSucursalDestino,
                         .IdAlmacenOrigen = c.IdAlmacenOrigen,
                         .IdAlmacenDestino = c.IdAlmacenDestino,
                         .IdPedido = c.IdPedido,
                         .IdTraspasoPT = c.IdTraspasoPT,
                         .IdTraspasoCV = c.IdTraspasoCV,
                         .IdTraspasoSucursal = c.IdTraspasoSucursal,
                         .IdVenta = c.IdVenta,
                         .IdBaja = c.IdBaja,
                         .IdTipoBaja = c.IdTipoBaja,
                         .IdAlta = c.IdAlta,
                         .IdTipoAlta = c.IdTipoAlta,
                         .IdProducto = c.IdProducto,
                         .CodigoProducto = c.CodigoProducto,
                         .Kit = c.Kit,
                         .IdProductoCompra = c.IdProductoCompra,
                         .CodigoProductoCompra = c.CodigoProductoCompra,
                         .Cantidad = c.Cantidad,
                         .FechaCreacion = c.FechaCreacion,
                         .UsuarioCreacion = c.UsuarioCreacion,
                         .FechaEdicion = c.FechaEdicion,
                         .UsuarioEdicion = c.UsuarioEdicion
                     }).ToList()
                }

                ' If all three lists are empty, no request is made.
                If _AllExistencias.AllSucursalInventario.Count + _AllExistencias.AllSucursalInventarioProducto.Count + _AllExistencias.AllSucursalMovimiento.Count > 0 Then

                    ' The text dates are filled in memory on the loaded lists rather than inside
                    ' the queries, because Entity Framework cannot turn a local method such as
                    ' DateTimeToWebAPI into SQL.
                    For Each Inventario As SucursalInventarioSyncModel In _AllExistencias.AllSucursalInventario
                        Inventario.FechaTxt = DateTimeToWebAPI(Inventario.Fecha)
                        Inventario.FechaInventarioTxt = DateTimeToWebAPI(Inventario.FechaInventario)
                        Inventario.FechaCreacionTxt = DateTimeToWebAPI(Inventario.FechaCreacion)
                        Inventario.FechaEdicionTxt = DateTimeToWebAPI(Inventario.FechaEdicion)
                    Next

                    For Each InventarioProducto As SucursalInventarioProductoSyncModel In _AllExistencias.AllSucursalInventarioProducto
                        InventarioProducto.FechaTxt = DateTimeToWebAPI(InventarioProducto.Fecha)
                        InventarioProducto.FechaCreacionTxt = DateTimeToWebAPI(InventarioProducto.FechaCreacion)
                        InventarioProducto.FechaEdicionTxt = DateTimeToWebAPI(InventarioProducto.FechaEdicion)
                    Next

                    For Each Movimiento As SucursalMovimientoSyncModel In _AllExistencias.AllSucursalMovimiento
                        Movimiento.FechaTxt = DateTimeToWebAPI(Movimiento.Fecha)
                        Movimiento.FechaCreacionTxt = DateTimeToWebAPI(Movimiento.FechaCreacion)
                        Movimiento.FechaEdicionTxt = DateTimeToWebAPI(Movimiento.FechaEdicion)
                    Next

                    Dim RestServiceUrl As String = ""

                    RestServiceUrl = $"{_webAPIUrl}/sync/updateExistencias/{sucursal_activa}"

                    LlenarTxtMsg("Send >> Existencias >> " & RestServiceUrl)

                    ' The final URL is {_webAPIUrl}/sync/updateExistencias/{branch}/{_token}.
                    ' Flurl's WithTimeout(Integer) counts seconds, so the limit here is 6000
                    ' seconds. The reply body is read as a JSON string.
                    Dim result As String = Await (RestServiceUrl & "/" & _token).WithTimeout(6000).PostJsonAsync(_AllExistencias).ReceiveJson(Of String)()

                    If result = "OK" Then

                        ' The rows to flag are found again by the IDs that were sent, since the
                        ' lists hold sync models and not tracked entities. Rows added after the
                        ' snapshot are not in these IDs, so they stay unsynced for the next call.
                        Dim IdInventarioUpdateList = _AllExistencias.AllSucursalInventario.Select(Function(a) a.IdSucursalInventario).ToList()

                        Dim InventarioUpdateList = _Ctx.SucursalInventario.Where(Function(a) IdInventarioUpdateList.Contains(a.IdSucursalInventario)).ToList()

                        For Each InventarioUpdate In InventarioUpdateList
                            InventarioUpdate.Sync = True
                            InventarioUpdate.FechaSync = Now
                        Next

                        ' Each group is saved on its own. If a later save fails, the groups saved
                        ' before it stay marked, even though the server has already accepted all
                        ' three.
                        _Ctx.SaveChanges()


                        ' A product line's own Sync flag is set here, but selection above ignores
                        ' it. A line under a header that is still unsynced would therefore be sent
                        ' again.
                        Dim IdInventarioProductoUpdateList = _AllExistencias.AllSucursalInventarioProducto.Select(Function(a) a.IdSucursalInventarioProducto).ToList()

                        Dim InventarioProductoUpdateList = _Ctx.SucursalInventarioProducto.Where(Function(a) IdInventarioProductoUpdateList.Contains(a.IdSucursalInventarioProducto)).ToList()

                        For Each InventarioProductoUpdate In InventarioProductoUpdateList
                            InventarioProductoUpdate.Sync = True
                            InventarioProductoUpdate.FechaSync = Now
                        Next

                        _Ctx.SaveChanges()


                        Dim IdMovimientoUpdateList = _AllExistencias.AllSucursalMovimiento.Select(Function(a) a.IdSucursalMovimiento).ToList()

                        ' Movements are matched by IdSucursalMovimiento. This mirrors the two
                        ' blocks before it, so each table is updated only for the rows it
                        ' contributed to the request.
                        Dim MovimientoUpdateList = _Ctx.SucursalMovimiento.Where(Function(a) IdMovimientoUpdateList.Contains(a.IdSucursalMovimiento)).ToList()

                        For Each MovimientoUpdate In MovimientoUpdateList
                            MovimientoUpdate.Sync = True
                            MovimientoUpdate.FechaSync = Now
                        Next

                        _Ctx.SaveChanges()

                    Else
                        ' The server's reply text becomes the exception message. Nothing has been
                        ' marked at this point, so every row remains pending.
                        Throw New Exception(result)
                    End If

                    ' The counts come from the lists that were sent, not from how many rows were
                    ' actually updated.
                    Return _AllExistencias.AllSucursalInventario.Count & ":" & _AllExistencias.AllSucursalInventarioProducto.Count & ":" & _AllExistencias.AllSucursalMovimiento.Count
                Else
                    Return "0:0:0"
                End If
            Else
                ' This is the same empty result as when there is nothing to send, so a caller
                ' cannot tell the two cases apart.
                Return "0:0:0"
            End If

        End Using
    End Function

#End Region

End Class
