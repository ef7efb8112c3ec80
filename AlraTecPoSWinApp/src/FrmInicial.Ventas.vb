' Collects every locally stored cash opening, cash closing, sale, sale payment and sale line whose
' Sync flag is False or null, packs them into one AllVentasSyncModel and posts it as JSON to the
' web API under the active branch. Before posting, invoiced sales get the id and type of their
' active invoice that has a UUID, and the dates of openings, closings and sales are turned into
' text with DateTimeToWebAPI. Only an "OK" reply leads to the same rows being reloaded by id and
' flagged as synced, one SaveChanges per table. Any other reply or error is thrown to the caller,
' so unsent rows are picked up again on the next call.
Imports System.Net.Mail
Imports AlraTec.PoS.WinApp.Models
Imports Newtonsoft.Json
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports Telerik.WinControls.UI
Imports AlraTec.PoS.ClassLibrary
Imports System.Data.Entity
Imports Flurl.Http

Partial Public Class FrmInicial
    Inherits RadForm

    ''' <summary>
    ''' Returns "openings:closings:sales" counts of the records sent, for example "1:0:5"; payments
    ''' and lines are sent but never counted in this string.
    ''' </summary>
    Private Async Function SendVentas() As Task(Of String)
        ' One context serves the reads, the invoice lookups and the final updates, and it is
        ' disposed on every return or throw.
        Using dbContext As New AlraTecPoSEntities
            'Registros en sync (Updates o Insert en Online)
            Dim sucursalActiva As String = GetSucursalActiva()
            ' "000" is treated as no active branch, so nothing is queried or posted and the zero
            ' counts come back at once.
            If sucursalActiva = "000" Then
                Return "0:0:0"
            End If

            Dim allVentasSyncModel As New AllVentasSyncModel

            ' The Sync test keeps null rows as well as False ones, and ToList materializes the
            ' projection now so the later edits to these model objects never touch the database.
            allVentasSyncModel.AllCajaApertura = (From c In dbContext.CajaApertura
                                                  Where c.Sync = False Or c.Sync Is Nothing
                                                  Select New CajaAperturaSyncModel With {.IdCajaApertura = c.IdCajaApertura, .Fecha = c.Fecha, .IdTipoTurno = c.IdTipoTurno, .Cajero = c.Cajero, .Monto = c.Monto, .IdSucursal = c.IdSucursal,
                                                                                      .IdSucursalCaja = c.IdSucursalCaja, .IdStatus = c.IdStatus, .FechaCreacion = c.FechaCreacion, .UsuarioCreacion = c.UsuarioCreacion,
                                                                                      .FechaEdicion = c.FechaEdicion, .UsuarioEdicion = c.UsuarioEdicion}).ToList

            ' The closing's sales amount comes from the entity property Venta1 and goes out as
            ' Venta.
            allVentasSyncModel.AllCajaCorte = (From c In dbContext.CajaCorte
                                               Where c.Sync = False Or c.Sync Is Nothing
                                               Select New CajaCorteSyncModel With {.IdCajaCorte = c.IdCajaCorte, .IdCajaApertura = c.IdCajaApertura, .Fecha = c.Fecha, .IdTipoTurno = c.IdTipoTurno, .IdSucursal = c.IdSucursal, .IdSucursalCaja = c.IdSucursalCaja, .Cajero = c.Cajero,
                                                                                   .SaldoInicial = c.SaldoInicial, .Venta = c.Venta1, .SaldoFinal = c.SaldoFinal, .IdStatus = c.IdStatus, .FechaCreacion = c.FechaCreacion, .UsuarioCreacion = c.UsuarioCreacion,
                                                                                   .FechaEdicion = c.FechaEdicion, .UsuarioEdicion = c.UsuarioEdicion}).ToList

            ' Sales carry their own Sync, FechaSync and IdSync values in the payload, unlike the
            ' other four record types.
            allVentasSyncModel.AllVenta = (From c In dbContext.Venta
                                           Where c.Sync = False Or c.Sync Is Nothing
                                           Select New VentaSyncModel With {.IdVenta = c.IdVenta, .Fecha = c.Fecha, .IdTipoVenta = c.IdTipoVenta, .IdSucursal = c.IdSucursal, .IdAlmacenOrigen = c.IdAlmacenOrigen, .IdCajaApertura = c.IdCajaApertura,
                                                                           .IdCajaCorte = c.IdCajaCorte, .IdSucursalCaja = c.IdSucursalCaja, .Cajero = c.Cajero, .Ticket = c.Ticket, .IdStatus = c.IdStatus, .Partidas = c.Partidas, .Cantidad = c.Cantidad, .DescuentoMonto = c.DescuentoMonto, .IEPSMonto = c.IEPSMonto,
                                                                           .IEPSPorcentaje = c.IEPSPorcentaje, .IVAMonto = c.IVAMonto, .IVAPorcentaje = c.IVAPorcentaje, .SubtotalAntesDeImpuestos = c.SubtotalAntesDeImpuestos, .Total = c.Total,
                                                                           .Facturado = c.Facturado, .Cobrado = c.Cobrado, .Uber = c.Uber, .Rappi = c.Rappi, .Didi = c.Didi, .PedidoPlataforma = c.PedidoPlataforma, .Vale = c.Vale, .IdVale = c.IdVale, .AppVersion = c.AppVersion,
                                                                           .WebAPIServerURL = c.WebAPIServerURL, .WebAPIServerVersion = c.WebAPIServerVersion, .DBServer = c.DBServer, .DBServerVersion = c.DBServerVersion, .WebAPILocalURL = c.WebAPILocalURL,
                                                                           .WebAPILocalVersion = c.WebAPILocalVersion, .DBLocal = c.DBLocal, .DBLocalVersion = c.DBLocalVersion, .DeviceUUID = c.DeviceUUID, .DeviceManufacturer = c.DeviceManufacturer, .DeviceModel = c.DeviceModel, .DeviceOS = c.DeviceOS,
                                                                           .DeviceOSVersion = c.DeviceOSVersion, .DevicePlatform = c.DevicePlatform, .DeviceIPAddressPublic = c.DeviceIPAddressPublic, .DeviceScreenResolution = c.DeviceScreenResolution, .DeviceLat = c.DeviceLat, .DeviceLng = c.DeviceLng,
                                                                           .BrowserName = c.BrowserName, .BrowserVersion = c.BrowserVersion, .FechaCreacion = c.FechaCreacion, .UsuarioCreacion = c.UsuarioCreacion, .FechaEdicion = c.FechaEdicion, .UsuarioEdicion = c.UsuarioEdicion,
                                                                           .Sync = c.Sync, .FechaSync = c.FechaSync, .IdSync = c.IdSync, .IdStatusFactura = c.IdStatusFactura, .IdAlmacenTraspaso = c.IdAlmacenTraspaso}).ToList

            ' This runs one extra query per invoiced sale, so a large backlog of invoiced sales
            ' means many round trips before the post.
            For Each v In allVentasSyncModel.AllVenta
                If v.Facturado Then
                    Try
                        ' SingleOrDefault throws if a sale has more than one active invoice with a
                        ' UUID; zero matches just yield Nothing.
                        Dim f = dbContext.FacturaVenta.Where(Function(f1) f1.IdVenta = v.IdVenta And f1.Factura.IdStatus = "A" And f1.Factura.UUID IsNot Nothing).Select(Function(f1) f1.Factura).SingleOrDefault
                        ' With no matching invoice, IdFactura and IdTipoFactura keep their default
                        ' values and the sale is still sent.
                        If Not f Is Nothing Then
                            v.IdFactura = f.IdFactura
                            v.IdTipoFactura = f.IdTipoFactura
                        End If
                    Catch ex As Exception
                        ' The ticket is put in front of the error, so a failing sale with ticket
                        ' T1 surfaces as "T1 >> " plus the original message, and the whole send
                        ' stops.
                        Throw New Exception(v.Ticket & " >> " & ex.Message)
                    End Try
                End If
            Next

            ' Payments and lines are selected by their own Sync flag, not by whether their parent
            ' sale is pending, so they can travel in a different batch than their sale.
            allVentasSyncModel.AllVentaPago = (From c In dbContext.VentaPago
                                          Where c.Sync = False Or c.Sync Is Nothing
                                          Select New VentaPagoSyncModel With {.IdVentaPago = c.IdVentaPago, .IdVenta = c.IdVenta, .IdTipoPago = c.IdTipoPago, .Monto = c.Monto, .Terminacion = c.Terminacion, .Aprobacion = c.Aprobacion,
                                                                              .EfectivoRecibido = c.EfectivoRecibido, .Cambio = c.Cambio}).ToList

            allVentasSyncModel.AllVentaProducto = (From c In dbContext.VentaProducto
                                                   Where c.Sync = False Or c.Sync Is Nothing
                                                   Select New VentaProductoSyncModel With {.IdVentaProducto = c.IdVentaProducto, .IdVenta = c.IdVenta, .NumeroPartida = c.NumeroPartida, .IdProducto = c.IdProducto,
                                                                                       .CodigoProducto = c.CodigoProducto, .Kit = c.Kit, .Cantidad = c.Cantidad, .IdListaPrecio = c.IdListaPrecio, .PrecioLista = c.PrecioLista,
                                                                                       .PrecioPublico = c.PrecioPublico, .IdPromocion = c.IdPromocion, .CodigoPromocion = c.CodigoPromocion, .DescuentoMontoUnitario = c.DescuentoMontoUnitario,
                                                                                       .DescuentoMontoTotal = c.DescuentoMontoTotal, .DescuentoPorcentaje = c.DescuentoPorcentaje, .IEPSMonto = c.IEPSMonto,
                                                                                       .IEPSPorcentaje = c.IEPSPorcentaje, .IVAMonto = c.IVAMonto, .IVAPorcentaje = c.IVAPorcentaje, .SubtotalAntesDeImpuestos = c.SubtotalAntesDeImpuestos,
                                                                                       .Subtotal = c.Subtotal, .IdClaveProdServicio = c.IdClaveProdServicio, .IdClaveUnidad = c.IdClaveUnidad,
                                                                                       .IdAlmacenTraspaso = c.IdAlmacenTraspaso, .SubtotalAntesDeImpuestosPrecioLista = c.SubtotalAntesDeImpuestosPrecioLista, .IEPSMontoPrecioLista = c.IEPSMontoPrecioLista,
                                                                                       .IVAMontoPrecioLista = c.IVAMontoPrecioLista, .SubtotalPrecioLista = c.SubtotalPrecioLista}).ToList

            ' When all five lists are empty, no request is made and the method falls through to
            ' the zero result below.
            If allVentasSyncModel.AllCajaApertura.Count + allVentasSyncModel.AllCajaCorte.Count + allVentasSyncModel.AllVenta.Count + allVentasSyncModel.AllVentaPago.Count + allVentasSyncModel.AllVentaProducto.Count > 0 Then
                'Enviar datos a WebAPI (Sync)
                For Each a In allVentasSyncModel.AllCajaApertura
                    ' Fecha and FechaCreacion are wrapped in Nullable so they go through the same
                    ' helper as the already nullable FechaEdicion; payments and lines get no text
                    ' dates.
                    a.FechaTxt = DateTimeToWebAPI(New Nullable(Of DateTime)(a.Fecha))
                    a.FechaCreacionTxt = DateTimeToWebAPI(New Nullable(Of DateTime)(a.FechaCreacion))
                    a.FechaEdicionTxt = DateTimeToWebAPI(a.FechaEdicion)
                Next
                For Each c In allVentasSyncModel.AllCajaCorte
                    c.FechaTxt = DateTimeToWebAPI(New Nullable(Of DateTime)(c.Fecha))
                    c.FechaCreacionTxt = DateTimeToWebAPI(New Nullable(Of DateTime)(c.FechaCreacion))
                    c.FechaEdicionTxt = DateTimeToWebAPI(c.FechaEdicion)
                Next
                For Each v In allVentasSyncModel.AllVenta
                    v.FechaTxt = DateTimeToWebAPI(New Nullable(Of DateTime)(v.Fecha))
                    v.FechaCreacionTxt = DateTimeToWebAPI(New Nullable(Of DateTime)(v.FechaCreacion))
                    v.FechaEdicionTxt = DateTimeToWebAPI(v.FechaEdicion)
                Next

                ' For branch "012" this gives <_webAPIUrl>/sync/updateVentas/012; the token is
                ' added as a further path segment only on the request, so it does not appear in
                ' the logged line.
                Dim apiurl As String = _webAPIUrl & "/sync/updateVentas/" & sucursalActiva
                LlenarTxtMsg("Send >> Ventas >> " & apiurl)

                'Llamamos al WebAPI
                Dim result As String = Await (apiurl & "/" & _token).WithTimeout(6000).PostJsonAsync(allVentasSyncModel).ReceiveJson(Of String)()

                LlenarTxtMsg("Receive << Ventas << " & result)
                ' Only the exact text "OK" counts as success; any other reply is thrown as the
                ' exception message below.
                If result = "OK" Then
                    ' The model objects are detached projections, so the tracked entities are
                    ' reloaded by id through Contains before Sync can be set on them.
                    Dim allCajaAperturaIds As List(Of Integer) = allVentasSyncModel.AllCajaApertura.Select(Function(a) a.IdCajaApertura).ToList
                    ' Only rows captured in the payload are flagged, so a record saved locally
                    ' while the post was in flight stays unsynced for the next run.
                    Dim allCajaApertura As List(Of CajaApertura) = (From a In dbContext.CajaApertura
                                                                    Where allCajaAperturaIds.Contains(a.IdCajaApertura)
                                                                    Select a).ToList
                    For Each a In allCajaApertura
                        a.Sync = True
                        ' FechaSync records local machine time, not a time returned by the server.
                        a.FechaSync = Now
                    Next
                    ' Each table is saved on its own. If a later save fails, the tables before it
                    ' stay flagged and the rest are posted again on the next call.
                    dbContext.SaveChanges()

                    ' The closings are handled the same way as the openings: ids are taken from
                    ' the payload, the entities are reloaded, flagged and saved.
                    Dim allCajaCorteIds As List(Of Integer) = allVentasSyncModel.AllCajaCorte.Select(Function(a) a.IdCajaCorte).ToList
                    Dim allCajaCorte As List(Of CajaCorte) = (From a In dbContext.CajaCorte
                                                              Where allCajaCorteIds.Contains(a.IdCajaCorte)
                                                              Select a).ToList
                    For Each a In allCajaCorte
                        a.Sync = True
                        a.FechaSync = Now
                    Next
                    dbContext.SaveChanges()

                    ' Sales are flagged after openings and closings and before payments and lines,
                    ' which matches the order they were packed into the payload.
                    Dim allVentaIds As List(Of Integer) = allVentasSyncModel.AllVenta.Select(Function(a) a.IdVenta).ToList
                    Dim allVenta As List(Of Venta) = (From a In dbContext.Venta
                                                      Where allVentaIds.Contains(a.IdVenta)
                                                      Select a).ToList
                    For Each a In allVenta
                        a.Sync = True
                        a.FechaSync = Now
                    Next
                    dbContext.SaveChanges()

                    ' Payment ids come from the payload list, so payments whose sale was sent in
                    ' an earlier batch are still flagged here.
                    Dim allVentaPagoIds As List(Of Integer) = allVentasSyncModel.AllVentaPago.Select(Function(a) a.IdVentaPago).ToList
                    Dim allVentaPago As List(Of VentaPago) = (From a In dbContext.VentaPago
                                                              Where allVentaPagoIds.Contains(a.IdVentaPago)
                                                              Select a).ToList
                    For Each a In allVentaPago
                        a.Sync = True
                        a.FechaSync = Now
                    Next
                    dbContext.SaveChanges()

                    ' Lines are flagged last; a failure here leaves only the lines pending.
                    Dim allVentaProductoIds As List(Of Integer) = allVentasSyncModel.AllVentaProducto.Select(Function(a) a.IdVentaProducto).ToList
                    Dim allVentaProducto As List(Of VentaProducto) = (From a In dbContext.VentaProducto
                                                                      Where allVentaProductoIds.Contains(a.IdVentaProducto)
                                                                      Select a).ToList
                    For Each a In allVentaProducto
                        a.Sync = True
                        a.FechaSync = Now
                    Next
                    dbContext.SaveChanges()
                Else
                    ' The server's reply text becomes the exception message, so its wording
                    ' reaches the caller unchanged.
                    Throw New Exception(result)
                End If

                ' For example, 2 openings, 1 closing and 7 sales give "2:1:7", whatever the
                ' payment and line counts are.
                Return allVentasSyncModel.AllCajaApertura.Count & ":" & allVentasSyncModel.AllCajaCorte.Count & ":" & allVentasSyncModel.AllVenta.Count
            End If
            ' Reached only when the branch is valid but no record of any of the five kinds is
            ' pending.
            Return "0:0:0"

        End Using

    End Function

End Class
