Imports System.Net.Http
Imports System.Web.Http
Namespace Controllers
Partial Public Class TraspasoController
    Inherits System.Web.Http.ApiController

    ''' <summary>
    ''' Saves a transfer according to the first flag that is set, checked in the order TraspasoPT,
    ''' TraspasoPTSinPedido, TraspasoCV, TraspasoSuc. The first three mark an existing header
    ''' "EN_REC". The last creates a new branch-to-branch transfer with status "ENV". Every branch
    ''' writes a Log row and returns the header read back by getTraspaso.
    ''' </summary>
    <Route("traspaso/guardar/{UUID}/{token}")> _
    <HttpPost>
    Public Function guardar(<FromBody()> traspaso As Models.TraspasoSaveModel, <FromUri()> UUID As String, <FromUri> token As String) As Net.Http.HttpResponseMessage

        ' Used only as the path in error payloads.
        Dim ruta As String = String.Concat("traspaso/guardar/", UUID, "/", token)

        Dim ip = System.Web.HttpContext.Current.Request.UserHostAddress
        ' This call checks the token against the caller's IP. The later calls with False and ""
        ' only read Usuario and IP back from the token, so the log's IP is the one the token
        ' holds.
        If Not GlobalFunctions.ValidateToken(token, True, ip).Valido Then
            Return Request.CreateResponse(Net.HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(Net.HttpStatusCode.Unauthorized, ruta, "El token es inválido"))
        End If

        ' An invalid model returns 405, not 400.
        If Not ModelState.IsValid Then
            Return Request.CreateResponse(Net.HttpStatusCode.MethodNotAllowed, GlobalFunctions.CreateError(Net.HttpStatusCode.MethodNotAllowed, ruta, "El modelo envíado al WebAPI es inválido"))
        End If

        Dim usuario As String = GlobalFunctions.ValidateToken(token, False, "").Usuario
        ' getTraspaso tests the flags in this same order, so the header it returns matches the
        ' branch taken here.
        If traspaso.TraspasoPT Then
            ' saveTags commits its own transaction in a separate context before the header lookup
            ' below. If Single then throws, the tag updates stay saved.
            saveTags(traspaso, usuario)
            Dim pedido As ClassLibrary.Pedido
            ' Single throws if no order, or more than one, matches IdPedido.
            pedido = (From m In _dbEntities.Pedido Where m.IdPedido = traspaso.IdPedido Select m).Single()
            pedido.IdStatus = "EN_REC"
            pedido.FechaEdicion = GlobalFunctions.MexicoTime(Now)
            pedido.UsuarioEdicion = usuario
            ' The status is saved before the log, so a failure while logging still leaves the
            ' order "EN_REC".
            _dbEntities.SaveChanges()

            Dim la = New ClassLibrary.Log()
            la.Equipo = UUID
            la.IP = GlobalFunctions.ValidateToken(token, False, "").IP
            la.Fecha = GlobalFunctions.MexicoTime(Now)
            la.Usuario = GlobalFunctions.ValidateToken(token, False, "").Usuario

            la.TipoItem1 = "Pedido"
            la.Item1 = traspaso.IdPedido
            la.TipoItem2 = "Sucursal"
            la.Item2 = traspaso.SucursalTxt
            la.TipoItem3 = "Fecha"
            ' The branch and date text come from the request body, not from getTraspaso, which
            ' runs only afterwards.
            la.Item3 = traspaso.FechaTxt2

            la.Detalle = "SE REGISTRO LA RECEPCION DE PRODUCTOS DE UN TRASPASO"

            _dbEntities.Log.Add(la)
            _dbEntities.SaveChanges()

            ' getTraspaso throws if its query finds no row, so the transfer must already exist.
            Dim result = getTraspaso(traspaso)
            result.Ok = True
            result.Msg = ""
            Return Request.CreateResponse(Net.HttpStatusCode.OK, result)
        ElseIf traspaso.TraspasoPTSinPedido Then
            ' Orders without a pedido update product lines through saveProductos, not tags.
            saveProductos(traspaso, usuario)
            Dim pt As ClassLibrary.TraspasoPT
            ' Single throws if no TraspasoPT, or more than one, matches the id.
            pt = (From m In _dbEntities.TraspasoPT Where m.IdTraspasoPT = traspaso.IdTraspasoPT Select m).Single()
            pt.IdStatus = "EN_REC"
            pt.FechaEdicion = GlobalFunctions.MexicoTime(Now)
            pt.UsuarioEdicion = usuario
            _dbEntities.SaveChanges()

            Dim la = New ClassLibrary.Log()
            la.Equipo = UUID
            la.IP = GlobalFunctions.ValidateToken(token, False, "").IP
            la.Fecha = GlobalFunctions.MexicoTime(Now)
            la.Usuario = GlobalFunctions.ValidateToken(token, False, "").Usuario

            la.TipoItem1 = "TraspasoPT"
            la.Item1 = traspaso.IdTraspasoPT
            la.TipoItem2 = "Sucursal"
            la.Item2 = traspaso.SucursalTxt
            la.TipoItem3 = "Fecha"
            la.Item3 = traspaso.FechaTxt2

            la.Detalle = "SE REGISTRO LA RECEPCION DE PRODUCTOS DE UN TRASPASO"

            _dbEntities.Log.Add(la)
            _dbEntities.SaveChanges()

            Dim result = getTraspaso(traspaso)
            result.Ok = True
            result.Msg = ""
            Return Request.CreateResponse(Net.HttpStatusCode.OK, result)
        ElseIf traspaso.TraspasoCV Then
            saveProductos(traspaso, usuario)

            Dim cv As ClassLibrary.TraspasoCV
            ' Single throws if no TraspasoCV, or more than one, matches the id.
            cv = (From m In _dbEntities.TraspasoCV Where m.IdTraspasoCV = traspaso.IdTraspasoCV Select m).Single()
            cv.IdStatus = "EN_REC"
            cv.FechaEdicion = GlobalFunctions.MexicoTime(Now)
            cv.UsuarioEdicion = usuario
            _dbEntities.SaveChanges()

            Dim la = New ClassLibrary.Log()
            la.Equipo = UUID
            la.IP = GlobalFunctions.ValidateToken(token, False, "").IP
            la.Fecha = GlobalFunctions.MexicoTime(Now)
            la.Usuario = GlobalFunctions.ValidateToken(token, False, "").Usuario

            la.TipoItem1 = "TraspasoCV"
            la.Item1 = traspaso.IdTraspasoCV
            la.TipoItem2 = "Sucursal"
            la.Item2 = traspaso.SucursalTxt
            la.TipoItem3 = "Fecha"
            la.Item3 = traspaso.FechaTxt2

            la.Detalle = "SE REGISTRO LA RECEPCION DE PRODUCTOS DE UN TRASPASO"

            _dbEntities.Log.Add(la)
            _dbEntities.SaveChanges()

            Dim result = getTraspaso(traspaso)
            result.Ok = True
            result.Msg = ""
            Return Request.CreateResponse(Net.HttpStatusCode.OK, result)
        ElseIf traspaso.TraspasoSuc Then

            Dim traspasoSucursal As New ClassLibrary.TraspasoSucursal
            With traspasoSucursal
                Dim sucursal As ClassLibrary.Sucursal
                ' The origin branch row holds the folio counter TraspasoSucursal2, whose first two
                ' digits are the year as "yy".
                sucursal = (From s In _dbEntities.Sucursal Where s.IdSucursal = traspaso.IdSucursalOrigen Select s).Single()
                ' A counter of 0 starts at yy followed by "001". For example, yy "31" gives 31001,
                ' with the string converted on assignment.
                If sucursal.TraspasoSucursal2 = 0 Then
                    sucursal.TraspasoSucursal2 = String.Concat(GlobalFunctions.MexicoTime(Now).ToString("yy"), "001")
                Else
                    Dim lastFolio As Integer = sucursal.TraspasoSucursal2
                    ' The first two digits are compared with the current yy. A counter with fewer
                    ' than two digits makes Substring throw.
                    Dim year As String = lastFolio.ToString().Substring(0, 2)
                    If year = GlobalFunctions.MexicoTime(Now).ToString("yy") Then
                        ' In the same year the counter goes up by one, so 31017 becomes 31018.
                        ' When yy differs, the counter restarts at yy followed by "001".
                        sucursal.TraspasoSucursal2 = sucursal.TraspasoSucursal2 + 1
                    Else
                        sucursal.TraspasoSucursal2 = String.Concat(GlobalFunctions.MexicoTime(Now).ToString("yy"), "001")
                    End If

                End If
                ' The id is TicketCodigo, then "-T", then the counter. For example, code "ABC"
                ' with counter 31018 gives "ABC-T31018".
                .IdTraspasoSucursal = String.Concat(sucursal.TicketCodigo, "-T", sucursal.TraspasoSucursal2)
                .Folio = traspaso.Folio
                .FechaTraspaso = GlobalFunctions.MexicoTime(Now).Date
                .IdSucursalOrigen = traspaso.IdSucursalOrigen
                .IdSucursalDestino = traspaso.IdSucursalDestino

                Dim sucursalOrigen As ClassLibrary.Sucursal
                ' This queries the same origin row again, here to read IdConcesion and IdAlmacen.
                sucursalOrigen = (From s In _dbEntities.Sucursal Where s.IdSucursal = traspaso.IdSucursalOrigen Select s).Single()
                Dim sucursalDestino As ClassLibrary.Sucursal
                sucursalDestino = (From s In _dbEntities.Sucursal Where s.IdSucursal = traspaso.IdSucursalDestino Select s).Single()

                .IdConcesion = sucursalOrigen.IdConcesion
                .IdAlmacenOrigen = sucursalOrigen.IdAlmacen
                .IdAlmacenDestino = sucursalDestino.IdAlmacen
                ' New transfers start as "ENV". recibir later sets "REC".
                .IdStatus = "ENV"
                .FechaCreacion = GlobalFunctions.MexicoTime(Now)
                .UsuarioCreacion = usuario
                .Sync = Nothing
                .FechaSync = Nothing
            End With
            _dbEntities.TraspasoSucursal.Add(traspasoSucursal)
            ' This one SaveChanges stores both the new header and the incremented folio counter.
            _dbEntities.SaveChanges()

            ' The new id is copied back so getTraspaso can find this transfer when it reads it at
            ' the end.
            traspaso.IdTraspasoSucursal = traspasoSucursal.IdTraspasoSucursal

            ' keyProducto advances only for saved lines, so line suffixes stay contiguous. The
            ' second saved line of "ABC-T31018" becomes "ABC-T31018-002".
            Dim keyProducto As Integer = 1
            For Each Producto In traspaso.AllProductos
                ' Products with a transfer quantity of 0 or less get neither a line nor a stock
                ' movement.
                If Producto.CantidadTraspaso > 0 Then
                    Dim traspasoSucursalProducto As New ClassLibrary.TraspasoSucursalProducto()
                    traspasoSucursalProducto.IdTraspasoSucursalProducto = String.Concat(traspasoSucursal.IdTraspasoSucursal, "-", keyProducto.ToString().PadLeft(3, "0"c))
                    traspasoSucursalProducto.IdTraspasoSucursal = traspasoSucursal.IdTraspasoSucursal
                    traspasoSucursalProducto.IdProducto = Producto.IdProducto
                    traspasoSucursalProducto.CodigoProducto = Producto.CodigoProducto
                    traspasoSucursalProducto.CantidadExistencias = Producto.CantidadExistencias
                    traspasoSucursalProducto.CantidadTraspaso = Producto.CantidadTraspaso
                    ' The received quantity starts at 0 and is filled in when the transfer is
                    ' received.
                    traspasoSucursalProducto.CantidadRecibida = 0
                    With traspasoSucursalProducto
                        .Sync = Nothing
                        .FechaSync = Nothing
                    End With
                    _dbEntities.TraspasoSucursalProducto.Add(traspasoSucursalProducto)

                    Dim movimientoSucursal As New ClassLibrary.SucursalMovimiento()
                    With movimientoSucursal
                        Dim fechaMovimiento As DateTime = GlobalFunctions.MexicoTime(Now)
                        ' Only the date is kept, with the time at midnight.
                        .Fecha = New Date(fechaMovimiento.Year, fechaMovimiento.Month, fechaMovimiento.Day)
                        .IdTipoProceso = "TRA"
                        ' "S" records stock leaving the origin branch, so Cantidad is negative:
                        ' sending 5 stores -5.
                        .IdTipoMovimiento = "S"
                        .IdSucursal = traspasoSucursal.IdSucursalOrigen
                        .IdSucursalOrigen = traspasoSucursal.IdSucursalOrigen
                        .IdSucursalDestino = traspasoSucursal.IdSucursalDestino
                        .IdAlmacenOrigen = traspasoSucursal.IdAlmacenOrigen
                        .IdAlmacenDestino = traspasoSucursal.IdAlmacenDestino
                        .IdTraspasoSucursal = traspasoSucursal.IdTraspasoSucursal
                        .IdProducto = Producto.IdProducto
                        .CodigoProducto = Producto.CodigoProducto
                        .Cantidad = -1 * Producto.CantidadTraspaso
                        .FechaCreacion = GlobalFunctions.MexicoTime(Now)
                        .UsuarioCreacion = usuario
                        .Sync = Nothing
                        .FechaSync = Nothing
                    End With
                    _dbEntities.SucursalMovimiento.Add(movimientoSucursal)

                    ' Changes are saved per product, so a failure partway through leaves the
                    ' header and the earlier lines saved.
                    _dbEntities.SaveChanges()
                    keyProducto = keyProducto + 1
                End If
            Next

            Dim la = New ClassLibrary.Log()
            la.Equipo = UUID
            la.IP = GlobalFunctions.ValidateToken(token, False, "").IP
            la.Fecha = GlobalFunctions.MexicoTime(Now)
            la.Usuario = GlobalFunctions.ValidateToken(token, False, "").Usuario

            la.TipoItem1 = "TraspasoSuc"
            la.Item1 = traspasoSucursal.IdTraspasoSucursal
            la.TipoItem2 = "Sucursal Origen"
            ' This log stores the branch ids, while recibir logs the origin and destination text
            ' instead.
            la.Item2 = traspaso.IdSucursalOrigen
            la.TipoItem3 = "Sucursal Destino"
            la.Item3 = traspaso.IdSucursalDestino

            la.Detalle = "SE REGISTRO UN TRASPASO ENTRE SUCURSALES"

            _dbEntities.Log.Add(la)
            _dbEntities.SaveChanges()

            Dim result = getTraspaso(traspaso)
            result.Ok = True
            result.Msg = ""
            Return Request.CreateResponse(Net.HttpStatusCode.OK, result)
        End If

        ' Reached only when no transfer flag is set.
        Throw New Exception("Existe un error en el traspaso.")

    End Function

End Class
End Namespace
