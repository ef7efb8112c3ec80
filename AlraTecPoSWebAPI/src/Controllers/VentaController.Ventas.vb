Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports System.Net.Http
Imports SKIA.PrintTicket
Imports SKIA.FuncionesComunes.v14
Imports System.Web.Http.Results
Imports Newtonsoft.Json
Imports System.Web
Imports System.Net
Imports System.Data.SqlClient

Namespace Controllers
    Partial Public Class VentaController
        Inherits ApiController

        <Route("venta/getAllVentas/{idSucursal}/{ticket}/{idTipoPago}/{idCajero}/{idSucursalCaja}/{idTipoTurno}/{fechaInicioTxt}/{fechaFinTxt}/{idProducto}/{errorTxt}/{token}")>
        <HttpGet>
        Public Function getAllVentas(
            <FromUri()> idSucursal As String,
                <FromUri()> ticket As String,
                <FromUri()> idTipoPago As String,
                <FromUri()> idCajero As String,
                <FromUri()> idSucursalCaja As Integer,
                <FromUri()> idTipoTurno As String,
                <FromUri()> fechaInicioTxt As String,
            <FromUri()> fechaFinTxt As String,
                <FromUri()> idProducto As Integer,
            <FromUri()> errorTxt As String,
                <FromUri()> token As String) As HttpResponseMessage
            ' The rebuilt URL is used only to identify the request in error responses.
            Dim urlTxt = "venta/getAllVentas/" & idSucursal & "/" & ticket & "/" & idTipoPago & "/" & idCajero & "/" & idSucursalCaja & "/" & idTipoTurno & "/" & fechaInicioTxt & "/" & fechaFinTxt & "/" & idProducto & "/" & errorTxt & "/" & token
            Dim ipOrigen = HttpContext.Current.Request.UserHostAddress
            If (ValidateToken(token, True, ipOrigen).Valido = False) Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, urlTxt, "El token es inválido"))
            End If
            ' Si ambas fechas son "-" se usa el default de esta opción: la fecha actual
            If fechaInicioTxt = "-" AndAlso fechaFinTxt = "-" Then
                Dim fechaActual As DateTime
                ' With no dates and no ticket, the range runs from today to tomorrow in Mexico
                ' time. The SQL compares with <= on dates, so sales dated tomorrow also match.
                If ticket = "-" Then
                    ' Si trajo la opción de buscar en ticket en "-", hace el filtro por fecha
                    ' Se filtra por la fecha actual
                    fechaActual = MexicoTime(Now)
                    fechaInicioTxt = fechaActual.ToString("yyyy-MM-dd")
                    fechaActual = MexicoTime(Now)
                    fechaActual = fechaActual.AddDays(1)
                    fechaFinTxt = fechaActual.ToString("yyyy-MM-dd")
                Else
                    ' se filtró la opción de buscar por ticket por lo que se mueve el rango de fechas al rango abierto
                    ' esto para que busque todos los registros con el ticket xxxxxx
                    fechaInicioTxt = "2020-01-01"
                    ' A ticket search with no dates widens the range to the fixed 2020 start
                    ' through tomorrow, so a ticket is found whatever day it was sold.
                    fechaActual = MexicoTime(Now)
                    fechaActual = fechaActual.AddDays(1)
                    fechaFinTxt = fechaActual.ToString("yyyy-MM-dd")
                End If
            End If
            ' The user id comes from the same token and IP that passed validation above.
            Dim idUsuario = ValidateToken(token, True, ipOrigen).IdUsuario
            Try
                Dim parametros As New List(Of SqlParameter)
                ' Se revisa si la opción de sucursal trajo la palabra "ALL", "PLS" o la sucursal 
                Dim querySucursales = String.Empty
                ' Both "-" and "000" mean all branches. The user's comma-separated Sucursales
                ' field then narrows the result, unless it contains "000" or is Nothing, in which
                ' case no branch filter is added. Single throws if the user row is missing, and
                ' that ends in the BadRequest response.
                If idSucursal = "-" Or idSucursal = "000" Then
                    ' Caso SUPER ADMIN: se seleccionó ver todas las sucursales (000)
                    Dim listaSucursales = (From u In _dbEntities.Usuario
                                           Where u.IdUsuario = idUsuario
                                           Select u.Sucursales).Single
                    If Not listaSucursales Is Nothing Then
                        If Not listaSucursales.Split(","c).Contains("000") Then
                            ' Si el usuario NO tiene acceso a todas las sucursales, se cargan solo folios de las sucursales que tiene asignadas
                            querySucursales = " AND v.IdSucursal IN ('x-x'"
                            Dim arrListaSucursales() As String = listaSucursales.Split(",")
                            For Each elemento In arrListaSucursales
                                ' Parameter names are numbered from the running count, so they
                                ' stay unique. For example, three branches give @suc0, @suc1 and
                                ' @suc2.
                                parametros.Add(New SqlParameter("@suc" & parametros.Count, elemento))
                                querySucursales = querySucursales & ",@suc" & (parametros.Count - 1)
                            Next
                            querySucursales = querySucursales & ") "
                        End If
                    End If
                Else
                    ' "PLS" keeps only the active branches of this user whose IdTipoSucursal is
                    ' PLS.
                    If idSucursal = "PLS" Then
                        ' Cuando la opción es cargar las ventas de todas las sucursales PLS
                        Dim controladorSucursal As New SucursalController
                        Dim listaSucursales As List(Of SucursalModel) = controladorSucursal.getAllSucursalesActivas2(idUsuario)
                        Dim listaSucursalesFiltradas = (From s In listaSucursales
                                                        Where s.IdTipoSucursal = "PLS"
                                                        Select s).ToList
                        Dim listaFiltrada As String = ""
                        For Each sucursal In listaSucursalesFiltradas
                            If listaFiltrada.Length > 0 Then
                                listaFiltrada &= ","
                            End If
                            parametros.Add(New SqlParameter("@suc" & parametros.Count, If(sucursal.IdSucursal, String.Empty)))
                            listaFiltrada = listaFiltrada & "@suc" & (parametros.Count - 1)
                        Next
                        querySucursales = " AND v.IdSucursal IN (" & If(listaFiltrada.Length > 0, listaFiltrada, "NULL") & ") "
                    Else
                        ' "C:" marks a criterion. Only the text between the first and second colon
                        ' is used, and it is matched as a substring of each active branch's
                        ' IdConcesion.
                        If idSucursal.Contains("C:") Then
                            ' La idSucursal contiene un Criterio
                            Dim arreglo As String() = idSucursal.Split(":")
                            Dim criterio As String = arreglo(1)

                            ' Cuando la opción es cargar las ventas de todas las sucursales de un criterio
                            Dim sucursalController2 As New SucursalController
                            Dim listaSucursales2 As List(Of SucursalModel) = sucursalController2.getAllSucursalesActivas2(idUsuario)
                            Dim listaSucursalesFiltradas2 = (From s In listaSucursales2
                                                             Where s.IdConcesion.Contains(criterio)
                                                             Select s).ToList
                            Dim listaFiltrada2 As String = ""
                            For Each sucursal In listaSucursalesFiltradas2
                                If listaFiltrada2.Length > 0 Then
                                    listaFiltrada2 &= ","
                                End If
                                parametros.Add(New SqlParameter("@suc" & parametros.Count, If(sucursal.IdSucursal, String.Empty)))
                                listaFiltrada2 = listaFiltrada2 & "@suc" & (parametros.Count - 1)
                            Next
                            querySucursales = " AND v.IdSucursal IN (" & If(listaFiltrada2.Length > 0, listaFiltrada2, "NULL") & ") "
                        Else
                            ' se filtra por la sucursal seleccionada en la pantalla de buscar ventas
                            parametros.Add(New SqlParameter("@idSucursal", idSucursal))
                            querySucursales = " AND v.IdSucursal IN (@idSucursal) "
                        End If
                    End If
                End If
                ' Se revisa si la pantalla trajo algun folio a buscar
                Dim queryTicket = String.Empty
                If Not ticket = "-" Then
                    parametros.Add(New SqlParameter("@ticket", ticket))
                    ' The ticket is matched anywhere inside v.Ticket, so a partial folio returns
                    ' every ticket that contains it.
                    queryTicket = " AND v.Ticket LIKE '%' + @ticket + '%' "
                End If
                ' Se revisa si la pantalla trajo un cajero a buscar
                Dim querycajero = String.Empty
                If Not idCajero = "-" Then
                    parametros.Add(New SqlParameter("@idCajero", idCajero))
                    querycajero = " AND v.cajero = @idCajero "
                End If
                ' Se revisa si la pantalla trajo SIN caja, o una caja especifica para filtrar las ventas
                Dim querySucursalCaja = String.Empty
                ' A register value of 0 means no register filter.
                If Not idSucursalCaja = "0" Then
                    querySucursalCaja = " AND v.IdSucursalCaja = " & idSucursalCaja & " "
                End If
                Dim queryTipoTurno = String.Empty
                If Not idTipoTurno = "-" Then
                    parametros.Add(New SqlParameter("@idTipoTurno", idTipoTurno))
                    queryTipoTurno = " AND ca.idTipoTurno = @idTipoTurno "
                End If
                Dim queryProducto = String.Empty
                ' A product id of 0 or less means no product filter. Otherwise only sales with at
                ' least one line for that product are kept.
                If idProducto > 0 Then
                    queryProducto = " AND v.IdVenta IN (SELECT idVenta FROM ventaProducto WHERE idProducto = '" & idProducto & "') "
                End If
                Dim queryError = String.Empty
                ' "all" and any value other than SAP_DN or SAP_ST add no error filter. SAP_DN
                ' checks the delivery note only for non-platform sales. SAP_ST checks the stock
                ' transfer only for Uber, Rappi or Didi sales.
                If Not errorTxt = "all" Then
                    If errorTxt = "SAP_DN" Then
                        ' Si la venta en el delivery note tiene error pero en stockTransfer no, significa que la venta no es por plataforma
                        ' por lo que debe de revisar el error únicamente cuando esta mal el delivery note
                        queryError = " AND (NOT (v.Uber = 1 OR v.Rappi = 1 OR v.Didi = 1) AND (v.SAPDeliveryNoteDocNum IS NULL))"
                    ElseIf errorTxt = "SAP_ST" Then
                        ' Si la venta es por plataforma, se pide solamente la validación del StockTransfer
                        queryError = " AND ((v.Uber = 1 OR v.Rappi = 1 OR v.Didi = 1) AND (v.SAPStockTransferDocNum IS NULL))"
                    End If
                End If
                ' Both dates are always sent as yyyy-MM-dd text and compared against convert(date,
                ' v.fecha), so the time of day is ignored.
                parametros.Add(New SqlParameter("@fechaInicio", If(fechaInicioTxt, String.Empty)))
                parametros.Add(New SqlParameter("@fechaFin", If(fechaFinTxt, String.Empty)))
                ' serie de if para determinar qué mostrar o esconder en el query
                Dim sqlTxt As String = "SELECT v.IdVenta,
                                    v.fecha as Fecha, 
	                                v.IdSucursal, suc.IdAlmacen + ' - ' + suc.Nombre as SucursalTxt, 
                                    v.Cajero, u.Nombre as CajeroTxt, ca.IdTipoTurno,
                                    v.IdSucursalCaja, sc.Nombre as SucursalCajaTxt,
	                                v.IdStatus, st.nombre as StatusTxt,
                                    v.Ticket, v.Total, v.Facturado, v.IdStatusFactura,
                                    v.Uber, v.Rappi, v.Didi, v.Vale, v.PedidoPlataforma,
                                    v.SAPDeliveryNoteDocNum, v.SAPInvoiceDocNum, v.SAPIncomingPaymentDocNum, 
                                    v.SAPStockTransferDocNum,
                                    v.PuntosAcumulados, v.PuntosCanjeados, v.FolioUsuarioWeb, uWeb.Nombre as NombreUsuarioWeb,
                                    ISNULL(v.Sync, 0) as Sync
                                FROM venta v
                                    JOIN Status st ON v.IdStatus = st.IdStatus
	                                JOIN Sucursal suc ON v.IdSucursal = suc.IdSucursal 
                                    JOIN cajaApertura ca ON ca.IdCajaApertura = v.IdCajaApertura
                                    LEFT JOIN SucursalCaja sc ON v.IdSucursalCaja = sc.IdSucursalCaja
                                    LEFT JOIN Usuario u ON v.cajero = u.usuario
                                    LEFT JOIN UsuarioWeb uWeb ON v.FolioUsuarioWeb = uWeb.Folio
                                WHERE v.fecha > '2020-01-01' -- Trae inventarios del 2020 para adelante
                                    " & querySucursales & " " & queryTicket & " " & querycajero & " " & querySucursalCaja & " " & queryTipoTurno & " " & queryProducto & " " & queryError &
                                    IIf(Not fechaInicioTxt = "-", " AND convert(date, v.fecha) >= @fechaInicio ", "") &
                                    IIf(Not fechaFinTxt = "-", " AND convert(date, v.fecha) <= @fechaFin ", "") & "
                                ORDER BY v.fecha DESC, suc.Orden, v.IdVenta DESC"
                ' Each returned sale then runs its own invoice, payment and promotion queries, so
                ' the cost grows with the number of rows.
                Dim listaVentas As List(Of VentaTicketModel) = _dbEntities.Database.SqlQuery(Of VentaTicketModel)(sqlTxt, parametros.ToArray()).ToList()
                For Each venta In listaVentas
                    venta.FechaTxt = DateToWebApp(venta.Fecha)
                    venta.FechaTxt2 = FechaHoraMayusculasMinusculas(venta.Fecha)
                    ' Se obtiene el ultimo status del documento
                    Dim facturaEncontrada As Factura = (From f In _dbEntities.FacturaVenta _
                        Where f.Ticket = venta.Ticket _
                        And f.Factura.IdStatus <> "ERR" _
                        Order By f.IdFactura Descending _
                        Select f.Factura).FirstOrDefault
                    If facturaEncontrada Is Nothing Then
                        ' Si no se encuentra ninguna
                        venta.Facturado = False
                        venta.IdStatusFactura = "PEN"
                    ElseIf facturaEncontrada.IdStatus = "A" Then
                        ' Cuando se encuentra en status APLICADO
                        venta.Facturado = True
                        venta.IdStatusFactura = "A"
                        venta.IdFactura = facturaEncontrada.IdFactura
                        venta.IdTipoFactura = facturaEncontrada.IdTipoFactura
                    ElseIf facturaEncontrada.IdStatus = "CAN" Then
                        ' Cuando se encuentra en status CANCELADO
                        venta.Facturado = False
                        venta.IdStatusFactura = "CAN"
                    End If

                    ' Se obtiene el tipo del pago de la venta
                    Dim ventaPagoList As List(Of VentaPago) = (From p In _dbEntities.VentaPago Where p.IdVenta = venta.IdVenta Order By p.Monto Descending Select p).ToList
                    ' A sale with no payment rows is shown as SinPago with "-" as its text.
                    If ventaPagoList.Count = 0 Then
                        ' Si no trae ningún pago
                        venta.IdTipoPago = "SinPago"
                        venta.TipoPagoTxt = "-"
                    ElseIf ventaPagoList.Count = 1 Then
                        ' Si trajo un solo pago, este es el tipo de pago
                        venta.IdTipoPago = ventaPagoList(0).IdTipoPago
                        venta.TipoPagoTxt = ventaPagoList(0).TipoPago.Nombre
                        'Si trajo mas de un pago es un tipo de pago MIXTO
                    ElseIf ventaPagoList.Count > 1 Then
                        venta.IdTipoPago = "Mixto"
                        venta.TipoPagoTxt = "Pago Mixto"
                    End If
                    ' Se revisa si tiene promociones
                    Dim promociones As List(Of Integer?) = (From vp In _dbEntities.VentaProducto
                                                            Where vp.IdVenta = venta.IdVenta And vp.IdPromocion IsNot Nothing
                                                            Select vp.IdPromocion).Distinct.ToList
                    ' PromocionTxt starts as Nothing, so the first name gets no leading comma.
                    ' Distinct keeps a promotion used on several lines from being listed twice.
                    For Each promo In promociones
                        ' Se obtiene el nombre de la promocion
                        If Not venta.PromocionTxt Is Nothing Then
                            venta.PromocionTxt &= ", "
                        End If
                        ' If a promotion id has no matching row, FirstOrDefault returns Nothing
                        ' and only the separator is added.
                        venta.PromocionTxt &= (From p In _dbEntities.Promocion Where p.IdPromocion = promo Select p.Nombre).FirstOrDefault
                    Next
                Next
                ' Payment type can only be filtered here, after the loop, because IdTipoPago is
                ' worked out per sale and is not a column in the query. "SinPago" and "Mixto" are
                ' also valid filter values. A filtered list is re-sorted by Ticket descending
                ' instead of by date.
                If Not idTipoPago = "-" And Not idTipoPago = "all" Then
                    ' Sólo filtra si la opción del query se trajo con un tipo de pago ESPECIFICO
                    listaVentas = (From a In listaVentas Where a.IdTipoPago = idTipoPago Order By a.Ticket Descending Select a).ToList
                End If
                Return Request.CreateResponse(HttpStatusCode.OK, listaVentas)
            Catch ex As Exception
                ' Any failure, including the user lookup or a SQL error, is returned as 400 with
                ' the full exception text and the request URL.
                Return Request.CreateResponse(HttpStatusCode.BadRequest, CreateError(HttpStatusCode.BadRequest, urlTxt, ex.ToString))
            End Try
        End Function

    End Class
End Namespace
