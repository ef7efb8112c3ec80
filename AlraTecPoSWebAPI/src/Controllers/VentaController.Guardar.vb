Imports System.Data.Entity.Core.Objects
Imports System.Data.Entity.Core.EntityClient
Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports System.Web
Imports System.Data.Entity
Imports System.Data
Imports System.Web.Http.Results
Imports SKIA.PrintTicket


Namespace Controllers

    Partial Public Class VentaController
        Inherits ApiController

        ''' <summary>
        ''' Reports sale lines summed by product segment for a branch selection, an optional payment
        ''' type and a date range. Only sales with status A count, so sales set to CAN by cancelar
        ''' drop out. The branch selector sets the filter: "-" or "000" means the user's allowed
        ''' branches, "PLS" the user's active branches of that type, a value containing "C:" the
        ''' user's active branches with that concession, and anything else one branch id.
        ''' </summary>
        <HttpGet>
        <Route("venta/getAllVentasPorSegmento/{idSucursal}/{idTipoPago}/{fechaInicioTxt}/{fechaFinTxt}/{token}")>
        Public Function getAllVentasPorSegmento(<FromUri()> idSucursal As String,
                                     <FromUri()> idTipoPago As String,
                                     <FromUri()> fechaInicioTxt As String,
                                     <FromUri()> fechaFinTxt As String,
                                     <FromUri()> token As String) As HttpResponseMessage

            Dim metodo As String = "venta/getAllVentasPorSegmento/" & idSucursal & "/" & idTipoPago & "/" & fechaInicioTxt & "/" & fechaFinTxt & "/" & token
            Dim ipAddress As String = HttpContext.Current.Request.UserHostAddress

            ' An invalid token returns 401, with the route text included in the error.
            If ValidateToken(token, True, ipAddress).Valido = False Then Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, metodo, "El token es inválido"))

            ' When both dates are "-", the range becomes today to tomorrow by MexicoTime, and both
            ' days are included because the query compares with >= and <=.
            If fechaInicioTxt = "-" AndAlso fechaFinTxt = "-" Then
                fechaInicioTxt = GlobalFunctions.MexicoTime(Now).ToString("yyyy-MM-dd")
                fechaFinTxt = GlobalFunctions.MexicoTime(Now).AddDays(1).ToString("yyyy-MM-dd")
            End If

            ' ValidateToken is called again here only to read the user id that limits the branch
            ' lists.
            Dim idUsuario As Int32 = GlobalFunctions.ValidateToken(token, True, ipAddress).IdUsuario

            'el Query
            Dim parametros As New List(Of SqlParameter)
            Dim whereSucursal As String = String.Empty

            ' Parameter names use the running parameter count, so they stay unique across all
            ' branches: @suc0, @suc1 and so on.
            If idSucursal = "-" Or idSucursal = "000" Then       'Entonces todas (Sólo las permitidas por el Usuario que envió el token)

                Dim sucursalesUsuario As String = _dbEntities.Usuario.Where(Function(u) u.IdUsuario = idUsuario).Select(Function(u) u.Sucursales).Single

                If sucursalesUsuario IsNot Nothing Then
                    ' A user whose Sucursales is Nothing, or whose list contains 000, gets no
                    ' branch filter at all.
                    If Not sucursalesUsuario.Split(","c).Contains("000") Then
                        'Si tiene el cero quiere decir que puede ver todas. Si no tiene el 000 entonces SI existen restricciones por sucursal
                        whereSucursal = " AND v.IdSucursal IN ('x-x'"
                        For Each sucursal In sucursalesUsuario.Split(",")
                            Dim nombreParametro As String = "@suc" & parametros.Count
                            whereSucursal = whereSucursal + "," + nombreParametro
                            parametros.Add(New SqlParameter(nombreParametro, sucursal))
                        Next
                        whereSucursal = whereSucursal + ") "
                    End If
                End If

            ElseIf idSucursal = "PLS" Then

                Dim ControllerSucursal As New SucursalController
                ' getAllSucursalesActivas2 gives the branches active for this user, and only those
                ' of type PLS are kept.
                Dim listaSucursales As List(Of SucursalModel) = ControllerSucursal.getAllSucursalesActivas2(idUsuario) _
                    .Where(Function(s) s.IdTipoSucursal = "PLS").Select(Function(s) s).ToList
                Dim sucursales As String = ""
                For Each sucursal In listaSucursales
                    If sucursales.Length > 0 Then sucursales = sucursales + ","
                    Dim nombreParametro As String = "@suc" & parametros.Count
                    sucursales = sucursales + nombreParametro
                    parametros.Add(New SqlParameter(nombreParametro, sucursal.IdSucursal))
                Next

                ' With no matching branches, the literal alone fills the list, which keeps the IN
                ' clause syntactically valid.
                whereSucursal = " AND v.IdSucursal IN (" + If(sucursales.Length > 0, sucursales, "'x-x'") + ") "

            ElseIf idSucursal.Contains("C:") Then

                ' The text after the first colon is the concession id; for example, "C:12" gives
                ' "12", and a bare "C:" gives an empty id.
                Dim Cadena As String = idSucursal.Split(":")(1)

                Dim ControllerSucursal As New SucursalController
                Dim listaSucursales As List(Of SucursalModel) = ControllerSucursal.getAllSucursalesActivas2(idUsuario) _
                    .Where(Function(s) s.IdConcesion = Cadena).Select(Function(s) s).ToList
                Dim sucursales As String = ""
                For Each sucursal In listaSucursales
                    If sucursales.Length > 0 Then sucursales = sucursales + ","
                    Dim nombreParametro As String = "@suc" & parametros.Count
                    sucursales = sucursales + nombreParametro
                    parametros.Add(New SqlParameter(nombreParametro, sucursal.IdSucursal))
                Next

                whereSucursal = " AND v.IdSucursal IN (" + If(sucursales.Length > 0, sucursales, "'x-x'") + ") "

            Else

                ' Any other value is taken as one branch id and passed as a parameter, so only
                ' parameter names, never request text, are spliced into the SQL.
                whereSucursal = " AND v.IdSucursal IN (@idSucursal) "
                parametros.Add(New SqlParameter("@idSucursal", idSucursal))

            End If

            Dim fromPago As String = String.Empty
            Dim wherePago As String = String.Empty
            ' Both "-" and "all" mean any payment type; any other value adds the payment join and
            ' keeps only sales reached through payments of that type.
            If idTipoPago <> "-" AndAlso idTipoPago <> "all" Then
                fromPago = " JOIN ventaPago vpa ON v.IdVenta = vpa.IdVenta "
                wherePago = " AND vpa.IdTipoPago = @idTipoPago "
                parametros.Add(New SqlParameter("@idTipoPago", idTipoPago))
            End If

            ' The date parameters are always added, even when the date clause is left out, in
            ' which case they go unused.
            parametros.Add(New SqlParameter("@fechaInicio", fechaInicioTxt))
            parametros.Add(New SqlParameter("@fechaFin", fechaFinTxt))

            ' For each segment this gives line count, gross amount (pre-tax subtotal plus
            ' discount), discount as a negative amount, pre-tax subtotal, IEPS, IVA, total and
            ' quantity. The left join files products with no segment under Sin Segmento. The date
            ' clause applies only when neither date is "-", so one "-" with one real date turns
            ' off date filtering.
            Dim sqlArticulo As String = "SELECT p.IdTipoSegmento, ISNULL(s.Nombre, 'Sin Segmento') as SegmentoTxt,
								count(vp.CodigoProducto) as count,
		                        sum(vp.SubtotalAntesDeImpuestos + vp.DescuentoMontoTotal) as subtotal,
                                sum(vp.DescuentoMontoTotal) * (-1) as DescuentoMonto,
		                        sum(vp.SubtotalAntesDeImpuestos) as SubtotalAntesDeImpuestos,
                                sum(vp.IEPSMonto) as IEPSMonto,
                                sum(vp.IVAMonto) as IVAMonto,
                                sum(vp.Subtotal) as Total,
                                cast(sum(vp.Cantidad) as int) as Cantidad
                            FROM VentaProducto vp 
								JOIN Producto p ON vp.CodigoProducto = p.CodigoProducto
								LEFT JOIN TipoSegmento s ON p.IdTipoSegmento = s.IdTipoSegmento
								JOIN venta v ON vp.IdVenta = v.IdVenta
                                JOIN Sucursal suc ON v.IdSucursal = suc.IdSucursal
                                " & fromPago & "
                            WHERE v.IdStatus = 'A' " +
                             whereSucursal +
                             wherePago &
                            IIf(fechaInicioTxt <> "-" And fechaFinTxt <> "-",
                                " AND convert(date, v.fecha) >= @fechaInicio 
                                          AND convert(date, v.fecha) <= @fechaFin ",
                                "") & "
                                GROUP BY p.IdTipoSegmento, s.Nombre, s.Orden
                                ORDER BY s.Orden"

            ' SqlQuery maps result columns to VentaReporteModel properties by name, so the column
            ' aliases must match those properties.
            Dim lista As List(Of VentaReporteModel) = _
                _dbEntities.Database.SqlQuery(Of VentaReporteModel)(sqlArticulo, parametros.ToArray()).ToList

            'Redondeamos todos los decimales a 2 posiciones
            For Each item In lista
                ' Money sums are rounded to two places, with half values going away from zero
                ' instead of to the even digit; count and quantity stay as returned.
                With item
                    .Subtotal = Math.Round(.Subtotal, 2, MidpointRounding.AwayFromZero)
                    .DescuentoMonto = Math.Round(.DescuentoMonto, 2, MidpointRounding.AwayFromZero)
                    .SubtotalAntesDeImpuestos = Math.Round(.SubtotalAntesDeImpuestos, 2, MidpointRounding.AwayFromZero)
                    .IEPSMonto = Math.Round(.IEPSMonto, 2, MidpointRounding.AwayFromZero)
                    .IVAMonto = Math.Round(.IVAMonto, 2, MidpointRounding.AwayFromZero)
                    .Total = Math.Round(.Total, 2, MidpointRounding.AwayFromZero)
                End With
            Next

            ' An empty result is returned as an empty list with status 200.
            Return Request.CreateResponse(Of List(Of VentaReporteModel))(HttpStatusCode.OK, lista)

        End Function

        ''' <summary>
        ''' Returns one sale by ticket in the getVenta2 shape; when no sale has the ticket, the body
        ''' is null with status 200.
        ''' </summary>
        <HttpGet>
        <Route("venta/getVenta/{ticket}/{token}")>
        Public Function getVenta(<FromUri()> ticket As String, <FromUri()> token As String) As HttpResponseMessage

            Dim metodo As String = "venta/getVenta/" & ticket & "/" & token
            Dim ipAddress As String = HttpContext.Current.Request.UserHostAddress

            If ValidateToken(token, True, ipAddress).Valido = False Then Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, metodo, "El token es inválido"))

            Return Request.CreateResponse(Of VentaModel)(HttpStatusCode.OK, getVenta2(ticket))

        End Function

        ''' <summary>
        ''' Stores a sale from the register in several steps. It recomputes taxes per line, rejects
        ''' inconsistent promotions and payments, then saves header, lines, stock movements,
        ''' payments and points in that order. After that it prints the ticket, records keystrokes
        ''' and an audit log, and returns the stored sale through getVenta2. Rejections come back as
        ''' status 200 with Ok False and a message, not as HTTP errors.
        ''' </summary>
        <HttpPost>
        <Route("venta/guardar/{UUID}/{token}")>
        Public Function guardar(<FromBody()> venta As VentaSaveModel, <FromUri()> UUID As String, <FromUri()> token As String) As HttpResponseMessage

            Dim metodo As String = "venta/guardar/" & UUID & "/" & token
            Dim ipAddress As String = HttpContext.Current.Request.UserHostAddress

            If ValidateToken(token, True, ipAddress).Valido = False Then Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, metodo, "El token es inválido"))
            ' The token is checked before the model, and an invalid body gets 405.
            If ModelState.IsValid = False Then Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.MethodNotAllowed, CreateError(HttpStatusCode.MethodNotAllowed, metodo, "El modelo envíado al WebAPI es inválido"))

            ' Builds a text of cash and card payments for the request log below, holding the cash
            ' amount followed by each card's type, last digits and amount, or "Nothing" when Pago
            ' is missing.
            Dim tarjetas As String
            If venta.Pago Is Nothing Then
                tarjetas = "Nothing"
            Else
                tarjetas = "Efectivo >> " & venta.Pago.Efectivo & " >> Tarjetas >> "
                For Each tarjeta In venta.Pago.AllTarjetas
                    tarjetas = tarjetas & " >>>>> " & tarjeta.IdTipoTarjeta & " >> " & tarjeta.Terminacion & " >> " & tarjeta.Monto
                Next
            End If

            ' The request is logged before any validation, so rejected sales are recorded too.
            GlobalFunctions.Log(token, "VentaController.guardar()", "venta",
                venta.Ticket, "ventaProducto",
                venta.AllPartidas.Count, tarjetas, Nothing)


            ' Tax is backed out of the tax-inclusive line subtotal, and when IEPS and IVA are both
            ' set the divisor is 1 plus their combined rate. For example, subtotal 124 with IEPS 8
            ' and IVA 16 gives 124/1.24 = 100, with IVA 16 and IEPS 8; subtotal 116 with IVA 16
            ' alone gives 100 and 16. With both rates zero, the sent SubtotalAntesDeImpuestos is
            ' kept and both amounts become 0; values keep six decimals.
            For Each item In venta.AllPartidas
                If item.IEPSPorcentaje > 0 Then
                    item.SubtotalAntesDeImpuestos = Math.Round(item.Subtotal / (1 + ((item.IEPSPorcentaje + item.IVAPorcentaje) / 100)), 6)
                ElseIf item.IVAPorcentaje > 0 Then
                    item.SubtotalAntesDeImpuestos = Math.Round(item.Subtotal / (1 + (item.IVAPorcentaje / 100)), 6)
                End If

                item.IVAMonto = Math.Round(item.SubtotalAntesDeImpuestos * (item.IVAPorcentaje / 100), 6)
                item.IEPSMonto = Math.Round(item.SubtotalAntesDeImpuestos * (item.IEPSPorcentaje / 100), 6)
            Next

            'Validación
            For Each item In venta.AllPartidas
                Dim Cantidad As Double = item.Cantidad
                Dim PrecioPublico As Double = item.PrecioPublico
                Dim Descuento As Double = item.DescuentoMontoTotal

                ' A line carrying a promotion must have quantity at most 1; a single such line
                ' with quantity 2 rejects the whole sale before anything is saved.
                If item.IdPromocion IsNot Nothing Then
                    If item.IdPromocion > 0 AndAlso item.Cantidad > 1 Then
                        Dim ventaModel2 As New VentaModel
                        ventaModel2.Ok = False
                        ventaModel2.Msg = "Se detectó inconsistencia en los productos con descuento de la venta.<br/>Por favor haga una nueva venta y registre nuevamente los productos."
                        Return Request.CreateResponse(Of VentaModel)(HttpStatusCode.OK, ventaModel2)
                    End If
                End If
            Next

            ' A missing Pago object rejects any sale, even one whose lines total zero.
            If venta.Pago Is Nothing Then
                Dim v As New VentaModel
                v.Ok = False
                v.Msg = "Se detectó inconsistencia en las formas de pago de la venta.<br/>Por favor haga una nueva venta y registre nuevamente los productos."
                Return Request.CreateResponse(Of VentaModel)(HttpStatusCode.OK, v)
            Else
                ' The payment checks below run only for a positive product total with none of the
                ' three platform flags set; Vale does not take part in this test.
                Dim sumProductos As Double = venta.AllPartidas.Select(Function(p) p.Subtotal).Sum
                If sumProductos > 0 AndAlso venta.Rappi = False And venta.Uber = False And venta.Didi = False Then
                    'if there is not Rappi/Uber it means it's a normal sale. 
                    'if there IS Uber/Rappi/Didi, there is no need to match the pays total with the products total because it's usually different
                    If venta.Pago.Efectivo = 0 AndAlso venta.Pago.AllTarjetas.Count = 0 Then
                        Dim v As New VentaModel
                        v.Ok = False
                        v.Msg = "Se detectó inconsistencia en las formas de pago de la venta.<br/>Por favor haga una nueva venta y registre nuevamente los productos."
                        Return Request.CreateResponse(Of VentaModel)(HttpStatusCode.OK, v)
                    End If
                    ' Payments must equal the product total exactly; for example, lines summing
                    ' 250 pass with 200 cash and a 50 card, but not with payments of 249.99.
                    Dim pagoTotal As Double = venta.Pago.Efectivo + venta.Pago.AllTarjetas.Select(Function(a) a.Monto).Sum
                    If sumProductos <> pagoTotal Then
                        Dim v As New VentaModel
                        v.Ok = False
                        v.Msg = "Se detectó inconsistencia en las formas de pago de la venta.<br/>Por favor haga una nueva venta y registre nuevamente los productos."
                        Return Request.CreateResponse(Of VentaModel)(HttpStatusCode.OK, v)
                    End If
                End If
            End If

            ' Each later save step takes the stored header returned here, so saveVenta must run
            ' first; savePuntos, for instance, uses its ticket and sale type.
            Dim fVenta As ClassLibrary.Venta = saveVenta(venta, token)
            Dim fProductos As List(Of ProductoVentaModel) = saveProductos(venta, fVenta, token)
            saveSucursalMovimiento(venta, fVenta)
            Dim fPagos As List(Of VentaPagoModel) = savePagos(venta, fVenta)
            Dim fPuntos As List(Of PuntoModel) = savePuntos(venta, fVenta)

            ' A printing failure is written to the error table and does not stop the request,
            ' since the sale is already stored.
            Try
                Dim PrintController As New PrinterController With {.ControllerContext = ControllerContext}
                PrintController.ticket(fVenta.IdVenta, token)
            Catch ex As Exception
                Dim _ErrorController As New ErrorController
                Dim _Error As New [Error]
                _Error.Fecha = GlobalFunctions.MexicoTime(Now)
                _Error.Usuario = ValidateToken(token, False, "").Usuario
                _Error.IdSucursal = venta.Usuario.IdSucursal
                _Error.URL = "venta/guardar/"
                _Error.Mensaje = ex.Message
                _Error.WebAPIServerVersion = "v1.1.6." + VersionAssembly()
                ' The error record carries user, branch, database version and client address,
                ' while the device fields are set to "-".
                _Error.DBServerVersion = _dbEntities.Version.Select(Function(p) p.VersionDB).FirstOrDefault
                _Error.DeviceIPAddressPublic = New SoporteController().GetClientIp()
                _Error.AppVersion = "-"
                _Error.DeviceUUID = "-"
                _Error.DeviceOSVersion = "-"
                _Error.DevicePlatform = "-"
                _Error.DeviceScreenResolution = "-"
                _ErrorController.save2(_Error)
            End Try

            '***** IMPRIMIR TICKET *****
            Dim descuentoFlag As Boolean = False
            ' Any discounted line, or a sale with a platform flag or Vale set, triggers a second
            ' ticket print after the first one above.
            For Each partida In venta.AllPartidas
                If partida.DescuentoMontoTotal > 0 Then
                    descuentoFlag = True
                    Exit For
                End If
            Next
            If descuentoFlag Or fVenta.Uber Or fVenta.Rappi Or fVenta.Didi Or fVenta.Vale Then
                Try
                    Dim PrintController As New PrinterController With {.ControllerContext = ControllerContext}
                    PrintController.ticket(fVenta.IdVenta, token)
                Catch ex As Exception
                    Dim _ErrorController As New ErrorController
                    Dim _Error As New [Error]
                    _Error.Fecha = GlobalFunctions.MexicoTime(Now)
                    _Error.Usuario = ValidateToken(token, False, "").Usuario
                    _Error.IdSucursal = venta.Usuario.IdSucursal
                    _Error.URL = "venta/guardar/"
                    _Error.Mensaje = ex.Message
                    _Error.WebAPIServerVersion = "v1.1.6." + VersionAssembly()
                    _Error.DBServerVersion = _dbEntities.Version.Select(Function(p) p.VersionDB).FirstOrDefault
                    _Error.DeviceIPAddressPublic = New SoporteController().GetClientIp()
                    _Error.AppVersion = "-"
                    _Error.DeviceUUID = "-"
                    _Error.DeviceOSVersion = "-"
                    _Error.DevicePlatform = "-"
                    _Error.DeviceScreenResolution = "-"
                    _ErrorController.save2(_Error)
                End Try
            End If

            '***** Log KeyPressed *****
            Try
                ' Each keystroke entry is split on | into key code, key and time; a malformed
                ' entry throws, and the empty Catch keeps keystroke logging from blocking the
                ' response.
                If venta.AllKeyPressed IsNot Nothing Then
                    For Each key In venta.AllKeyPressed
                        Dim logKey As New LogKeyPressed()
                        logKey.Ticket = fVenta.Ticket
                        logKey.KeyCode = key.Split("|")(0)
                        logKey.Key = key.Split("|")(1)
                        logKey.Fecha = Convert.ToDateTime(key.Split("|")(2))
                        _dbEntities.LogKeyPressed.Add(logKey)
                    Next
                End If
                _dbEntities.SaveChanges()
            Catch ex As Exception
            End Try

            '***** Log *****
            Try
                ' The audit log takes the token's IP and user, and its failures are swallowed the
                ' same way, so the stored sale is returned regardless.
                Dim logVenta As New Log()
                logVenta.Equipo = UUID
                logVenta.IP = ValidateToken(token, False, "").IP
                logVenta.Fecha = GlobalFunctions.MexicoTime(Now)
                logVenta.Usuario = ValidateToken(token, False, "").Usuario
                logVenta.TipoItem1 = "Venta"
                logVenta.Item1 = fVenta.IdVenta
                logVenta.TipoItem2 = "Ticket"
                logVenta.Item2 = fVenta.Ticket
                logVenta.TipoItem3 = "VentaTotal"
                logVenta.Item3 = fVenta.Total
                logVenta.Detalle = "SE GUARDO/EDITO UNA VENTA"
                _dbEntities.Log.Add(logVenta)
                _dbEntities.SaveChanges()
            Catch ex As Exception
            End Try


            '***** Retornar *****
            Return Request.CreateResponse(Of VentaModel)(HttpStatusCode.OK, getVenta2(fVenta.IdVenta))

        End Function

    End Class

End Namespace
