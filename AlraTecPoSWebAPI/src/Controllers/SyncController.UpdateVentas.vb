Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports Flurl.Http
Imports AlraTec.PoS.ClassLibrary

Namespace Controllers
    Partial Public Class SyncController
        Inherits ApiController

        ''' <summary>
        ''' Receives a branch's register openings, cash cuts and sales, with each sale's product
        ''' lines and payments. Each row is upserted by its branch-side id, kept in IdSync, together
        ''' with the branch id. For qualifying sales the SAP web service is asked to save or cancel
        ''' a delivery note, and any unexpected answer replaces the "OK" reply. At the end the
        ''' branch's LogSync marker, carrying device and app details from the first sale, and a Log
        ''' entry are written.
        ''' </summary>
        <HttpPost>
        <HttpOptions>
        <Route("sync/updateVentas/{idSucursal}/{token}")>
        Public Async Function updateVentas(<FromBody()> allItems As Models.AllVentasSyncModel, <FromUri()> ByVal idSucursal As String, <FromUri()> ByVal token As String) As Task(Of HttpResponseMessage)

            ' A null body returns 202 with "-" and skips the token check.
            If allItems IsNot Nothing Then
                Dim localPath As String = "sync/updateVentas/" & idSucursal & "/" & token
                Dim ipAddress As String = System.Web.HttpContext.Current.Request.UserHostAddress
                ' The check runs before any database access; an invalid token returns 401.
                If Not GlobalFunctions.ValidateToken(token, True, ipAddress).Valido Then
                    Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, localPath, "El token es inválido"))
                End If

                ' Stays "OK" unless a SAP call fails or answers with something other than true or
                ' false.
                Dim localResult = "OK"

                ' This lookup is outside the Try: Single throws if the branch is missing or
                ' repeated, and the exception is not turned into a LogError reply. Its
                ' IdTipoSucursal gates the SAP calls, and its Nombre goes into the Log.
                Dim SucursalTO = (From s In _dbEntities.Sucursal Where s.[IdSucursal] = idSucursal Select s).Single()

                Try

                    ' Openings are stored first because cuts and sales look up their central
                    ' IdCajaApertura from them. Each row uses its own context and SaveChanges, so
                    ' rows saved before a failure stay committed.
                    For Each row In allItems.AllCajaApertura

                        Using LocalContext As New AlraTecPoSEntities

                        ' Matching uses both IdSync and IdSucursal, so equal branch-side ids from
                        ' different branches stay separate rows.
                        Dim caja = (From p In LocalContext.CajaApertura Where p.IdSync = row.IdCajaApertura And p.IdSucursal = idSucursal Select p).SingleOrDefault()

                        If caja Is Nothing Then
                            caja = New CajaApertura
                            LocalContext.CajaApertura.Add(caja)
                        End If

                        ' IdSync keeps the branch's id, while IdCajaApertura remains the central
                        ' key.
                        caja.IdSync = row.IdCajaApertura

                        caja.Fecha = GlobalFunctions.DateTimeFromWebApp(row.FechaTxt)
                        caja.IdTipoTurno = row.IdTipoTurno
                        caja.Cajero = row.Cajero
                        caja.Monto = row.Monto
                        caja.IdSucursal = row.IdSucursal
                        caja.IdSucursalCaja = row.IdSucursalCaja
                        caja.IdStatus = row.IdStatus
                        caja.FechaCreacion = GlobalFunctions.DateTimeFromWebApp(row.FechaCreacionTxt)
                        caja.UsuarioCreacion = row.UsuarioCreacion
                        caja.FechaEdicion = GlobalFunctions.DateTimeFromWebApp(row.FechaEdicionTxt)
                        caja.UsuarioEdicion = row.UsuarioEdicion

                        caja.Sync = True
                        ' Openings and cuts stamp FechaSync with server Now; sales and their lines
                        ' use MexicoTime.
                        caja.FechaSync = Now

                        LocalContext.SaveChanges()

                        End Using

                    Next

                    ' Cuts are upserted the same way, by IdSync within this branch.
                    For Each row In allItems.AllCajaCorte

                        Using LocalContext As New AlraTecPoSEntities

                        Dim caja = (From a In LocalContext.CajaCorte Where a.IdSync = row.IdCajaCorte And a.IdSucursal = idSucursal Select a).SingleOrDefault
                        If caja Is Nothing Then
                            caja = New CajaCorte
                            LocalContext.CajaCorte.Add(caja)
                        End If

                        With caja
                            .IdSync = row.IdCajaCorte
                            ' Single throws when the opening named by the cut is not stored for
                            ' this branch, and the outer Catch then ends the whole sync. Storing
                            ' openings first covers openings that arrive in the same payload.
                            .IdCajaApertura = (From a In LocalContext.CajaApertura Where a.IdSync = row.IdCajaApertura And a.IdSucursal = idSucursal Select a.IdCajaApertura).Single
                            .Fecha = GlobalFunctions.DateTimeFromWebApp(row.FechaTxt)
                            .IdTipoTurno = row.IdTipoTurno
                            .IdSucursal = row.IdSucursal
                            .IdSucursalCaja = row.IdSucursalCaja
                            .Cajero = row.Cajero
                            .SaldoInicial = row.SaldoInicial
                            .Venta1 = row.Venta
                            .SaldoFinal = row.SaldoFinal
                            .IdStatus = row.IdStatus
                            .FechaCreacion = GlobalFunctions.DateTimeFromWebApp(row.FechaCreacionTxt)
                            .UsuarioCreacion = row.UsuarioCreacion
                            .FechaEdicion = GlobalFunctions.DateTimeFromWebApp(row.FechaEdicionTxt)
                            .UsuarioEdicion = row.UsuarioEdicion

                            .Sync = True
                            .FechaSync = Now
                        End With

                        LocalContext.SaveChanges()

                        End Using

                    Next

                    ' Each sale is saved together with its lines and payments in one context. Only
                    ' after that is SAP contacted.
                    For Each row In allItems.AllVenta

                        Using LocalContext As New AlraTecPoSEntities

                        ' Decides whether this sale is sent to SAP as a new delivery note.
                        Dim sendVentaToSAP As Boolean = False

                        ' FirstOrDefault tolerates duplicate IdSync rows and uses the first one.
                        Dim ventaItem = (From a In LocalContext.Venta Where a.IdSync = row.IdVenta And a.IdSucursal = idSucursal Select a).FirstOrDefault
                        If ventaItem Is Nothing Then
                            ' Every sale seen for the first time is flagged, even one that arrives
                            ' already cancelled.
                            sendVentaToSAP = True
                            ventaItem = New Venta
                            ventaItem.FechaCreacion = GlobalFunctions.DateTimeFromWebApp(row.FechaCreacionTxt)
                            ventaItem.UsuarioCreacion = row.UsuarioCreacion
                            LocalContext.Venta.Add(ventaItem)
                        ElseIf ventaItem.SAPDeliveryNoteDocEntry Is Nothing AndAlso ventaItem.SAPDeliveryNoteDocNum Is Nothing AndAlso row.IdStatus <> "CAN" Then
                            ' A stored sale whose delivery note has not reached SAP yet is sent again.
                            sendVentaToSAP = True
                        End If

                        With ventaItem

                            .IdSync = row.IdVenta
                            .Fecha = GlobalFunctions.DateTimeFromWebApp(row.FechaTxt)
                            ' The central ids of the opening and cut are looked up by their
                            ' branch-side ids. FirstOrDefault gives the default value instead of
                            ' throwing when one is absent.
                            .IdCajaApertura = (From m In LocalContext.CajaApertura Where m.IdSync = row.IdCajaApertura And m.IdSucursal = idSucursal Select m.IdCajaApertura).FirstOrDefault
                            .IdCajaCorte = (From m In LocalContext.CajaCorte Where m.IdSync = row.IdCajaCorte And m.IdSucursal = idSucursal Select m.IdCajaCorte).FirstOrDefault
                            ' A sale not yet in a cut resolves to 0 here, so Nothing is stored
                            ' instead of a cut id that does not exist.
                            If .IdCajaCorte = 0 Then .IdCajaCorte = Nothing
                            .IdTipoVenta = row.IdTipoVenta
                            .IdSucursal = row.IdSucursal
                            .IdAlmacenOrigen = row.IdAlmacenOrigen
                            .IdSucursalCaja = row.IdSucursalCaja
                            .Cajero = row.Cajero
                            .Ticket = row.Ticket
                            .IdStatus = row.IdStatus
                            .Partidas = row.Partidas
                            .Cantidad = row.Cantidad
                            .DescuentoMonto = row.DescuentoMonto
                            .IEPSMonto = row.IEPSMonto
                            .IEPSPorcentaje = row.IEPSPorcentaje
                            .IVAMonto = row.IVAMonto
                            .IVAPorcentaje = row.IVAPorcentaje
                            .SubtotalAntesDeImpuestos = row.SubtotalAntesDeImpuestos
                            .Total = row.Total
                            .Facturado = row.Facturado
                            .IdStatusFactura = row.IdStatusFactura
                            .Cobrado = row.Cobrado
                            .Uber = row.Uber
                            .Rappi = row.Rappi
                            .Didi = row.Didi
                            .PedidoPlataforma = row.PedidoPlataforma
                            .Vale = row.Vale
                            .IdVale = row.IdVale
                            .IdAlmacenTraspaso = row.IdAlmacenTraspaso
                            .Ventaweb = row.Ventaweb
                            .IdCarrito = row.IdCarrito
                            .IdPayPal = row.IdPayPal
                            .IdTipoPedido = row.IdTipoPedido
                            .Domicilio = row.Domicilio
                            .UserLatitude = row.UserLatitude
                            .UserLongitude = row.UserLongitude
                            .Municipio = row.Municipio
                            .IdStatusVentaWeb = row.IdStatusVentaWeb
                            .MotivoCancelacion = row.MotivoCancelacion
                            .NombreCliente = row.NombreCliente
                            .AppVersion = row.AppVersion
                            .WebAPIServerURL = row.WebAPIServerURL
                            .WebAPIServerVersion = row.WebAPIServerVersion
                            .DBServer = row.DBServer
                            .DBServerVersion = row.DBServerVersion
                            .WebAPILocalURL = row.WebAPILocalURL
                            .WebAPILocalVersion = row.WebAPILocalVersion
                            .DBLocal = row.DBLocal
                            .DBLocalVersion = row.DBLocalVersion
                            .DeviceUUID = row.DeviceUUID
                            .DeviceManufacturer = row.DeviceManufacturer
                            .DeviceModel = row.DeviceModel
                            .DeviceOS = row.DeviceOS
                            .DeviceOSVersion = row.DeviceOSVersion
                            .DevicePlatform = row.DevicePlatform
                            .DeviceIPAddressPublic = row.DeviceIPAddressPublic
                            .DeviceScreenResolution = row.DeviceScreenResolution
                            .DeviceLat = row.DeviceLat
                            .DeviceLng = row.DeviceLng
                            .BrowserName = row.BrowserName
                            .BrowserVersion = row.BrowserVersion
                            .IdUsuarioWeb = row.IdUsuarioWeb
                            .FolioUsuarioWeb = row.FolioUsuarioWeb
                            .PuntosAcumulados = row.PuntosAcumulados
                            .PuntosCanjeados = row.PuntosCanjeados
                            .FechaEdicion = GlobalFunctions.DateTimeFromWebApp(row.FechaEdicionTxt)
                            .UsuarioEdicion = row.UsuarioEdicion

                            .Sync = True
                            .FechaSync = GlobalFunctions.MexicoTime(Now)

                        End With

                        ' Saving here gives the sale its stored IdVenta before lines and payments
                        ' copy it into their own IdVenta.
                        LocalContext.SaveChanges()

                        ' Lines are picked from the payload by the branch's IdVenta. They are
                        ' matched in the database by IdSync within this branch, reached through
                        ' the Venta navigation property.
                        For Each rProd In allItems.AllVentaProducto.Where(Function(a As Models.VentaProductoSyncModel) a.IdVenta = row.IdVenta).Select(Function(a) a).ToList

                            Dim prod = (From a In LocalContext.VentaProducto Where a.IdSync = rProd.IdVentaProducto And a.Venta.IdSucursal = idSucursal Select a).SingleOrDefault
                            If prod Is Nothing Then
                                prod = New VentaProducto
                                LocalContext.VentaProducto.Add(prod)
                            End If

                            prod.IdSync = rProd.IdVentaProducto
                            ' The line is re-pointed to the central sale id, not the branch's id.
                            prod.IdVenta = ventaItem.IdVenta
                            prod.NumeroPartida = rProd.NumeroPartida
                            prod.IdProducto = rProd.IdProducto
                            prod.CodigoProducto = rProd.CodigoProducto
                            prod.Kit = rProd.Kit
                            prod.Cantidad = rProd.Cantidad
                            prod.IdListaPrecio = rProd.IdListaPrecio
                            prod.PrecioLista = rProd.PrecioLista
                            prod.PrecioPublico = rProd.PrecioPublico
                            prod.IdPromocion = rProd.IdPromocion
                            prod.CodigoPromocion = rProd.CodigoPromocion
                            prod.DescuentoMontoUnitario = rProd.DescuentoMontoUnitario
                            prod.DescuentoMontoTotal = rProd.DescuentoMontoTotal
                            prod.DescuentoPorcentaje = rProd.DescuentoPorcentaje
                            prod.IEPSMonto = rProd.IEPSMonto
                            prod.IEPSPorcentaje = rProd.IEPSPorcentaje
                            prod.IVAMonto = rProd.IVAMonto
                            prod.IVAPorcentaje = rProd.IVAPorcentaje
                            prod.SubtotalAntesDeImpuestos = rProd.SubtotalAntesDeImpuestos
                            prod.Subtotal = rProd.Subtotal
                            prod.IdClaveProdServicio = rProd.IdClaveProdServicio
                            prod.IdClaveUnidad = rProd.IdClaveUnidad
                            prod.IdAlmacenTraspaso = rProd.IdAlmacenTraspaso
                            prod.SubtotalAntesDeImpuestosPrecioLista = rProd.SubtotalAntesDeImpuestosPrecioLista
                            prod.IEPSMontoPrecioLista = rProd.IEPSMontoPrecioLista
                            prod.IVAMontoPrecioLista = rProd.IVAMontoPrecioLista
                            prod.SubtotalPrecioLista = rProd.SubtotalPrecioLista
                            prod.IdUsuarioWeb = rProd.IdUsuarioWeb
                            prod.FolioUsuarioWeb = rProd.FolioUsuarioWeb
                            prod.PuntosAcumulados = rProd.PuntosAcumulados
                            prod.PuntosCanjeados = rProd.PuntosCanjeados

                            prod.Sync = True
                            prod.FechaSync = GlobalFunctions.MexicoTime(Now)

                        Next

                        ' One SaveChanges covers all lines of this sale.
                        LocalContext.SaveChanges()

                        ' Payments follow the same pattern, filtered by the payload's idVenta and
                        ' matched by IdSync within the branch.
                        For Each rPago In allItems.AllVentaPago.Where(Function(a As Models.VentaPagoSyncModel) a.idVenta = row.IdVenta).Select(Function(a) a).ToList

                            Dim pago = (From a In LocalContext.VentaPago Where a.IdSync = rPago.IdVentaPago And a.Venta.IdSucursal = idSucursal Select a).SingleOrDefault
                            If pago Is Nothing Then
                                pago = New VentaPago
                                LocalContext.VentaPago.Add(pago)
                            End If

                            pago.IdSync = rPago.IdVentaPago
                            pago.IdVenta = ventaItem.IdVenta
                            pago.IdTipoPago = rPago.IdTipoPago
                            pago.Monto = rPago.Monto
                            pago.Terminacion = rPago.Terminacion
                            pago.Aprobacion = rPago.Aprobacion
                            pago.EfectivoRecibido = rPago.EfectivoRecibido
                            pago.Cambio = rPago.Cambio

                            pago.Sync = True
                            pago.FechaSync = GlobalFunctions.MexicoTime(Now)

                        Next

                        ' After this save the sale is fully stored, so a skipped or failed SAP
                        ' call below never undoes it.
                        LocalContext.SaveChanges()

                        If sendVentaToSAP Then

                            ' SAP is used only when it is enabled, this server is the central one
                            ' and the branch type is "PLS". VB And evaluates all three operands.
                            If My.Settings.SAPEnabled And My.Settings.ServidorCentral And SucursalTO.IdTipoSucursal = "PLS" Then

                                ' These Continue For rules skip only the SAP call; the Using still
                                ' disposes the context. This rule skips a transfer sale with no
                                ' delivery platform and a zero total.
                                If row.IdAlmacenTraspaso IsNot Nothing And Not (row.Uber Or row.Rappi Or row.Didi) And row.Total = 0 Then Continue For

                                ' Skips a transfer sale made through a delivery platform with a
                                ' positive total.
                                If row.IdAlmacenTraspaso IsNot Nothing And (row.Uber Or row.Rappi Or row.Didi) And row.Total > 0 Then Continue For

                                ' Skips sales invoiced with IdTipoFactura "CLI".
                                If row.Facturado AndAlso row.IdTipoFactura = "CLI" Then Continue For

                                ' Skips platform sales not yet collected. For example, an Uber
                                ' sale with Cobrado False is skipped now. If a later sync brings
                                ' Cobrado True while both SAP document fields are still Nothing,
                                ' the flag is set again and the note is sent then.
                                If (row.Uber Or row.Rappi Or row.Didi) And Not row.Cobrado Then Continue For

                                ' The ticket names the delivery note, and the token is appended as
                                ' the last path segment.
                                Dim action As String = My.Settings.SAPWebService & "/deliveryNotes/save/" & row.Ticket

                                Try

                                    ' Flurl sends a GET with a 600-second timeout and reads the
                                    ' body as a JSON string.
                                    Dim apiResult = Await (action & "/" & token).WithTimeout(600).GetJsonAsync(Of String)()

                                    ' "true" or "false", in any letter case, leave localResult
                                    ' alone. Any other answer overwrites it, so with several
                                    ' failures only the last message reaches the caller.
                                    Select Case apiResult.ToLower
                                        Case "true", "false"
                                        Case Else
                                            localResult = action & " >> " & apiResult
                                    End Select

                                Catch ex As Exception
                                    ' The error is caught per sale, so the remaining sales are
                                    ' still processed.
                                    localResult = action & " >> " & LogError(ex)
                                End Try

                            End If

                        Else
                            ' Reached for sales not flagged above, meaning sales already stored
                            ' that have a SAP note or arrive as "CAN". Only the cancelled ones
                            ' lead to a call.
                            If row.IdStatus = "CAN" Then
                                If row.IdAlmacenTraspaso IsNot Nothing And Not (row.Uber Or row.Rappi Or row.Didi) And row.Total = 0 Then Continue For
                                ' Unlike the save rule, a platform transfer is skipped for
                                ' cancellation whatever its total.
                                If row.IdAlmacenTraspaso IsNot Nothing And (row.Uber Or row.Rappi Or row.Didi) Then Continue For
                                If My.Settings.SAPEnabled And My.Settings.ServidorCentral And SucursalTO.IdTipoSucursal = "PLS" Then

                                    ' Cancels the delivery note for this ticket, under the same
                                    ' settings and branch-type conditions as saving.
                                    Dim action As String = My.Settings.SAPWebService & "/deliveryNotes/cancel/" & row.Ticket

                                    Try

                                        Dim apiResult = Await (action & "/" & token).WithTimeout(600).GetJsonAsync(Of String)()

                                        Select Case apiResult.ToLower
                                            Case "true", "false"
                                            Case Else
                                                ' Here the raw answer is reported without the action
                                                ' prefix used on the save path.
                                                localResult = apiResult
                                        End Select
                                    Catch ex As Exception
                                        localResult = LogError(ex)
                                    End Try

                                End If
                            End If
                        End If

                        End Using

                    Next

                    ' One LogSync marker per branch for "SendVenta", created on the first sync.
                    Dim logSyncItem = (From l In _dbEntities.LogSync Where l.IdSucursal = idSucursal And l.Item = "SendVenta" Select l).FirstOrDefault
                    If logSyncItem Is Nothing Then
                        logSyncItem = New LogSync
                        _dbEntities.LogSync.Add(logSyncItem)
                    End If
                    With logSyncItem
                        .IdSucursal = idSucursal
                        .Fecha = GlobalFunctions.MexicoTime(Now)
                        .Item = "SendVenta"
                        ' The Count check keeps an empty sales list from failing on AllVenta(0).
                        ' With no sales, the marker keeps its earlier device details and only
                        ' Fecha changes.
                        If allItems.AllVenta.Count > 0 Then
                            With allItems.AllVenta(0)
                                logSyncItem.AppVersion = .AppVersion
                                logSyncItem.WebAPIServerURL = .WebAPIServerURL
                                logSyncItem.WebAPIServerVersion = .WebAPIServerVersion
                                logSyncItem.DBServer = .DBServer
                                logSyncItem.DBServerVersion = .DBServerVersion
                                logSyncItem.WebAPILocalURL = .WebAPILocalURL
                                logSyncItem.WebAPILocalVersion = .WebAPILocalVersion
                                logSyncItem.DBLocal = .DBLocal
                                logSyncItem.DBLocalVersion = .DBLocalVersion
                                logSyncItem.DeviceUUID = .DeviceUUID
                                logSyncItem.DeviceManufacturer = .DeviceManufacturer
                                logSyncItem.DeviceModel = .DeviceModel
                                logSyncItem.DeviceOS = .DeviceOS
                                logSyncItem.DeviceOSVersion = .DeviceOSVersion
                                logSyncItem.DevicePlatform = .DevicePlatform
                                logSyncItem.DeviceIPAddressPublic = .DeviceIPAddressPublic
                                logSyncItem.DeviceScreenResolution = .DeviceScreenResolution
                                logSyncItem.DeviceLat = .DeviceLat
                                logSyncItem.DeviceLng = .DeviceLng
                                logSyncItem.BrowserName = .BrowserName
                                logSyncItem.BrowserVersion = .BrowserVersion
                            End With
                        End If
                    End With
                    _dbEntities.SaveChanges()

                    Dim eventLog = New Log
                    With eventLog
                        .Equipo = GlobalFunctions.ValidateToken(token, False, "").IP
                        ' ipAddress was read before any Await and is reused here. Equipo, by
                        ' contrast, gets the IP held with the token.
                        .IP = ipAddress
                        .Fecha = GlobalFunctions.MexicoTime(Now)
                        .Usuario = GlobalFunctions.ValidateToken(token, False, "").Usuario
                        .TipoItem1 = "Sync"
                        .Item1 = "Sucursal: " & SucursalTO.IdSucursal & " - " & SucursalTO.Nombre
                        .Detalle = "SYNC: VENTAS"
                    End With
                    _dbEntities.Log.Add(eventLog)
                    _dbEntities.SaveChanges()

                    ' Replies 202 with "OK" or with the last SAP message recorded.
                    Return Request.CreateResponse(HttpStatusCode.Accepted, localResult)

                Catch ex As Exception
                    ' Errors outside the per-sale SAP Try end the loop. Rows already saved stay
                    ' committed, and the caller gets the LogError text with status 202.
                    Return Request.CreateResponse(HttpStatusCode.Accepted, LogError(ex))
                End Try

            Else
                Return Request.CreateResponse(HttpStatusCode.Accepted, "-")
            End If

        End Function

    End Class

End Namespace
