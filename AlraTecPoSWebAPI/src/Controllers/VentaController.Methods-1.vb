Imports MITETIX.FuncionesComunes.v14

Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models

Imports Newtonsoft.Json

Namespace Controllers
    Partial Public Class VentaController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' Finds the sale by IdVenta or creates one, fills its header from the incoming lines, and
        ''' saves. The returned entity is tracked and has its IdVenta after the save, so
        ''' saveProductos, savePagos and saveSucursalMovimiento can link their rows to it.
        ''' </summary>
        Private Function saveVenta(venta As Models.VentaSaveModel, token As String) As Venta
            ' SingleOrDefault throws if two sales share the id. An id with no row, such as 0,
            ' leads to a new sale.
            Dim v As Venta = (From x In _dbEntities.Venta Where x.IdVenta = venta.IdVenta Select x).SingleOrDefault
            Dim esNueva As Boolean = (v Is Nothing)

            If v Is Nothing Then
                v = New Venta()
                ' The new entity is added before its fields are set. The context tracks it, so
                ' every value assigned below is inserted by the single SaveChanges at the end.
                _dbEntities.Venta.Add(v)

                v.IdStatus = "A"
                v.FechaCreacion = GlobalFunctions.MexicoTime(Now())
                v.UsuarioCreacion = GlobalFunctions.ValidateToken(token, False, "").Usuario
            Else
                v.FechaEdicion = GlobalFunctions.MexicoTime(Now())
                v.UsuarioEdicion = GlobalFunctions.ValidateToken(token, False, "").Usuario
            End If

            With v
                .IdTipoVenta = venta.IdTipoVenta
                .Fecha = GlobalFunctions.ConvertToDateHour(venta.FechaTxt)
                .Cajero = venta.Usuario.Usuario
                .IdSucursal = venta.Usuario.IdSucursal

                ' Single throws if the user's branch is missing. This branch row also holds the
                ' ticket counter, which is changed below and saved together with the sale.
                Dim ticketSucursal = (From s In _dbEntities.Sucursal Where s.IdSucursal = venta.Usuario.IdSucursal Select s).Single
                .IdAlmacenOrigen = ticketSucursal.IdAlmacen
                .IdCajaApertura = venta.IdCajaApertura
                .IdSucursalCaja = venta.IdSucursalCaja

                ' Only a new sale takes a ticket number. An edited sale keeps the ticket it
                ' already has.
                If esNueva Then
                ' A counter of 0 starts at the current two-digit year followed by 000001.
                If ticketSucursal.Ticket = 0 Then
                    ticketSucursal.Ticket = CInt(GlobalFunctions.MexicoTime(Now()).ToString("yy") & "000001")
                Else
                    Dim ticketSucursalActual As String = ticketSucursal.Ticket.ToString()
                    ' The first two digits of the last ticket are its year. In the same year the
                    ' counter goes up by one, so YY000041 becomes YY000042 and the sale gets
                    ' TicketCodigo-YY000042. In a new year it restarts at YY000001.
                    Dim ticketSucursalYearActual As String = ticketSucursalActual.Substring(0, 2)

                    If ticketSucursalYearActual = GlobalFunctions.MexicoTime(Now()).ToString("yy") Then
                        ticketSucursal.Ticket += 1
                    Else
                        ticketSucursal.Ticket = CInt(GlobalFunctions.MexicoTime(Now()).ToString("yy") & "000001")
                    End If
                End If
                .Ticket = ticketSucursal.TicketCodigo & "-" & ticketSucursal.Ticket
                End If

                .Partidas = venta.AllPartidas.Select(Function(p) p).Count
                .Cantidad = venta.AllPartidas.Select(Function(p) p.Cantidad).Sum
                .DescuentoMonto = venta.AllPartidas.Select(Function(p) p.DescuentoMontoTotal).Sum
                .IEPSMonto = venta.AllPartidas.Select(Function(p) p.IEPSMonto).Sum
                ' The average covers only lines with a positive rate. DefaultIfEmpty makes it 0
                ' when no line carries the tax. For example, rates 8, 0 and 8 give 8.
                .IEPSPorcentaje = venta.AllPartidas.Where(Function(p) p.IEPSPorcentaje > 0).Select(Function(p) p.IEPSPorcentaje).DefaultIfEmpty.Average
                .IVAMonto = venta.AllPartidas.Select(Function(p) p.IVAMonto).Sum
                .IVAPorcentaje = venta.AllPartidas.Where(Function(p) p.IVAPorcentaje > 0).Select(Function(p) p.IVAPorcentaje).DefaultIfEmpty.Average
                .SubtotalAntesDeImpuestos = venta.AllPartidas.Select(Function(p) p.SubtotalAntesDeImpuestos).Sum
                ' Total is the sum of the line Subtotal values, which include taxes.
                .Total = venta.AllPartidas.Select(Function(p) p.Subtotal).Sum
                .Facturado = False
                ' Each save, including an edit, resets the sale to not invoiced and pending.
                .IdStatusFactura = "PEN" 'Por Facturar
                .Uber = venta.Uber
                .Rappi = venta.Rappi
                .Didi = venta.Didi
                .PedidoPlataforma = venta.PedidoPlataforma
                .Vale = venta.Vale

                'SI ES VENTA LONCHERIA (UBER,RAPPI,DIDI,VALE) NO SE COBRA AL MOMENTO, SE DEJA DEUDOR
                If venta.Uber Or venta.Rappi Or venta.Didi Or venta.Vale Then
                    .Cobrado = False
                Else
                    .Cobrado = True
                End If

                ' Uber and Didi sales use fixed warehouse codes, as saveProductos does for each
                ' line. Otherwise the first line with an IdAlmacenTraspaso sets it. If no line has
                ' one, the field is left unchanged.
                If venta.Uber Then
                    .IdAlmacenTraspaso = "093"
                ElseIf venta.Didi Then
                    .IdAlmacenTraspaso = "094"
                Else
                    Dim AlmacenTraspaso = venta.AllPartidas.Where(Function(p) p.IdAlmacenTraspaso IsNot Nothing).Select(Function(p) p.IdAlmacenTraspaso).FirstOrDefault

                    If AlmacenTraspaso IsNot Nothing Then
                        .IdAlmacenTraspaso = AlmacenTraspaso
                    End If
                End If

                ' DeviceInfo must not be Nothing, because each of its fields is read here.
                .AppVersion = venta.DeviceInfo.AppVersion
                .WebAPILocalURL = venta.DeviceInfo.WebAPILocalURL
                .WebAPILocalVersion = venta.DeviceInfo.WebAPILocalVersion
                .DBLocal = venta.DeviceInfo.DBLocal
                .DBLocalVersion = venta.DeviceInfo.DBLocalVersion
                .WebAPIServerURL = venta.DeviceInfo.WebAPIServerURL
                .WebAPIServerVersion = venta.DeviceInfo.WebAPIServerVersion
                .DBServer = venta.DeviceInfo.DBServer
                .DBServerVersion = venta.DeviceInfo.DBServerVersion
                .DeviceUUID = venta.DeviceInfo.DeviceUUID
                .DeviceManufacturer = venta.DeviceInfo.DeviceManufacturer
                .DeviceModel = venta.DeviceInfo.DeviceModel
                .DeviceOS = venta.DeviceInfo.DeviceOS
                .DeviceOSVersion = venta.DeviceInfo.DeviceOSVersion
                .DevicePlatform = venta.DeviceInfo.DevicePlatform
                .DeviceIPAddressPublic = venta.DeviceInfo.DeviceIPAddressPublic
                .DeviceScreenResolution = venta.DeviceInfo.DeviceScreenResolution
                .DeviceLat = venta.DeviceInfo.DeviceLat
                .DeviceLng = venta.DeviceInfo.DeviceLng
                .BrowserName = venta.DeviceInfo.BrowserName
                .BrowserVersion = venta.DeviceInfo.BrowserVersion

                ' Points are set only for a positive web user id. DefaultIfEmpty makes each sum 0
                ' when there are no lines.
                If venta.IdUsuarioWeb.HasValue AndAlso venta.IdUsuarioWeb > 0 Then
                    .IdUsuarioWeb = venta.IdUsuarioWeb
                    .FolioUsuarioWeb = venta.FolioUsuarioWeb
                    .PuntosAcumulados = venta.AllPartidas.Select(Function(s) s.PuntosAcumulables).DefaultIfEmpty.Sum
                    .PuntosCanjeados = venta.AllPartidas.Select(Function(s) s.PuntosCanjeados).DefaultIfEmpty.Sum
                End If
            End With

            ' A single save stores the sale and the branch's ticket counter together.
            _dbEntities.SaveChanges()

            Return v
        End Function

    End Class
End Namespace
