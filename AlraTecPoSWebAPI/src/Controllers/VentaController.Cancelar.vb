Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports System.Web.Http
Imports System.Net.Http
Imports System.Net

Namespace Controllers
 Partial Public Class VentaController
  Inherits System.Web.Http.ApiController

  ''' <summary>
  ''' Records loyalty points per sale line for the web user named in the request, then rebuilds that
  ''' user's running balance. It returns one PuntoModel per line written, or an empty list when
  ''' IdUsuarioWeb matches no web user, in which case nothing is stored. guardar calls it after
  ''' saveVenta, since the folio, ticket, sale type and creator come from the saved sale.
  ''' </summary>
  Private Function savePuntos(venta As VentaSaveModel, newVenta As Venta) As List(Of PuntoModel)
   Dim puntos As New List(Of PuntoModel)

   ' SingleOrDefault gives Nothing for no match and throws if more than one web user shares the
   ' id.
   Dim usuarioWeb As UsuarioWeb = _dbEntities.UsuarioWeb.Where(Function(v) v.IdUsuario = venta.IdUsuarioWeb).SingleOrDefault
   If usuarioWeb IsNot Nothing Then
    For Each partida As ProductoVentaModel In venta.AllPartidas
     ' Lines with both point fields null or zero are skipped, so a sale with no point-bearing
     ' lines writes no rows but still refreshes the balance below.
     If (partida.PuntosAcumulables.HasValue AndAlso partida.PuntosAcumulables > 0) OrElse (partida.PuntosCanjeados.HasValue AndAlso partida.PuntosCanjeados > 0) Then
      Dim newVentaPuntos As New VentaPuntos
      With newVentaPuntos
       .Folio = newVenta.Ticket & "-" & partida.NumeroPartida.ToString.PadLeft(3, "0"c)
       .Fecha = MexicoTime(Now)
       .Ticket = newVenta.Ticket
       .IdSucursal = venta.Usuario.IdSucursal
       .IdProducto = partida.IdProducto
       .CodigoProducto = partida.CodigoProducto
       .Cantidad = partida.Cantidad
       .PrecioPublico = partida.PrecioPublico
       .Subtotal = partida.Subtotal
       .IdUsuarioWeb = venta.IdUsuarioWeb
       .FolioUsuarioWeb = venta.FolioUsuarioWeb
       .PuntosAcumulados = partida.PuntosAcumulables
       .PuntosCanjeados = partida.PuntosCanjeados
       .AbonoDirecto = False
       ' When a line both earns and redeems points, the earning text wins because it is tested
       ' first.
       If partida.PuntosAcumulables > 0 Then
        .Observaciones = "Compra en Sucursal"
       ElseIf partida.PuntosCanjeados > 0 Then
        .Observaciones = "Canje en Sucursal"
       End If
       .IdTipoVenta = newVenta.IdTipoVenta
       .FechaCreacion = MexicoTime(Now)
       .UsuarioCreacion = newVenta.UsuarioCreacion
       .FechaEdicion = MexicoTime(Now)
      End With
      _dbEntities.VentaPuntos.Add(newVentaPuntos)
      ' Saving per line stores each row before the next is built, so a failure midway leaves the
      ' earlier rows written.
      _dbEntities.SaveChanges()
      puntos.Add(New PuntoModel With {.Folio = newVentaPuntos.Folio, .PuntosAcumulados = newVentaPuntos.PuntosAcumulados, .PuntosCanjeados = newVentaPuntos.PuntosCanjeados})
     End If
    Next
    ' The balance is rebuilt from every points row carrying this user's Folio, not adjusted by the
    ' new rows; the rows just written count only when the request's FolioUsuarioWeb equals that
    ' Folio.
    Dim puntosAcumulados As Int32? = _dbEntities.VentaPuntos.Where(Function(s) s.FolioUsuarioWeb = usuarioWeb.Folio).Select(Function(s) s.PuntosAcumulados).DefaultIfEmpty.Sum()
    Dim puntosCanjeados As Int32? = _dbEntities.VentaPuntos.Where(Function(s) s.FolioUsuarioWeb = usuarioWeb.Folio).Select(Function(s) s.PuntosCanjeados).DefaultIfEmpty.Sum()
    ' Null sums become 0; for example, 150 earned and 40 redeemed across all rows give
    ' PuntosTotales 110.
    usuarioWeb.PuntosTotales = If(puntosAcumulados, 0) - If(puntosCanjeados, 0)
    usuarioWeb.FechaEdicion = MexicoTime(Now)
    _dbEntities.SaveChanges()
   End If

   Return puntos
  End Function

  ''' <summary>
  ''' Builds the full sale view by IdVenta: header fields from one projected query, then its lines
  ''' ordered by line number and its payments ordered by payment id. Ok tells callers whether the
  ''' sale exists; cancelar and guardar both return this as their response body.
  ''' </summary>
  Friend Function getVenta2(ByVal idVenta As Integer) As VentaModel

   Dim ventaResponse As VentaModel

   ' Nullable cash-register ids are turned into 0 by If(x, 0) so the model gets a plain number.
   ventaResponse = _dbEntities.Venta.Where(Function(v) v.IdVenta = idVenta) _
     .Select(Function(v) New VentaModel With
      {
       .IdVenta = v.IdVenta,
       .Fecha = v.Fecha,
       .Ticket = v.Ticket,
       .IdSucursal = v.IdSucursal,
       .SucursalTxt = v.Sucursal.Nombre, .IdTipoVenta = v.IdTipoVenta, .IdCajaApertura = If(v.IdCajaApertura, 0), .IdCajaCorte = v.IdCajaCorte,
       .IdSucursalCaja = If(v.IdSucursalCaja, 0), .Cajero = v.Cajero, .IdStatus = v.IdStatus, .Partidas = v.Partidas, .Cantidad = v.Cantidad,
       .DescuentoMonto = v.DescuentoMonto, .IEPSPorcentaje = v.IEPSPorcentaje, .IEPSMonto = v.IEPSMonto, .IVAPorcentaje = v.IVAPorcentaje,
       .IVAMonto = v.IVAMonto, .SubtotalAntesDeImpuestos = v.SubtotalAntesDeImpuestos, .Total = v.Total, .Facturado = v.Facturado,
       .IdStatusFactura = v.IdStatusFactura, .Cobrado = v.Cobrado, .Uber = v.Uber, .Rappi = v.Rappi, .Didi = v.Didi, .Vale = v.Vale,
       .PedidoPlataforma = v.PedidoPlataforma, .IdAlmacenTraspaso = v.IdAlmacenTraspaso, .PuntosAcumulados = v.PuntosAcumulados,
       .PuntosCanjeados = v.PuntosCanjeados, .IdUsuarioWeb = v.IdUsuarioWeb, .FolioUsuarioWeb = v.FolioUsuarioWeb
      }
             ).SingleOrDefault

   ' A missing sale still yields a model, with Ok False and a message, so this overload never
   ' returns Nothing.
   If ventaResponse Is Nothing Then
    ventaResponse = New VentaModel
    ventaResponse.Ok = False
    ventaResponse.Msg = "No existe venta con este IdVenta"
   Else
    ventaResponse.Ok = True
    ' Lines and payments, as the sale's readers (ticket lookups, invoicing) take them.
    ventaResponse.AllPartidas = (From p In _dbEntities.VentaProducto Where p.IdVenta = idVenta Order By p.NumeroPartida
                                 Select New ProductoVentaModel With {
                                     .IdVentaProducto = p.IdVentaProducto, .IdVenta = p.IdVenta, .NumeroPartida = p.NumeroPartida,
                                     .IdProducto = p.IdProducto, .ProductoTxt = p.Producto.Nombre, .CodigoProducto = p.CodigoProducto,
                                     .Kit = If(p.Kit, False), .IdClaveProdServicio = p.IdClaveProdServicio, .IdClaveUnidad = p.IdClaveUnidad,
                                     .Cantidad = p.Cantidad, .IdListaPrecio = p.IdListaPrecio, .PrecioLista = p.PrecioLista, .PrecioPublico = p.PrecioPublico,
                                     .IdPromocion = p.IdPromocion, .DescuentoPorcentaje = p.DescuentoPorcentaje,
                                     .DescuentoMontoUnitario = p.DescuentoMontoUnitario, .DescuentoMontoTotal = p.DescuentoMontoTotal,
                                     .IEPSPorcentaje = p.IEPSPorcentaje, .IEPSMonto = p.IEPSMonto, .IVAPorcentaje = p.IVAPorcentaje, .IVAMonto = p.IVAMonto,
                                     .SubtotalAntesDeImpuestos = p.SubtotalAntesDeImpuestos, .Subtotal = p.Subtotal, .IdAlmacenTraspaso = p.IdAlmacenTraspaso
                                 }).ToList
    ' Payments come back ordered by their ids, with the payment type name joined in.
    ventaResponse.AllPagos = (From p In _dbEntities.VentaPago Where p.IdVenta = idVenta Order By p.IdVentaPago
                              Select New PagoVentaModel With {
                                  .IdVentaPago = p.IdVentaPago, .IdVenta = p.IdVenta, .IdTipoPago = p.IdTipoPago, .TipoPagoTxt = p.TipoPago.Nombre,
                                  .Monto = p.Monto, .Terminacion = p.Terminacion, .Aprobacion = p.Aprobacion,
                                  .EfectivoRecibido = p.EfectivoRecibido, .Cambio = p.Cambio
                              }).ToList
   End If

   Return ventaResponse

  End Function

  ''' <summary>
  ''' The sale with this ticket, as getVenta2 by IdVenta gives it; Nothing when no sale has it.
  ''' </summary>
  Friend Function getVenta2(ByVal ticket As String) As VentaModel
   ' FirstOrDefault yields 0 when no sale has the ticket, which the next line treats as not found;
   ' if several sales share a ticket, whichever one the database returns first is used.
   Dim id As Integer = (From v In _dbEntities.Venta Where v.Ticket = ticket Select v.IdVenta).FirstOrDefault
   Return If(id = 0, Nothing, getVenta2(id))
  End Function

  ''' <summary>
  ''' Cancels the sale whose IdVenta is in the body. It marks the sale CAN, zeroes its points on
  ''' header and lines, hands points and stock reversal to the helpers, and writes an audit log.
  ''' Calling it for a sale already cancelled changes nothing and returns the current sale.
  ''' </summary>
  <HttpPost, Route("venta/cancelar/{UUID}/{token}")>
  Public Function cancelar(<FromBody()> venta As VentaSaveModel, <FromUri()> UUID As String, <FromUri()> token As String) As HttpResponseMessage

   Dim ruta As String = "venta/cancelar/" & UUID & "/" & token

   Dim host As String = System.Web.HttpContext.Current.Request.UserHostAddress
   ' The token is checked against the caller's address; the later calls with False and an empty
   ' host only read the token's IP and user.
   If ValidateToken(token, True, host).Valido = False Then
    Return Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, ruta, "El token es inválido"))
   End If

   If Not ModelState.IsValid Then
    Return Request.CreateResponse(HttpStatusCode.MethodNotAllowed, CreateError(HttpStatusCode.MethodNotAllowed, ruta, "El modelo envíado al WebAPI es inválido"))
   End If

   ' cancelar la venta
   Dim updateManualVenta As Venta
   ' Single throws when no sale has this IdVenta, so an unknown id fails with an exception rather
   ' than an error response.
   updateManualVenta = _dbEntities.Venta.Where(Function(v) v.IdVenta = venta.IdVenta).Single
   ' Returning early here keeps a repeated cancel from adding a second set of reversing stock
   ' movements and log entries.
   If updateManualVenta.IdStatus = "CAN" Then
    Return Request.CreateResponse(HttpStatusCode.OK, getVenta2(updateManualVenta.IdVenta))
   End If
   updateManualVenta.IdStatus = "CAN"
   updateManualVenta.FechaEdicion = MexicoTime(Now)
   updateManualVenta.Sync = False
   updateManualVenta.PuntosAcumulados = 0
   updateManualVenta.PuntosCanjeados = 0
   ' The header is saved before the lines are touched, so an exception in a later step leaves the
   ' sale cancelled while its lines and movements are unchanged.
   _dbEntities.SaveChanges()

   'cancelar los puntos de todas las partidas de la venta
   Dim ventaProductos As List(Of VentaProducto)
   ventaProductos = _dbEntities.VentaProducto.Where(Function(vp) vp.IdVenta = venta.IdVenta).ToList
   For Each v As VentaProducto In ventaProductos
    v.PuntosAcumulados = 0
    v.PuntosCanjeados = 0
    v.Sync = False
   Next
   _dbEntities.SaveChanges()

   ' Both helpers run after the zeroed header and lines are saved; the stock helper needs the
   ' token to stamp the creating user.
   cancelarVentaPuntos(updateManualVenta)
   cancelarSucursalMovimientos(updateManualVenta, token)

   Dim newLog As New Log
   With newLog
    .Equipo = UUID
    .IP = ValidateToken(token, False, "").IP
    .Fecha = MexicoTime(Now)
    .Usuario = ValidateToken(token, False, "").Usuario
    .TipoItem1 = "Venta"
    .Item1 = updateManualVenta.IdVenta
    .TipoItem2 = "Ticket"
    .Item2 = updateManualVenta.Ticket
    .TipoItem3 = "VentaTotal"
    .Item3 = updateManualVenta.Total
    .Detalle = "SE CANCELO UNA VENTA"
   End With

   _dbEntities.Log.Add(newLog)
   _dbEntities.SaveChanges()

   ' getVenta2 reads the sale again after all saves, so the response shows the CAN status.
   Return Request.CreateResponse(HttpStatusCode.OK, getVenta2(updateManualVenta.IdVenta))

  End Function

  ''' <summary>
  ''' Reverses the stock exits of a sale. For each type S movement tied to the sale, in id order, it
  ''' adds a type C movement for the same product into the sale's origin warehouse, dated today.
  ''' With no S movements, nothing is added.
  ''' </summary>
  Private Sub cancelarSucursalMovimientos(newVenta As Venta, token As String)
   For Each s As SucursalMovimiento In _dbEntities.SucursalMovimiento.
             Where(Function(m) m.IdVenta = newVenta.IdVenta And m.IdTipoMovimiento = "S").
             OrderBy(Function(m) m.IdSucursalMovimiento).ToList
    Dim insSucursalMovimiento As New SucursalMovimiento
    With insSucursalMovimiento
     .Fecha = MexicoTime(Now).Date
     .IdTipoProceso = "VEN"
     .IdTipoMovimiento = "C"
     .IdSucursal = newVenta.IdSucursal
     .IdAlmacenDestino = newVenta.IdAlmacenOrigen
     .IdVenta = newVenta.IdVenta
     .IdProducto = s.IdProducto
     .CodigoProducto = s.CodigoProducto
     ' Math.Abs makes the reversal positive whichever sign the exit was stored with; for example,
     ' an exit of -3 becomes 3.
     .Cantidad = Math.Abs(s.Cantidad)
     .FechaCreacion = MexicoTime(Now)
     .UsuarioCreacion = ValidateToken(token, False, "").Usuario
    End With
    _dbEntities.SucursalMovimiento.Add(insSucursalMovimiento)
   Next
   ' One save after the loop writes all new movements together.
   _dbEntities.SaveChanges()
  End Sub

 End Class

End Namespace
