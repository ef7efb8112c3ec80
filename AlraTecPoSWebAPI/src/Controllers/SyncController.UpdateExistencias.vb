Imports System.Web.Http
Imports System.Net.Http
Imports AlraTec.PoS.WebAPI.Models
Imports AlraTec.PoS.ClassLibrary
Imports SKIA.FuncionesComunes
Imports SKIA.FuncionesComunes.API
Imports System.Web
Imports Flurl.Http

Namespace Controllers

    Partial Public Class SyncController
        Inherits System.Web.Http.ApiController


#Region "Sync Lineal"

#Region "Allow HTTP"

        <HttpPost, HttpOptions, Route("sync/updateExistencias/{idSucursal}/{token}")>
        Public Function updateExistencias(<FromBody> allItems As AllExistenciasSyncModel, <FromUri()> idSucursal As String, <FromUri()> token As String) As Net.Http.HttpResponseMessage

            ' A missing body skips all work and falls through to the "-" reply at the end of the
            ' method.
            If allItems IsNot Nothing Then

                Dim url As String = "sync/updateExistencias/" & idSucursal & "/" & token
                Dim useripaddress As String = HttpContext.Current.Request.UserHostAddress
                ' The token is checked together with the caller's IP before a transaction is
                ' opened, so a rejected call touches no data.
                If Not ValidateToken(token, True, useripaddress).Valido Then Return Request.CreateResponse(Net.HttpStatusCode.Unauthorized, CreateError(Net.HttpStatusCode.Unauthorized, url, "El token es inválido"))

                Dim response As String = "OK"
                ' tran is declared outside the Try so that the Finally block can dispose it on
                ' every path, including the error reply.
                Dim tran As System.Data.Entity.DbContextTransaction = Nothing

                Try
                    ' Every SaveChanges and ExecuteSqlCommand below runs on _dbEntities inside
                    ' this one transaction. Nothing is kept unless the Commit near the end is
                    ' reached, so a failure on any record rolls back the whole batch.
                    tran = _dbEntities.Database.BeginTransaction()
                    For Each sinc As SucursalInventarioSyncModel In allItems.AllSucursalInventario

                        ' Headers are matched by the branch's own id (IdSync) together with the
                        ' route's idSucursal. Two branches can therefore send the same IdSync
                        ' without clashing. SingleOrDefault throws if the pair is stored twice,
                        ' which rolls back the batch.
                        Dim p = (From s As SucursalInventario In _dbEntities.SucursalInventario
                                     Where s.IdSync = sinc.IdSucursalInventario And s.IdSucursal = idSucursal).SingleOrDefault

                        ' When no stored header matches, a new row is added. Otherwise the
                        ' existing row is overwritten field by field below.
                        If p Is Nothing Then
                            p = New SucursalInventario
                            _dbEntities.SucursalInventario.Add(p)
                        End If

                        p.IdSync = sinc.IdSucursalInventario
                        p.IdTipoInventario = sinc.IdTipoInventario
                        ' Fecha and FechaCreacion take .Value, so the payload must carry those
                        ' dates, and a missing one throws and rolls back the batch.
                        ' FechaInventario and FechaEdicion keep the nullable result.
                        p.Fecha = DateTimeFromWebApp(sinc.FechaTxt).Value
                        p.FechaInventario = DateTimeFromWebApp(sinc.FechaInventarioTxt)
                        p.IdSucursal = sinc.IdSucursal
                        p.IdAlmacen = sinc.IdAlmacen
                        p.IdStatus = sinc.IdStatus
                        p.FechaCreacion = DateTimeFromWebApp(sinc.FechaCreacionTxt).Value
                        p.UsuarioCreacion = sinc.UsuarioCreacion
                        p.FechaEdicion = DateTimeFromWebApp(sinc.FechaEdicionTxt)
                        p.UsuarioEdicion = sinc.UsuarioEdicion
                        p.Sync = True
                        p.FechaSync = MexicoTime(Now)

                        ' The header is saved before its detail is handled. This gives a new
                        ' header its IdSucursalInventario, which the DELETE and the detail rows
                        ' below rely on.
                        _dbEntities.SaveChanges()

                        ' traslado detalle
                        Dim listProductos As List(Of SucursalInventarioProductoSyncModel) = (From s As SucursalInventarioProductoSyncModel In allItems.AllSucursalInventarioProducto
                                                                                             Where s.IdSucursalInventario = sinc.IdSucursalInventario).ToList()

                        'delete por si hubiera llegado a ver cambios en el detalle
                        Dim sqlCommand As String = "DELETE FROM sucursalInventarioProducto
                                            WHERE idSucursalInventario = " & p.IdSucursalInventario
                        ' Detail rows are picked from the payload by the branch's
                        ' IdSucursalInventario, but the stored rows are deleted by the server's
                        ' key p.IdSucursalInventario. Every stored detail row is removed and the
                        ' posted ones are inserted again, so a resend replaces the detail as a
                        ' whole. A header with no posted detail ends up with none.
                        _dbEntities.Database.ExecuteSqlCommand(sqlCommand)

                        For Each synProducto As SucursalInventarioProductoSyncModel In listProductos

                            ' Detail rows are never matched against stored rows. Each one is added
                            ' as a new row because the DELETE above already cleared the old ones.
                            Dim pProducto As New SucursalInventarioProducto
                            _dbEntities.SucursalInventarioProducto.Add(pProducto)

                            pProducto.IdSync = synProducto.IdSucursalInventarioProducto
                            ' The detail links to the server's header key, not to the id the
                            ' branch used.
                            pProducto.IdSucursalInventario = p.IdSucursalInventario

                            pProducto.Fecha = DateTimeFromWebApp(synProducto.FechaTxt).Value
                            pProducto.IdProducto = synProducto.IdProducto
                            pProducto.CodigoProducto = synProducto.CodigoProducto
                            pProducto.IdStatus = synProducto.IdStatus
                            pProducto.CantidadExistencias = synProducto.CantidadExistencias
                            pProducto.CantidadInventario = synProducto.CantidadInventario
                            pProducto.FechaCreacion = DateTimeFromWebApp(synProducto.FechaCreacionTxt).Value
                            pProducto.UsuarioCreacion = synProducto.UsuarioCreacion
                            pProducto.FechaEdicion = DateTimeFromWebApp(synProducto.FechaEdicionTxt)
                            pProducto.UsuarioEdicion = synProducto.UsuarioEdicion
                            pProducto.Sync = True
                            pProducto.FechaSync = MexicoTime(Now)
                            ' Saving after each detail row commits nothing yet, because the outer
                            ' transaction is still open.
                            _dbEntities.SaveChanges()
                        Next

                    Next


                    'traslado movimientos
                    Dim Mov As SucursalMovimiento

                    'elimino pedidos si ya existe para no duplicar registros
                    Dim listaId As List(Of Integer?) = (From a As SucursalMovimientoSyncModel In allItems.AllSucursalMovimiento
                                                        Where a.IdPedido > 0).Select(Function(a) a.IdPedido).Distinct.ToList

                    ' For each distinct IdPedido above zero among the posted movements, every
                    ' stored movement with that IdPedido is deleted. The filter has no IdSucursal,
                    ' so the delete is keyed on IdPedido alone. For example, posted IdPedido
                    ' values 5, 5 and 7 give the list {5, 7} and two DELETE commands.
                    For Each id In listaId
                        ' elimina existencia para dejar la nueva existencia
                        Dim strCommand As String = "DELETE FROM sucursalMovimiento 
                                                     WHERE IdPedido = '" & id & "'"
                        _dbEntities.Database.ExecuteSqlCommand(strCommand)
                    Next

                    'elimino traspaso de productoterminado si ya existe para no duplicar registros
                    listaId = (From a As SucursalMovimientoSyncModel In allItems.AllSucursalMovimiento
                               Where a.IdTraspasoPT > 0).Select(Function(a) a.IdTraspasoPT).Distinct.ToList
                    ' The same replace-by-group step runs for IdTraspasoPT values above zero.
                    For Each id In listaId
                        ' elimina existencia para dejar la nueva existencia
                        Dim strCommand As String = "DELETE FROM sucursalMovimiento 
                                                     WHERE IdTraspasoPT = '" & id & "'"
                        _dbEntities.Database.ExecuteSqlCommand(strCommand)
                    Next

                    'elimino traspaso de consignacion de venta si ya existe para no duplicar registros
                    listaId = (From a As SucursalMovimientoSyncModel In allItems.AllSucursalMovimiento
                               Where a.IdTraspasoCV > 0).Select(Function(a) a.IdTraspasoCV).Distinct.ToList
                    ' The same replace-by-group step runs for IdTraspasoCV values above zero.
                    For Each id In listaId
                        ' elimina existencia para dejar la nueva existencia
                        Dim strCommand As String = "DELETE FROM sucursalMovimiento 
                                                     WHERE IdTraspasoCV = '" & id & "'"
                        _dbEntities.Database.ExecuteSqlCommand(strCommand)
                    Next


                    'elimino traspaso de sucursal si ya existe para no duplicar registros
                    Dim listTra = (From a As SucursalMovimientoSyncModel In allItems.AllSucursalMovimiento
                                   Where a.IdTraspasoSucursal IsNot Nothing).Select(Function(a) New With {a.IdTraspasoSucursal, a.IdTipoMovimiento}).Distinct.ToList

                    ' Transfers between branches are cleared per pair of IdTraspasoSucursal and
                    ' IdTipoMovimiento. Only movements of the same type under that transfer are
                    ' deleted.
                    For Each ts In listTra

                        ' elimina movimientos para dejar la nueva lista
                        Dim strCommand As String = "DELETE FROM sucursalMovimiento 
                                                     WHERE IdTraspasoSucursal = @p0 
                                                        AND IdTipoMovimiento = @p1"
                        ' ExecuteSqlCommand binds the extra arguments to @p0 and @p1 in order. A
                        ' null IdTipoMovimiento is sent as an empty string, so it matches rows
                        ' holding "" and not rows holding NULL.
                        _dbEntities.Database.ExecuteSqlCommand(strCommand, ts.IdTraspasoSucursal, If(ts.IdTipoMovimiento, ""))
                    Next

                    'altas
                    Dim listaId_str As List(Of String) = (From a As SucursalMovimientoSyncModel In allItems.AllSucursalMovimiento
                                                          Where a.IdAlta IsNot Nothing).Select(Function(a) a.IdAlta).Distinct.ToList

                    ' Alta groups are string ids, cleared with a bound @p0. Only non-null IdAlta
                    ' values form a group.
                    For Each id In listaId_str
                        ' elimina id existencias para dejar la lista
                        Dim strCommand As String = "DELETE FROM sucursalMovimiento 
                                                     WHERE IdAlta = @p0"
                        _dbEntities.Database.ExecuteSqlCommand(strCommand, id)
                    Next

                    'bajas
                    listaId_str = (From a As SucursalMovimientoSyncModel In allItems.AllSucursalMovimiento
                                                          Where a.IdBaja IsNot Nothing).Select(Function(a) a.IdBaja).Distinct.ToList

                    ' Baja groups are handled the same way as the altas above.
                    For Each id In listaId_str
                        ' elimina id existencias para dejar la nueva lista
                        Dim strCommand As String = "DELETE FROM sucursalMovimiento 
                                                     WHERE IdBaja = @p0"
                        _dbEntities.Database.ExecuteSqlCommand(strCommand, id)
                    Next

                    ' The upsert runs only after all group deletes. A movement whose group was
                    ' just cleared is no longer found, so it is inserted again. A movement outside
                    ' those groups is updated in place if its IdSync already exists for the
                    ' branch.
                    For Each msync As SucursalMovimientoSyncModel In allItems.AllSucursalMovimiento

                        ' Movements are matched by IdSync and idSucursal. As with the headers,
                        ' SingleOrDefault throws on a duplicate and rolls back the batch.
                        Mov = (From p As SucursalMovimiento In _dbEntities.SucursalMovimiento
                               Where p.IdSync = msync.IdSucursalMovimiento And p.IdSucursal = idSucursal).SingleOrDefault

                        If Mov Is Nothing Then
                            Mov = New SucursalMovimiento
                            _dbEntities.SucursalMovimiento.Add(Mov)
                        End If

                        Mov.IdSync = msync.IdSucursalMovimiento
                        Mov.Fecha = DateTimeFromWebApp(msync.FechaTxt).Value
                        Mov.IdTipoProceso = msync.IdTipoProceso
                        Mov.IdTipoMovimiento = msync.IdTipoMovimiento
                        Mov.IdSucursal = msync.IdSucursal
                        Mov.IdSucursalOrigen = msync.IdSucursalOrigen
                        Mov.IdSucursalDestino = msync.IdSucursalDestino
                        Mov.IdAlmacenOrigen = msync.IdAlmacenOrigen
                        Mov.IdAlmacenDestino = msync.IdAlmacenDestino
                        Mov.IdPedido = msync.IdPedido
                        Mov.IdTraspasoPT = msync.IdTraspasoPT
                        Mov.IdTraspasoCV = msync.IdTraspasoCV
                        Mov.IdTraspasoSucursal = msync.IdTraspasoSucursal
                        Mov.IdVenta = msync.IdVenta
                        Mov.IdBaja = msync.IdBaja
                        Mov.IdTipoBaja = msync.IdTipoBaja
                        Mov.IdAlta = msync.IdAlta
                        Mov.IdTipoAlta = msync.IdTipoAlta
                        Mov.IdProducto = msync.IdProducto
                        Mov.CodigoProducto = msync.CodigoProducto
                        Mov.Kit = msync.Kit
                        Mov.IdProductoCompra = msync.IdProductoCompra
                        Mov.CodigoProductoCompra = msync.CodigoProductoCompra
                        Mov.Cantidad = msync.Cantidad
                        Mov.FechaCreacion = DateTimeFromWebApp(msync.FechaCreacionTxt).Value
                        Mov.UsuarioCreacion = msync.UsuarioCreacion
                        Mov.FechaEdicion = DateTimeFromWebApp(msync.FechaEdicionTxt)
                        Mov.UsuarioEdicion = msync.UsuarioEdicion
                        Mov.Sync = True
                        ' This FechaSync takes the server clock as is, while the inventory rows
                        ' above pass Now through MexicoTime.
                        Mov.FechaSync = Now

                        ' Each movement is saved on its own, but still inside the open
                        ' transaction.
                        _dbEntities.SaveChanges()
                    Next


                    ' log 
                    Dim log As LogSync = (From l As LogSync In _dbEntities.LogSync
                                          Where l.IdSucursal = idSucursal And l.Item = "SendExistencias").FirstOrDefault
                    ' Each branch has one LogSync row with Item "SendExistencias". If several
                    ' exist, FirstOrDefault updates the first one.
                    If log Is Nothing Then
                        log = New LogSync
                        _dbEntities.LogSync.Add(log)
                    End If
                    log.IdSucursal = idSucursal
                    log.Fecha = MexicoTime(Now)
                    log.Item = "SendExistencias"
                    _dbEntities.SaveChanges()

                    ' Single throws when the branch id has no row or several rows. That lands in
                    ' the Catch and discards every change made above.
                    Dim sucu = (From s As Sucursal In _dbEntities.Sucursal Where s.IdSucursal = idSucursal).Single

                    ' ValidateToken is called again, with False and an empty IP, only to read the
                    ' token's IP and Usuario for the log entry.
                    Dim tok = ValidateToken(token, False, "")

                    Dim enti As ClassLibrary.Log = New ClassLibrary.Log With
                            {
                                .Equipo = tok.IP,
                                .IP = HttpContext.Current.Request.UserHostAddress,
                                .Fecha = MexicoTime(Now),
                                .Usuario = tok.Usuario,
                                .TipoItem1 = "Sync",
                                .Item1 = "Sucursal: " & sucu.IdSucursal & " - " & sucu.Nombre,
                                .Detalle = "SYNC: EXISTENCIAS"
                            }

                    ' The Log row is part of the same transaction, so it is stored only if the
                    ' sync commits.
                    _dbEntities.Log.Add(enti)

                    _dbEntities.SaveChanges()


                    ' This is the only Commit. Every return before it leaves the transaction
                    ' uncommitted.
                    tran.Commit()

                    Return Request.CreateResponse(Net.HttpStatusCode.Accepted, response)

                Catch ex As Exception
                    ' The reply text joins the exception message with up to two levels of inner
                    ' messages, separated by " >> ".
                    Dim strSql = ex.Message
                    If ex.InnerException IsNot Nothing Then strSql &= " >> " & ex.InnerException.Message
                    If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then strSql &= " >> " & ex.InnerException.InnerException.Message
                    ' Errors also answer 202 Accepted, so callers must read the body: "OK" means
                    ' success and any other text is an error.
                    Return Request.CreateResponse(Net.HttpStatusCode.Accepted, strSql)
                Finally
                    ' deshace los cambios si no se confirmaron
                    If tran IsNot Nothing Then tran.Dispose()
                End Try
            End If
            ' This line is reached only when the body is Nothing.
            Return Request.CreateResponse(Net.HttpStatusCode.Accepted, "-")


        End Function

#End Region

#End Region

    End Class

End Namespace
