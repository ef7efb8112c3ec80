Imports System.Data.Entity
Imports System.Linq
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports AlraTec.PoS.CFDI
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models


Namespace Controllers

    Partial Public Class VentaEnLineaController
        Inherits ApiController


        ''' <summary>
        ''' A single context per controller instance, shared by every query and every SaveChanges
        ''' call below, so all tracked entities in a request are saved together on each save.
        ''' </summary>
        Private ReadOnly _dbEntities As New AlraTecPoSEntities



        ' GET: VentaEnLinea
        ''' <summary>
        ''' Obtener una venta por ticket
        ''' </summary>
        ''' <param name="ticket">Número de Ticket</param>
        ''' <param name="token">Token obtenido por el webservice login</param>
        ''' <returns>Request.CreateResponse(HttpStatusCode.OK, modelok)</returns>
        ''' <remarks>Sólo obtiene información de la sucursal asignada al equipo</remarks>
        <HttpGet()>
        <Route("ventaEnLinea/getVenta/{ticket}/{token}")>
        Function getVenta(<FromUri()> ticket As String,
                                       <FromUri()> token As String) As HttpResponseMessage

            ' The route text, with ticket and token, is passed to CreateError so the error body
            ' names the call that failed.
            Dim accionApi = "ventaEnLinea/getVenta/" + ticket + "/" + token
            Dim clientIPAdress = HttpContext.Current.Request.UserHostAddress
            ' The first validation passes True with the caller's IP. Later calls in this
            ' controller pass False and an empty string, and use the result only to read Usuario
            ' or IP.
            Dim valToken = GlobalFunctions.ValidateToken(token, True, clientIPAdress)

            ' A rejected token returns 401 before any database access happens.
            If Not valToken.Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, accionApi, "El token es inválido"))
            End If


            ' The lookup is left to VentaController.getVenta2 by ticket. Whatever it returns is
            ' sent with status 200.
            Dim modelok = New VentaController().getVenta2(ticket)

            Return Request.CreateResponse(HttpStatusCode.OK, modelok)

        End Function


        ''' <summary>
        ''' Cancelar Venta
        ''' </summary>
        ''' <param name="venta">Modelo de Venta a cancelar</param>
        ''' <param name="UUID">Clave de identificación exclusiva del dispositivo</param>
        ''' <param name="token">Token obtenido por el webservice login</param>
        ''' <returns>Request.CreateResponse(HttpStatusCode.OK, modelok)</returns>

        <HttpPost()>
        <Route("ventaEnLinea/cancelar/{UUID}/{token}")>
        Function cancelar(<FromBody()> venta As VentaSaveModel,
                          <FromUri()> UUID As String,
                          <FromUri()> token As String) As HttpResponseMessage


            Dim accionApi = "venta/cancelar/" + UUID + "/" + token
            Dim clientIPAdress = HttpContext.Current.Request.UserHostAddress
            Dim valToken = GlobalFunctions.ValidateToken(token, True, clientIPAdress)

            If Not valToken.Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, accionApi, "El token es inválido"))
            End If

            If Not ModelState.IsValid Then
                Return Request.CreateResponse(HttpStatusCode.MethodNotAllowed, GlobalFunctions.CreateError(HttpStatusCode.MethodNotAllowed, accionApi, "El modelo envíado al WebAPI es inválido"))
            End If


            ' IdVenta comes from the request body, not the route. Single throws if no row or more
            ' than one row matches, and that exception leaves the method without a built response.
            Dim newVenta = _dbEntities.Venta.Where(Function(v) v.IdVenta = venta.IdVenta).Select(Function(v) v).Single()


            ' The "CAN" status code marks the sale as cancelled.
            newVenta.IdStatus = "CAN"

            Dim newLog As Log
            ' Sync is reset in the same tracked entity as the status, so the next SaveChanges
            ' persists both changes.
            newVenta.Sync = False
            ' The cancellation is committed before the log is built, so it stays saved even if the
            ' later log save fails.
            _dbEntities.SaveChanges()




            '== Insertar el log de la acción realizada ==
            newLog = New Log()
            newLog.Equipo = UUID
            ' Each ValidateToken call here validates again only to read a field. IP and Usuario
            ' come from the token's data, not from the current request.
            newLog.IP = GlobalFunctions.ValidateToken(token, False, "").IP
            newLog.Fecha = GlobalFunctions.MexicoTime(Now)
            newLog.Usuario = GlobalFunctions.ValidateToken(token, False, "").Usuario
            newLog.TipoItem1 = "Venta"
            ' Item1 to Item3 hold the sale id, ticket and total, and each one is labelled by the
            ' matching TipoItem.
            newLog.Item1 = newVenta.IdVenta
            newLog.TipoItem2 = "Ticket"
            newLog.Item2 = newVenta.Ticket
            newLog.TipoItem3 = "VentaTotal"
            newLog.Item3 = newVenta.Total
            newLog.Detalle = "SE CANCELO UNA VENTA"

            _dbEntities.Log.Add(newLog)

            ' This second save writes only the log row.
            _dbEntities.SaveChanges()


            ' The sale is read again by its stored ticket, so the response shows the saved
            ' cancelled state.
            Dim modelok = New VentaController().getVenta2(newVenta.Ticket)

            Return Request.CreateResponse(HttpStatusCode.OK, modelok)

        End Function

        ''' <summary>
        ''' Surtir una venta en línea
        ''' </summary>
        ''' <param name="venta">Modelo de Venta con sus Partidas</param>
        ''' <param name="UUID">Clave de identificación exclusiva del dispositivo</param>
        ''' <param name="token">Token obtenido por el webservice login</param>
        ''' <returns>Request.CreateResponse(HttpStatusCode.OK, modelok)</returns>
        <HttpPost()>
        <Route("ventaEnLinea/surtir/{UUID}/{token}")>
        Function surtir(<FromBody()> venta As VentaSaveModel,
                          <FromUri()> UUID As String,
                          <FromUri()> token As String) As HttpResponseMessage


            Dim accionApi = "ventaEnLinea/surtir/" + UUID + "/" + token
            Dim clientIPAdress = HttpContext.Current.Request.UserHostAddress
            Dim valToken = GlobalFunctions.ValidateToken(token, True, clientIPAdress)

            If Not valToken.Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, accionApi, "El token es inválido"))
            End If

            If Not ModelState.IsValid Then
                Return Request.CreateResponse(HttpStatusCode.MethodNotAllowed, GlobalFunctions.CreateError(HttpStatusCode.MethodNotAllowed, accionApi, "El modelo envíado al WebAPI es inválido"))
            End If


            ' The same Single lookup by the body's IdVenta is used as in cancelar, with the same
            ' throw on zero or several matches.
            Dim newVenta = _dbEntities.Venta.Where(Function(v) v.IdVenta = venta.IdVenta).Select(Function(v) v).Single()

            ' The "ENV" status code marks the online sale as fulfilled.
            newVenta.IdStatus = "ENV"

            ' The cash opening and cash branch come from the request body and overwrite the stored
            ' values.
            newVenta.IdCajaApertura = venta.IdCajaApertura
            newVenta.IdSucursalCaja = venta.IdSucursalCaja
            ' The cashier is the user read from the token, not any value in the body.
            newVenta.Cajero = GlobalFunctions.ValidateToken(token, False, "").Usuario


            ' This save commits the status and cashier before saveSucursalMovimiento runs, and
            ' that method saves on the same context more than once.
            _dbEntities.SaveChanges()

            ' salida de almacen por la venta en linea
            saveSucursalMovimiento(venta, newVenta, token)

            ' The sale, its products and its payments all get Sync set to False. The save after
            ' the loops flushes all three kinds of row at once.
            newVenta.Sync = False
            ' Products and payments are filtered by the body's IdVenta, which equals
            ' newVenta.IdVenta because of the lookup above.
            Dim vpart = _dbEntities.VentaProducto.Where(Function(p) p.IdVenta = venta.IdVenta).Select(Function(p) p).ToList
            For Each part As VentaProducto In vpart
                part.Sync = False
            Next


            Dim vpago = _dbEntities.VentaPago.Where(Function(p) p.IdVenta = venta.IdVenta).Select(Function(p) p).ToList
            For Each pago As VentaPago In vpago
                pago.Sync = False
            Next

            _dbEntities.SaveChanges()

            '== Insertar el log de la acción realizada ==
            Dim newLog = New Log()
            newLog.Equipo = UUID
            newLog.IP = GlobalFunctions.ValidateToken(token, False, "").IP
            newLog.Fecha = GlobalFunctions.MexicoTime(Now)
            newLog.Usuario = GlobalFunctions.ValidateToken(token, False, "").Usuario
            newLog.TipoItem1 = "Venta"
            newLog.Item1 = newVenta.IdVenta
            newLog.TipoItem2 = "Ticket"
            newLog.Item2 = newVenta.Ticket
            newLog.TipoItem3 = "VentaTotal"
            newLog.Item3 = newVenta.Total
            newLog.Detalle = "SE SURTIÓ UNA VENTA EN LINEA"

            _dbEntities.Log.Add(newLog)

            _dbEntities.SaveChanges()
            ' Printing runs after every save. Any exception from it is caught and dropped, so the
            ' sale stays fulfilled and the response is still 200.
            Try
                Dim newPrint As New PrinterController
                newPrint.ticket(newVenta.IdVenta, token)
            Catch ex As Exception

            End Try



            ' The sale is rebuilt from its stored ticket so the client gets the state after
            ' fulfilment.
            Dim modelok = New VentaController().getVenta2(newVenta.Ticket)

            Return Request.CreateResponse(HttpStatusCode.OK, modelok)

        End Function

        ''' <summary>
        ''' Rebuilds the stock exits for one sale. It deletes the sale's existing SucursalMovimiento
        ''' rows, then adds one row per plain line or one row per kit component. Because of this,
        ''' calling surtir again on the same sale replaces the movements instead of duplicating
        ''' them.
        ''' </summary>
        Private Sub saveSucursalMovimiento(venta As VentaSaveModel, newVenta As Venta, token As String)

            ' primero borro todos los movimientos de la venta, si hubiera
            Dim sucMovs = _dbEntities.SucursalMovimiento.Where(Function(m) m.IdVenta = newVenta.IdVenta).Select(Function(m) m).ToList
            ' The deletions are saved at once, so they stay committed even if a later insert
            ' fails.
            _dbEntities.SucursalMovimiento.RemoveRange(sucMovs)
            _dbEntities.SaveChanges()

            ' The lines come from the request body's AllPartidas, not from the stored
            ' VentaProducto rows.
            For Each partida As ProductoVentaModel In venta.AllPartidas
                ' A line with zero or negative quantity creates no movement.
                If partida.Cantidad > 0 Then
                    If partida.Kit = True Then
                        ' The kit's components are the ProductoKit rows whose IdProductoCompra
                        ' equals the sold product. A kit with no such rows creates no movement.
                        Dim kit = _dbEntities.ProductoKit.Where(Function(a) a.IdProductoCompra = partida.IdProducto).OrderBy(Function(a) a.IdProductoCompra).Select(Function(a) a).ToList
                        For Each a In kit
                            Dim newSucMov = New SucursalMovimiento()

                            With newSucMov
                                ' Actualizo las variables del movimiento de almacen
                                .Fecha = GlobalFunctions.MexicoTime(Now).Date
                                .IdTipoProceso = "VEN"
                                .IdTipoMovimiento = "S"
                                .IdSucursal = newVenta.IdSucursal
                                .IdAlmacenOrigen = newVenta.IdAlmacenOrigen
                                .IdVenta = newVenta.IdVenta
                                ' The stock leaving is the component product. The kit that was
                                ' sold is kept in the IdProductoCompra and CodigoProductoCompra
                                ' fields.
                                .IdProducto = a.IdProductoIncluido
                                .CodigoProducto = a.CodigoProductoIncluido
                                .Kit = True
                                .IdProductoCompra = a.IdProductoCompra
                                .CodigoProductoCompra = a.CodigoProductoCompra
                                ' The quantity is the line quantity times the component quantity,
                                ' made negative for an exit. For example, 3 kits with a component
                                ' quantity of 2 give -6.
                                .Cantidad = -1 * partida.Cantidad * a.Cantidad
                                .FechaCreacion = GlobalFunctions.MexicoTime(Now)
                                .UsuarioCreacion = GlobalFunctions.ValidateToken(token, False, "").Usuario
                            End With
                            _dbEntities.SucursalMovimiento.Add(newSucMov)
                        Next
                    Else
                        Dim newSucMov = New SucursalMovimiento()

                        With newSucMov
                            ' Actualizo las variables del movimiento de almacen
                            .Fecha = GlobalFunctions.MexicoTime(Now).Date
                            .IdTipoProceso = "VEN"
                            .IdTipoMovimiento = "S"
                            .IdSucursal = newVenta.IdSucursal
                            .IdAlmacenOrigen = newVenta.IdAlmacenOrigen
                            .IdVenta = newVenta.IdVenta
                            .IdProducto = partida.IdProducto
                            .CodigoProducto = partida.CodigoProducto
                            ' A plain line is taken out by its own quantity. For example, a
                            ' quantity of 4 gives -4.
                            .Cantidad = -1 * partida.Cantidad
                            .FechaCreacion = GlobalFunctions.MexicoTime(Now)
                            .UsuarioCreacion = GlobalFunctions.ValidateToken(token, False, "").Usuario
                        End With
                        _dbEntities.SucursalMovimiento.Add(newSucMov)
                    End If
                End If
            Next
            ' All the new movement rows are inserted in this one save.
            _dbEntities.SaveChanges()
        End Sub


    End Class

End Namespace
