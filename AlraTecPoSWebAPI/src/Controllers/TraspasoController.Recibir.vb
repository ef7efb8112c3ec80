' Receives a stock transfer at its destination branch through a POST endpoint and returns the
' refreshed transfer. recibir checks the token and the model, picks one of four transfer kinds
' from the flags on TraspasoSaveModel, updates the received items and the branch movement, marks
' the transfer header as received and unsynced, and writes an audit Log row. getTraspaso then
' rereads the header with raw SQL to build the TraspasoModel response. For transfers tied to a
' pedido, saveTags updates tag rows in parameter-limited batches through flushTags, on its own
' context and transaction, which commits before the header change on _dbEntities is saved.
Imports AlraTec.PoS.ClassLibrary
Imports System.Web.Http
Imports System.Net.Http
Imports AlraTec.PoS.WebAPI.Models
Imports System.Web
Imports System.Net

Namespace Controllers
Partial Public Class TraspasoController
    Inherits System.Web.Http.ApiController

    ''' <summary>
    ''' The flags are checked in a fixed order, TraspasoPT first, so if more than one is true only
    ''' the first matching branch runs. Each branch follows the same sequence: single header lookup,
    ''' item updates, saveSucursalMovimiento, header update and SaveChanges, log insert and a second
    ''' SaveChanges, then getTraspaso.
    ''' </summary>
    <Route("traspaso/recibir/{UUID}/{token}")>
    <HttpPost()>
    Public Function recibir(<FromBody()> traspaso As TraspasoSaveModel, <FromUri> UUID As String, <FromUri> token As String) As HttpResponseMessage

        ' url only tags the error bodies, and it echoes the whole route, token included.
        Dim url As String = "traspaso/recibir/" & UUID & "/" & token
        Dim ip As String = HttpContext.Current.Request.UserHostAddress

        ' A token whose result is not Valido gets 401 before the model is even inspected.
        If Not ValidateToken(token, True, ip).Valido Then
            Return Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, url, "El token es inválido"))
        End If

        ' An invalid body is answered with 405 MethodNotAllowed, not 400.
        If Not ModelState.IsValid Then
            Return Request.CreateResponse(HttpStatusCode.MethodNotAllowed, CreateError(HttpStatusCode.MethodNotAllowed, url, "El modelo envíado al WebAPI es inválido"))
        End If

        ' ValidateToken is called again with False and an empty ip just to read the user; the same
        ' call repeats for the log fields below.
        Dim usuario As String = ValidateToken(token, False, "").Usuario

        If traspaso.TraspasoPT Then

            ' The header lookup runs before the item updates and the stock movement. If Single
            ' finds no row, or more than one, nothing has been recorded yet.
            Dim pedidoRec = _dbEntities.Pedido.Where(Function(m) m.IdPedido = traspaso.IdPedido).Select(Function(m) m).Single

            ' Pedido transfers update individual tag rows through saveTags; the other three kinds
            ' use saveProductos instead.
            saveTags(traspaso, usuario)
            saveSucursalMovimiento(traspaso, usuario)

            pedidoRec.IdStatus = "REC"
            pedidoRec.FechaRecepcion = MexicoTime(Now)
            pedidoRec.UsuarioRecepcion = usuario
            ' Sync is reset to False and FechaSync cleared, the same values saveTags writes into
            ' each tag row.
            pedidoRec.Sync = False
            pedidoRec.FechaSync = Nothing

            ' The header is saved before the log row is added, so two separate SaveChanges calls
            ' run; a failure saving the log leaves the header already marked REC.
            _dbEntities.SaveChanges()

            Dim registro As Log = New Log()
            registro.Equipo = UUID
            ' IP and Usuario come from the token result, not from the request address held in ip.
            registro.IP = ValidateToken(token, False, "").IP
            registro.Fecha = MexicoTime(Now)
            registro.Usuario = ValidateToken(token, False, "").Usuario
            registro.TipoItem1 = "Pedido"
            registro.Item1 = traspaso.IdPedido
            registro.TipoItem2 = "Sucursal"
            registro.Item2 = traspaso.SucursalTxt
            registro.TipoItem3 = "Fecha"
            registro.Item3 = traspaso.FechaTxt2
            registro.Detalle = "SE RECIBIO UN TRASPASO DE PRODUCTO TERMINADO"
            _dbEntities.Log.Add(registro)
            _dbEntities.SaveChanges()

            ' The response is reread from the database rather than echoed from the request; only
            ' Ok and Msg are set here.
            Dim trasp As TraspasoModel = getTraspaso(traspaso)
            trasp.Ok = True
            trasp.Msg = ""

            Return Request.CreateResponse(HttpStatusCode.OK, trasp)

        ElseIf traspaso.TraspasoPTSinPedido Then

            ' Same sequence as the pedido branch, but keyed by IdTraspasoPT, with items saved
            ' through saveProductos.
            Dim pt = _dbEntities.TraspasoPT.Where(Function(m) m.IdTraspasoPT = traspaso.IdTraspasoPT).Select(Function(m) m).Single

            saveProductos(traspaso, usuario)
            saveSucursalMovimiento(traspaso, usuario)

            pt.IdStatus = "REC"
            pt.FechaRecepcion = MexicoTime(Now)
            pt.UsuarioRecepcion = usuario
            pt.Sync = False
            pt.FechaSync = Nothing

            _dbEntities.SaveChanges()

            Dim registro As Log = New Log()
            registro.Equipo = UUID
            registro.IP = ValidateToken(token, False, "").IP
            registro.Fecha = MexicoTime(Now)
            registro.Usuario = ValidateToken(token, False, "").Usuario
            registro.TipoItem1 = "TraspasoPT"
            registro.Item1 = traspaso.IdTraspasoPT
            registro.TipoItem2 = "Sucursal"
            registro.Item2 = traspaso.SucursalTxt
            registro.TipoItem3 = "Fecha"
            registro.Item3 = traspaso.FechaTxt2
            registro.Detalle = "SE RECIBIO UN TRASPASO DE PT SIN PEDIDO"
            _dbEntities.Log.Add(registro)
            _dbEntities.SaveChanges()

            Dim trasp As TraspasoModel = getTraspaso(traspaso)
            trasp.Ok = True
            trasp.Msg = ""

            Return Request.CreateResponse(HttpStatusCode.OK, trasp)

        ElseIf traspaso.TraspasoCV Then

            ' Header row in TraspasoCV matched by IdTraspasoCV; otherwise identical to the branch
            ' above.
            Dim cv = _dbEntities.TraspasoCV.Where(Function(m) m.IdTraspasoCV = traspaso.IdTraspasoCV).Select(Function(m) m).Single

            saveProductos(traspaso, usuario)
            saveSucursalMovimiento(traspaso, usuario)

            cv.IdStatus = "REC"
            cv.FechaRecepcion = MexicoTime(Now)
            cv.UsuarioRecepcion = usuario
            cv.Sync = False
            cv.FechaSync = Nothing

            _dbEntities.SaveChanges()

            Dim registro As Log = New Log()
            registro.Equipo = UUID
            registro.IP = ValidateToken(token, False, "").IP
            registro.Fecha = MexicoTime(Now)
            registro.Usuario = ValidateToken(token, False, "").Usuario
            registro.TipoItem1 = "TraspasoCV"
            registro.Item1 = traspaso.IdTraspasoCV
            registro.TipoItem2 = "Sucursal"
            registro.Item2 = traspaso.SucursalTxt
            registro.TipoItem3 = "Fecha"
            registro.Item3 = traspaso.FechaTxt2
            registro.Detalle = "SE RECIBIO UN TRASPASO DE COMPRA VENTA"
            _dbEntities.Log.Add(registro)
            _dbEntities.SaveChanges()

            Dim trasp As TraspasoModel = getTraspaso(traspaso)
            trasp.Ok = True
            trasp.Msg = ""

            Return Request.CreateResponse(HttpStatusCode.OK, trasp)

        ElseIf traspaso.TraspasoSuc Then

            Dim suc = _dbEntities.TraspasoSucursal.Where(Function(m) m.IdTraspasoSucursal = traspaso.IdTraspasoSucursal).Select(Function(m) m).Single

            saveProductos(traspaso, usuario)
            saveSucursalMovimiento(traspaso, usuario)

            suc.IdStatus = "REC"
            suc.FechaRecepcion = MexicoTime(Now)
            suc.UsuarioRecepcion = usuario
            suc.Sync = False
            suc.FechaSync = Nothing

            _dbEntities.SaveChanges()

            Dim registro As Log = New Log()
            registro.Equipo = UUID
            registro.IP = ValidateToken(token, False, "").IP
            registro.Fecha = MexicoTime(Now)
            registro.Usuario = ValidateToken(token, False, "").Usuario
            registro.TipoItem1 = "TraspasoSuc"
            registro.Item1 = traspaso.IdTraspasoSucursal
            ' Unlike the other branches, the log records origin and destination branch text
            ' instead of one branch and a date.
            registro.TipoItem2 = "Sucursal Origen"
            registro.Item2 = traspaso.SucursalOrigenTxt
            registro.TipoItem3 = "Sucursal Destino"
            registro.Item3 = traspaso.SucursalDestinoTxt
            registro.Detalle = "SE ACEPTO UN TRASPASO ENTRE SUCURSALES, POR LA SUCURSAL DESTINO"
            _dbEntities.Log.Add(registro)
            _dbEntities.SaveChanges()

            Dim trasp As TraspasoModel = getTraspaso(traspaso)
            trasp.Ok = True
            trasp.Msg = ""

            Return Request.CreateResponse(HttpStatusCode.OK, trasp)

        End If

        ' Reached only when none of the four flags is set; no data has been changed at that point.
        Throw New Exception("Existe un error en el traspaso")

    End Function

    Private Function getTraspaso(traspaso As TraspasoSaveModel) As TraspasoModel

        Dim sql As String = ""
        Dim parametros As New List(Of Object)

        ' The pedido query summarizes tag rows of process TRA grouped per transfer day, branch and
        ' stock transfer document; RecepcionEnSucursal is true if any tag in the group has it set
        ' (MAX over 0/1, nulls counted as 0). Example: tags holding null, 0 and 1 on one day yield
        ' 1.
        If traspaso.TraspasoPT Then
            'TRASPASO DE PEDIDO
            sql = "SELECT CONVERT(date, t.FechaTraspaso) as Fecha, 
									p.IdSucursal, suc.IdAlmacen + ' - ' + suc.Nombre as SucursalTxt, 
									t.IdPedido, p.folio as PedidoTxt,
									t.SAPStockTransferDocNum, CAST(MAX(CAST(ISNULL(t.RecepcionEnSucursal, 0) as INT)) as BIT) as RecepcionEnSucursal
								FROM tag t
									JOIN pedido p ON t.IdPedido = p.IdPedido
									JOIN Sucursal suc ON p.IdSucursal = suc.IdSucursal
								WHERE t.IdPedido = @p0 
									AND t.IdTipoProceso = 'TRA'
								GROUP BY CONVERT(date, t.FechaTraspaso), p.IdSucursal, suc.IdAlmacen, suc.Nombre, suc.Orden, 
									t.IdPedido, p.folio, t.SAPStockTransferDocNum
								ORDER BY CONVERT(date, t.FechaTraspaso) DESC"
            parametros.Add(traspaso.IdPedido)

        ElseIf traspaso.TraspasoPTSinPedido Then

            sql = "SELECT CONVERT(date, t.FechaTraspaso) as Fecha, 
									t.IdSucursal, suc.IdAlmacen + ' - ' + suc.Nombre as SucursalTxt, 
									t.IdTraspasoPT, 
									t.SAPStockTransferDocNum
								FROM traspasoPT t
									JOIN Sucursal suc ON t.IdSucursal = suc.IdSucursal
								WHERE t.IdTraspasoPT = @p0
								ORDER BY CONVERT(date, t.FechaTraspaso) DESC"
            parametros.Add(traspaso.IdTraspasoPT)

        ElseIf traspaso.TraspasoCV Then

            sql = "SELECT CONVERT(date, t.FechaTraspaso) as Fecha, 
									t.IdSucursal, suc.IdAlmacen + ' - ' + suc.Nombre as SucursalTxt, 
									t.IdTraspasoCV, 
									t.SAPStockTransferDocNum
								FROM traspasoCV t
									JOIN Sucursal suc ON t.IdSucursal = suc.IdSucursal
								WHERE t.IdTraspasoCV = @p0
								ORDER BY CONVERT(date, t.FechaTraspaso) DESC"
            parametros.Add(traspaso.IdTraspasoCV)

        ElseIf traspaso.TraspasoSuc Then

            sql = "SELECT CONVERT(date, t.FechaTraspaso) as Fecha, 
									t.IdSucursalOrigen, suc1.IdAlmacen + ' - ' + suc1.Nombre as SucursalOrigenTxt, 
									t.IdSucursalDestino, suc2.IdAlmacen + ' - ' + suc2.Nombre as SucursalDestinoTxt, 
									t.IdConcesion, conc.Nombre as ConcesionTxt, 
									t.IdTraspasoSucursal, t.Folio
								FROM traspasoSucursal t
									JOIN Sucursal suc1 ON t.IdSucursalOrigen = suc1.IdSucursal
									JOIN Sucursal suc2 ON t.IdSucursalDestino = suc2.IdSucursal
									JOIN Concesion conc ON t.IdConcesion = conc.IdConcesion
								WHERE t.IdTraspasoSucursal = @p0
								ORDER BY CONVERT(date, t.FechaTraspaso) DESC"
            ' A null IdTraspasoSucursal is bound as an empty string rather than as null.
            parametros.Add(If(traspaso.IdTraspasoSucursal, ""))
        End If

        ' Only the first row is used; for the pedido query the descending date order makes that
        ' the latest transfer day.
        Dim traspasos As TraspasoModel = _dbEntities.Database.SqlQuery(Of TraspasoModel)(sql, parametros.ToArray).FirstOrDefault

        ' FechaTxt and FechaTxt2 are derived here from Fecha rather than read from the database.
        traspasos.FechaTxt = DateToWebApp(traspasos.Fecha)
        traspasos.FechaTxt2 = FechaMayusculasMinusculas(traspasos.Fecha)

        Return traspasos

    End Function

    ''' <summary>
    ''' Products without tags are updated by IdPedido and product code, which touches every TRA tag
    ''' row of that code; products with tags are updated one IdTag at a time. A full quantity sets
    ''' recepcionEnSucursal = 1 and stores the received amount; any other amount, partial or not,
    ''' stores 0 with flag 0.
    ''' </summary>
    Private Sub saveTags(traspaso As TraspasoSaveModel, usuario As String)
        'GUARDA EL TAG DIRECTAMENTE, ASI EN DROIPS YA NO ME GENERA LA COLA DEL TAG, SINO DIRECTAMENTE GUARDA DEL TAG POR LA DE DEL WEB
        Using _dbEntitiesTemp As AlraTecPoSEntities = New AlraTecPoSEntities()
        ' A separate context and transaction, so these updates commit independently of _dbEntities
        ' in recibir.
        Using tx = _dbEntitiesTemp.Database.BeginTransaction()
        ' Updates go out in batches that stay within the server's limit of 2098 parameters (2100
        ' less the two sp_executesql takes), all in one transaction. @p0 is always the user and
        ' @p1 the IdPedido. Every other placeholder is the index of a value just added to
        ' parametros.
        Dim sql As New Text.StringBuilder
        Dim parametros As New List(Of Object)
        ' Slots 0 and 1 are fixed; flushTags keeps them when it trims the list.
        parametros.Add(If(usuario, ""))
        parametros.Add(traspaso.IdPedido)

        For Each p In traspaso.AllProductos
            ' Each statement adds at most two values, so flushing above 2096 keeps the count at or
            ' below 2098. Example: at 2096 nothing is flushed and two more values make 2098; at
            ' 2097 the batch runs and the list drops back to 2.
            If parametros.Count > 2096 Then flushTags(_dbEntitiesTemp, sql, parametros)

            If p.AllTags.Count = 0 Then
                If p.CantidadRecibida = p.CantidadTraspaso Then
                    parametros.Add(p.CantidadRecibida)
                    parametros.Add(If(p.CodigoProducto, ""))
                    ' After the two Adds the list has Count n, so the quantity sits at index n-2
                    ' and the code at n-1; from the two fixed values that gives @p2 and @p3.
                    ' fechaRecepcion is a formatted literal, so it takes no slot and is computed
                    ' per statement.
                    sql.AppendLine("UPDATE tag " &
                                   " SET recepcionEnSucursal = 1, " &
                                   " cantidadRecibidaEnSucursal = @p" & (parametros.Count - 2) & ", " &
                                   " fechaRecepcion = '" & MexicoTime(Now).ToString("yyyy-MM-dd HH:mm:ss") & "', " &
                                   " usuarioRecepcion = @p0, " &
                                   " sync = 0, " &
                                   " fechaSync = null " &
                                   " WHERE IdPedido = @p1 AND idTipoProceso = 'TRA' " &
                                   " AND codigoProducto = @p" & (parametros.Count - 1) & ";")
                Else
                    ' Only the code is added here, so its placeholder is Count - 1 and the
                    ' received quantity is a literal 0.
                    parametros.Add(If(p.CodigoProducto, ""))
                    sql.AppendLine("UPDATE tag " &
                                   " SET recepcionEnSucursal = 0, " &
                                   " cantidadRecibidaEnSucursal = 0, " &
                                   " fechaRecepcion = '" & MexicoTime(Now).ToString("yyyy-MM-dd HH:mm:ss") & "', " &
                                   " usuarioRecepcion = @p0, " &
                                   " sync = 0, " &
                                   " fechaSync = null " &
                                   " WHERE IdPedido = @p1 AND idTipoProceso = 'TRA' " &
                                   " AND codigoProducto = @p" & (parametros.Count - 1) & ";")

                End If
            Else
                For Each t In p.AllTags
                    If parametros.Count > 2096 Then flushTags(_dbEntitiesTemp, sql, parametros)

                    ' Each tag's received amount is compared with its own Cantidad, not with the
                    ' product total.
                    If t.CantidadRecibida = t.Cantidad Then
                        parametros.Add(t.CantidadRecibida)
                        parametros.Add(t.IdTag)
                        sql.AppendLine("UPDATE tag " &
                                   " SET recepcionEnSucursal = 1, " &
                                   " cantidadRecibidaEnSucursal = @p" & (parametros.Count - 2) & ", " &
                                   " fechaRecepcion = '" & MexicoTime(Now).ToString("yyyy-MM-dd HH:mm:ss") & "', " &
                                   " usuarioRecepcion = @p0, " &
                                   " sync = 0, " &
                                   " fechaSync = null " &
                                   " WHERE IdTag = @p" & (parametros.Count - 1) & ";")
                    Else
                        parametros.Add(t.IdTag)
                        sql.AppendLine("UPDATE tag " &
                                   " SET recepcionEnSucursal = 0, " &
                                   " cantidadRecibidaEnSucursal = 0, " &
                                   " fechaRecepcion = '" & MexicoTime(Now).ToString("yyyy-MM-dd HH:mm:ss") & "', " &
                                   " usuarioRecepcion = @p0, " &
                                   " sync = 0, " &
                                   " fechaSync = null " &
                                   " WHERE IdTag = @p" & (parametros.Count - 1) & ";")
                    End If

                Next 'tag
            End If
        Next 'producto

        ' Runs whatever is left after the last flush, then commits every batch together; leaving
        ' the Using blocks without Commit rolls all of them back.
        _dbEntitiesTemp.Database.ExecuteSqlCommand(sql.ToString, parametros.ToArray)
        tx.Commit()
        End Using
        End Using

    End Sub

    ''' <summary>
    ''' Sends the statements gathered so far on db, inside the transaction opened in saveTags, then
    ''' empties the builder.
    ''' </summary>
    Private Sub flushTags(db As AlraTecPoSEntities, sql As Text.StringBuilder, parametros As List(Of Object))
        db.Database.ExecuteSqlCommand(sql.ToString, parametros.ToArray)
        sql.Clear()
        ' Drops every value after the user and IdPedido, so the next statement numbers its values
        ' from @p2 again.
        parametros.RemoveRange(2, parametros.Count - 2)
    End Sub

End Class
End Namespace
