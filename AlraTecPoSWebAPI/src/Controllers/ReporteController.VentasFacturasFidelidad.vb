Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Web
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers
    Partial Public Class ReporteController
        Inherits ApiController

        ' The routes of the reports getAllReportes lists whose workbooks the Do*Excel methods fill,
        ' written as their siblings reportes/ventas/002 and 005: dates as yyyyMMdd, and idSucursal
        ' a branch, "000" (the user's branches), "PLS" or "C:<concession>".

        <HttpGet>
        <Route("reportes/ventas/001/{idSucursal}/{fechaInicialTxt}/{fechaFinalTxt}")>
        Public Function ventas001(<FromUri> idSucursal As String, <FromUri> fechaInicialTxt As String, <FromUri> fechaFinalTxt As String) As HttpResponseMessage
            ' Single throws when the branch id matches no row or more than one, so an unknown
            ' branch fails before any query on sales runs. This route takes the branch as given
            ' and has no user id, so it does not go through sucursalesReporte.
            Dim suc = _dbEntities.Sucursal.Where(Function(s) s.IdSucursal = idSucursal).Single
            Dim fechaInicial = DateFromWebApp(fechaInicialTxt), fechaFinal = DateFromWebApp(fechaFinalTxt)
            ' The one-branch list feeds lineasReporte, whose query is still unexecuted here.
            ' partidasReporte then orders, projects and runs it, and adds each line's payment
            ' types and invoice.
            Dim allProductos = partidasReporte(lineasReporte({idSucursal}.ToList, fechaInicial, fechaFinal))
            ' All data is loaded before excelReporte is called, so a failing query throws before
            ' any file exists in ~/tmp. The lambda only receives the path that excelReporte builds
            ' and writes the workbook there.
            Return excelReporte("VentasPorFechas", fechaInicial, fechaFinal, Sub(path) ventas001DoExcel(path, suc, fechaInicial, fechaFinal, allProductos))
        End Function

        ''' <summary>
        ''' Always covers every active branch of the user, which is why the route has no branch
        ''' segment.
        ''' </summary>
        <HttpGet>
        <Route("reportes/ventas/004/{idUsuario}/{fechaInicialTxt}/{fechaFinalTxt}")>
        Public Function ventas004(<FromUri> idUsuario As Integer, <FromUri> fechaInicialTxt As String, <FromUri> fechaFinalTxt As String) As HttpResponseMessage
            Dim sucursalTxt As String = ""
            ' Passing "000" makes sucursalesReporte return every active branch of the user,
            ' leaving out the "000" entry itself.
            Dim allSucursales = sucursalesReporte("000", idUsuario, sucursalTxt)
            Dim fechaInicial = DateFromWebApp(fechaInicialTxt), fechaFinal = DateFromWebApp(fechaFinalTxt)
            ' hasta is the day after fechaFinal, and the query keeps Fecha < hasta, so the whole
            ' last day counts. If fechaFinal is midnight of day D, a sale at 23:59 on D is
            ' included and one at 00:00 on D+1 is not.
            Dim hasta = fechaFinal.AddDays(1)
            ' Cancelled sales ("CAN") are left out. Ordering by branch and then time keeps each
            ' branch's tickets together in the sheet. Each platform column holds the sale's whole
            ' Total when that flag is set, and 0 otherwise.
            Dim allVentas = (From v In _dbEntities.Venta
                             Where allSucursales.Contains(v.IdSucursal) And v.IdStatus <> "CAN" And v.Fecha >= fechaInicial And v.Fecha < hasta
                             Order By v.IdSucursal, v.Fecha
                             Select New VentaReporteModel With {
                                 .IdVenta = v.IdVenta, .SucursalTxt = v.Sucursal.IdAlmacen & " - " & v.Sucursal.Nombre, .CajeroTxt = v.Cajero,
                                 .Fecha = v.Fecha, .Ticket = v.Ticket, .DescuentoMontoTotal = v.DescuentoMonto,
                                 .SubtotalAntesDeImpuestos = v.SubtotalAntesDeImpuestos, .IEPSMonto = v.IEPSMonto, .IVAMonto = v.IVAMonto, .Total = v.Total,
                                 .Uber = If(v.Uber, v.Total, 0), .Didi = If(v.Didi, v.Total, 0), .Rappi = If(v.Rappi, v.Total, 0)}).ToList
            ' The ids are loaded into a list so the next three queries can use Contains over them.
            ' Payments, promotions and invoices are then each read in one round trip rather than
            ' one per sale.
            Dim ids = allVentas.Select(Function(v) v.IdVenta).ToList
            Dim pagos = _dbEntities.VentaPago.Where(Function(p) ids.Contains(p.IdVenta)).ToList
            Dim promociones = _dbEntities.VentaProducto.Where(Function(p) ids.Contains(p.IdVenta) And p.IdPromocion IsNot Nothing).Select(Function(p) New With {p.IdVenta, p.Promocion.Nombre}).ToList
            Dim facturas = facturasDeVentas(ids)
            For Each v In allVentas
                Dim idVenta = v.IdVenta
                ' The sums run in memory over the loaded payments, and a type with no payment sums
                ' to 0. For example, EFE 100, EFE 50 and TC 20 give Efectivo 150, TC 20 and TD 0.
                ' Payments of any other type land in none of the three columns.
                v.Efectivo = pagos.Where(Function(p) p.IdVenta = idVenta And p.IdTipoPago = "EFE").Sum(Function(p) p.Monto)
                v.TD = pagos.Where(Function(p) p.IdVenta = idVenta And p.IdTipoPago = "TD").Sum(Function(p) p.Monto)
                v.TC = pagos.Where(Function(p) p.IdVenta = idVenta And p.IdTipoPago = "TC").Sum(Function(p) p.Monto)
                ' Distinct lists a promotion once even when it was applied to several lines of the
                ' ticket. A ticket without promotions gets an empty string.
                v.PromocionTxt = String.Join(", ", promociones.Where(Function(p) p.IdVenta = idVenta).Select(Function(p) p.Nombre).Distinct)
                ' A sale without an invoice in force keeps IdFactura as Nothing.
                v.IdFactura = If(facturas.ContainsKey(idVenta), facturas(idVenta), Nothing)
            Next
            Return excelReporte("VentasPorTicketPorSucursal", fechaInicial, fechaFinal, Sub(path) ventas004DoExcel(path, fechaInicial, fechaFinal, allVentas, allSucursales))
        End Function

        ''' <summary>
        ''' Quantities sold per category over the chosen branches. Only Cantidad is summed, and no
        ''' amounts.
        ''' </summary>
        <HttpGet>
        <Route("reportes/ventas/006/{idSucursal}/{fechaInicialTxt}/{fechaFinalTxt}/{idUsuario}")>
        Public Function ventas006(<FromUri> idSucursal As String, <FromUri> fechaInicialTxt As String, <FromUri> fechaFinalTxt As String, <FromUri> idUsuario As Integer) As HttpResponseMessage
            Dim sucursalTxt As String = ""
            ' sucursalesReporte fills sucursalTxt through ByRef, and that text becomes the
            ' workbook's heading.
            Dim allSucursales = sucursalesReporte(idSucursal, idUsuario, sucursalTxt)
            Dim fechaInicial = DateFromWebApp(fechaInicialTxt), fechaFinal = DateFromWebApp(fechaFinalTxt)
            ' The query is still unexecuted, so grouping and summing run in the database. Orden
            ' and Nombre are both in the key, so the rows can follow the categories' own order
            ' while the sheet shows the name.
            Dim allCategorias = lineasReporte(allSucursales, fechaInicial, fechaFinal).
                GroupBy(Function(p) New With {Key p.Producto.Categoria.Orden, Key p.Producto.Categoria.Nombre}).OrderBy(Function(g) g.Key.Orden).
                Select(Function(g) New VentaReporteModel With {.CategoriaTxt = g.Key.Nombre, .Cantidad = g.Sum(Function(p) p.Cantidad)}).ToList
            Return excelReporte("VentasPorCategoria", fechaInicial, fechaFinal, Sub(path) ventas006DoExcel(path, sucursalTxt, fechaInicial, fechaFinal, allCategorias))
        End Function

        <HttpGet>
        <Route("reportes/ventas/007/{idSucursal}/{fechaInicialTxt}/{fechaFinalTxt}/{idUsuario}")>
        Public Function ventas007(<FromUri> idSucursal As String, <FromUri> fechaInicialTxt As String, <FromUri> fechaFinalTxt As String, <FromUri> idUsuario As Integer) As HttpResponseMessage
            Dim sucursalTxt As String = ""
            Dim allSucursales = sucursalesReporte(idSucursal, idUsuario, sucursalTxt)
            Dim fechaInicial = DateFromWebApp(fechaInicialTxt), fechaFinal = DateFromWebApp(fechaFinalTxt)
            ' Grouped by the segment's name and sorted by that name alphabetically. Only
            ' quantities are summed.
            Dim allSegmentos = lineasReporte(allSucursales, fechaInicial, fechaFinal).
                GroupBy(Function(p) p.Producto.TipoSegmento.Nombre).OrderBy(Function(g) g.Key).
                Select(Function(g) New VentaReporteModel With {.SegmentoTxt = g.Key, .Cantidad = g.Sum(Function(p) p.Cantidad)}).ToList
            Return excelReporte("VentasPorSegmento", fechaInicial, fechaFinal, Sub(path) ventas007DoExcel(path, sucursalTxt, fechaInicial, fechaFinal, allSegmentos))
        End Function

        ''' <summary>
        ''' The lines a promotion discounted; a promotion that moves stock to a warehouse
        ''' (IdAlmacenTraspaso) gets the workbook with the transfer columns.
        ''' </summary>
        <HttpGet>
        <Route("reportes/ventas/008/{idSucursal}/{idPromocion}/{fechaInicialTxt}/{fechaFinalTxt}/{idUsuario}")>
        Public Function ventas008(<FromUri> idSucursal As String, <FromUri> idPromocion As Integer, <FromUri> fechaInicialTxt As String, <FromUri> fechaFinalTxt As String, <FromUri> idUsuario As Integer) As HttpResponseMessage
            Dim sucursalTxt As String = ""
            Dim allSucursales = sucursalesReporte(idSucursal, idUsuario, sucursalTxt)
            Dim fechaInicial = DateFromWebApp(fechaInicialTxt), fechaFinal = DateFromWebApp(fechaFinalTxt)
            ' Single throws for an unknown promotion id before any lines are read.
            Dim promo = _dbEntities.Promocion.Where(Function(p) p.IdPromocion = idPromocion).Single
            ' The filter is added to the query before it runs, so only lines that carry this
            ' promotion are loaded.
            Dim allProductos = partidasReporte(lineasReporte(allSucursales, fechaInicial, fechaFinal).Where(Function(p) p.IdPromocion = idPromocion))
            If promo.IdAlmacenTraspaso IsNot Nothing Then
                Return excelReporte("VentasPorPromocionTraspaso", fechaInicial, fechaFinal, Sub(path) ventas008TraspasoDoExcel(path, sucursalTxt, promo, fechaInicial, fechaFinal, allProductos))
            End If
            Return excelReporte("VentasPorPromocion", fechaInicial, fechaFinal, Sub(path) ventas008DoExcel(path, sucursalTxt, promo, fechaInicial, fechaFinal, allProductos))
        End Function

        ''' <summary>
        ''' Every invoice of the branches between the dates except failed ones ("ERR"). Unlike
        ''' facturasDeVentas, cancelled invoices are kept here.
        ''' </summary>
        <HttpGet>
        <Route("reportes/facturas/002/{idSucursal}/{fechaInicialTxt}/{fechaFinalTxt}/{idUsuario}")>
        Public Function facturas002(<FromUri> idSucursal As String, <FromUri> fechaInicialTxt As String, <FromUri> fechaFinalTxt As String, <FromUri> idUsuario As Integer) As HttpResponseMessage
            Dim sucursalTxt As String = ""
            Dim allSucursales = sucursalesReporte(idSucursal, idUsuario, sucursalTxt)
            Dim fechaInicial = DateFromWebApp(fechaInicialTxt), fechaFinal = DateFromWebApp(fechaFinalTxt)
            Dim hasta = fechaFinal.AddDays(1)
            ' Ordering by IdFactura after Fecha fixes the order of invoices that share the same
            ' timestamp.
            Dim allFacturas = (From f In _dbEntities.Factura
                               Where allSucursales.Contains(f.IdSucursal) And f.IdStatus <> "ERR" And f.Fecha >= fechaInicial And f.Fecha < hasta
                               Order By f.Fecha, f.IdFactura
                               Select New FacturaReporteModel With {
                                   .Fecha = f.Fecha, .IdFactura = f.IdFactura, .TipoFacturaTxt = f.TipoFactura.Nombre, .TipoPagoTxt = f.TipoPago.Nombre,
                                   .StatusTxt = f.Status.Nombre, .ReceptorRazonSocial = f.ReceptorRazonSocial, .Subtotal = f.SubTotal, .Descuento = f.Descuento,
                                   .IVAImporte = f.IVAImporte, .IEPSImporte = f.IEPSImporte, .Total = f.Total}).ToList
            Return excelReporte("FacturasImpresion", fechaInicial, fechaFinal, Sub(path) facturas002DoExcel(path, sucursalTxt, fechaInicial, fechaFinal, allFacturas))
        End Function

        ''' <summary>The lines of the sales of the invoices cancelled between the dates.</summary>
        <HttpGet>
        <Route("reportes/facturas/003/{idSucursal}/{fechaInicialTxt}/{fechaFinalTxt}/{idUsuario}")>
        Public Function facturas003(<FromUri> idSucursal As String, <FromUri> fechaInicialTxt As String, <FromUri> fechaFinalTxt As String, <FromUri> idUsuario As Integer) As HttpResponseMessage
            Dim sucursalTxt As String = ""
            Dim allSucursales = sucursalesReporte(idSucursal, idUsuario, sucursalTxt)
            Dim fechaInicial = DateFromWebApp(fechaInicialTxt), fechaFinal = DateFromWebApp(fechaFinalTxt)
            Dim hasta = fechaFinal.AddDays(1)
            ' The join gives one row per line of each sale an invoice covers. An invoice over two
            ' sales of three lines each yields six rows. Branch, status "CAN" and the dates are
            ' checked on the invoice, not on the sale.
            Dim allProductos = (From fv In _dbEntities.FacturaVenta
                                Join p In _dbEntities.VentaProducto On p.IdVenta Equals fv.IdVenta
                                Where allSucursales.Contains(fv.Factura.IdSucursal) And fv.Factura.IdStatus = "CAN" And fv.Factura.Fecha >= fechaInicial And fv.Factura.Fecha < hasta
                                Order By fv.Factura.Fecha, fv.IdFactura, p.Venta.Ticket, p.NumeroPartida
                                Select New FacturaReporteModel With {
                                    .Fecha = fv.Factura.Fecha, .IdFactura = fv.IdFactura, .UUID = fv.Factura.UUID, .RFCCliente = fv.Factura.ReceptorRFC,
                                    .RazonSocialCliente = fv.Factura.ReceptorRazonSocial, .Ticket = p.Venta.Ticket, .TipoPagoTxt = fv.Factura.TipoPago.Nombre,
                                    .CodigoProducto = p.CodigoProducto, .ProductoTxt = p.Producto.Nombre, .Cantidad = p.Cantidad, .PrecioPublico = p.PrecioPublico,
                                    .PromocionTxt = p.Promocion.Nombre, .DescuentoPorcentaje = p.DescuentoPorcentaje, .DescuentoMontoTotal = p.DescuentoMontoTotal,
                                    .SubtotalAntesDeImpuestos = p.SubtotalAntesDeImpuestos, .IEPSMonto = p.IEPSMonto, .IVAMonto = p.IVAMonto, .Subtotal = p.Subtotal}).ToList
            Return excelReporte("FacturasCanceladas", fechaInicial, fechaFinal, Sub(path) facturas003DoExcel(path, sucursalTxt, fechaInicial, fechaFinal, allProductos))
        End Function

        ''' <summary>
        ''' Lists the lines on which points were earned.
        ''' </summary>
        <HttpGet>
        <Route("reportes/fidelidad/001/{idSucursal}/{fechaInicialTxt}/{fechaFinalTxt}/{idUsuario}")>
        Public Function fidelidad001(<FromUri> idSucursal As String, <FromUri> fechaInicialTxt As String, <FromUri> fechaFinalTxt As String, <FromUri> idUsuario As Integer) As HttpResponseMessage
            Dim sucursalTxt As String = ""
            Dim allSucursales = sucursalesReporte(idSucursal, idUsuario, sucursalTxt)
            Dim fechaInicial = DateFromWebApp(fechaInicialTxt), fechaFinal = DateFromWebApp(fechaFinalTxt)
            ' puntosReporte has already turned null points into 0, so rows without earned points
            ' drop out here. This filter runs in memory over the full loaded list.
            Dim allProductos = puntosReporte(allSucursales, fechaInicial, fechaFinal).Where(Function(p) p.PuntosAcumulados > 0).ToList
            Return excelReporte("Fidelidad.PuntosOtorgados", fechaInicial, fechaFinal, Sub(path) puntosOtorgadosPorFechaSucursalDoExcel(path, sucursalTxt, fechaInicial, fechaFinal, allProductos))
        End Function

        <HttpGet>
        <Route("reportes/fidelidad/002/{idSucursal}/{fechaInicialTxt}/{fechaFinalTxt}/{idUsuario}")>
        Public Function fidelidad002(<FromUri> idSucursal As String, <FromUri> fechaInicialTxt As String, <FromUri> fechaFinalTxt As String, <FromUri> idUsuario As Integer) As HttpResponseMessage
            Dim sucursalTxt As String = ""
            Dim allSucursales = sucursalesReporte(idSucursal, idUsuario, sucursalTxt)
            Dim fechaInicial = DateFromWebApp(fechaInicialTxt), fechaFinal = DateFromWebApp(fechaFinalTxt)
            ' The same rows as fidelidad001, but kept when points were redeemed rather than
            ' earned.
            Dim allProductos = puntosReporte(allSucursales, fechaInicial, fechaFinal).Where(Function(p) p.PuntosCanjeados > 0).ToList
            Return excelReporte("Fidelidad.ProductosCanjeados", fechaInicial, fechaFinal, Sub(path) productosCanjeadosPorFechaSucursalDoExcel(path, sucursalTxt, fechaInicial, fechaFinal, allProductos))
        End Function

        ''' <summary>
        ''' The branches of idSucursal as reportes/ventas/005 reads it, and their name for the
        ''' workbook's heading.
        ''' </summary>
        Private Function sucursalesReporte(idSucursal As String, idUsuario As Integer, ByRef sucursalTxt As String) As List(Of String)
            ' The "000" entry is removed from the user's active branches so it never reaches a
            ' query as a real branch id. Every list below except the single-branch case is drawn
            ' from these.
            Dim activas = New SucursalController().getAllSucursalesActivas2(idUsuario).Where(Function(s) s.IdSucursal <> "000").ToList
            If idSucursal = "000" Then
                ' For "000" the heading lists the names of all the user's active branches,
                ' separated by commas.
                sucursalTxt = String.Join(", ", activas.Select(Function(s) s.Nombre))
                Return activas.Select(Function(s) s.IdSucursal).ToList
            ElseIf idSucursal = "PLS" Then
                sucursalTxt = "Sucursales PLS"
                Return activas.Where(Function(s) s.IdTipoSucursal = "PLS").Select(Function(s) s.IdSucursal).ToList
            ElseIf idSucursal.Contains("C:") Then
                Dim idConcesion = idSucursal.Split(":")(1)
                sucursalTxt = _dbEntities.Concesion.Where(Function(c) c.IdConcesion = idConcesion).Select(Function(c) c.Nombre).SingleOrDefault
                Return activas.Where(Function(s) s.IdConcesion = idConcesion).Select(Function(s) s.IdSucursal).ToList
            End If
            ' Any other value is taken as one branch id, whether or not it is among the user's
            ' active branches. The heading is "IdAlmacen - Nombre", or the raw id when no branch
            ' matches.
            sucursalTxt = If(_dbEntities.Sucursal.Where(Function(s) s.IdSucursal = idSucursal).Select(Function(s) s.IdAlmacen & " - " & s.Nombre).SingleOrDefault, idSucursal)
            Return New List(Of String) From {idSucursal}
        End Function

        ''' <summary>The lines of the sales not cancelled of the branches from the first day through the last.</summary>
        Private Function lineasReporte(allSucursales As List(Of String), fechaInicial As Date, fechaFinal As Date) As IQueryable(Of VentaProducto)
            ' The same inclusive last day as the other reports: Fecha < fechaFinal + 1 day.
            Dim hasta = fechaFinal.AddDays(1)
            ' Returned as an unexecuted IQueryable, so callers can add Where or GroupBy and have
            ' them run in the database.
            Return _dbEntities.VentaProducto.Where(Function(p) allSucursales.Contains(p.Venta.IdSucursal) And p.Venta.IdStatus <> "CAN" And p.Venta.Fecha >= fechaInicial And p.Venta.Fecha < hasta)
        End Function

        ''' <summary>The lines in sale order, each with its sale's payment types and invoice.</summary>
        Private Function partidasReporte(lineas As IQueryable(Of VentaProducto)) As List(Of VentaReporteModel)
            ' Ordering by date, then ticket, then line number keeps each ticket's lines together
            ' and in the order they were entered.
            Dim allProductos = lineas.OrderBy(Function(p) p.Venta.Fecha).ThenBy(Function(p) p.Venta.Ticket).ThenBy(Function(p) p.NumeroPartida).
                Select(Function(p) New VentaReporteModel With {
                    .IdVenta = p.IdVenta, .Fecha = p.Venta.Fecha, .Ticket = p.Venta.Ticket, .CodigoProducto = p.CodigoProducto, .ProductoTxt = p.Producto.Nombre,
                    .Cantidad = p.Cantidad, .PrecioPublico = p.PrecioPublico, .PromocionTxt = p.Promocion.Nombre, .DescuentoPorcentaje = p.DescuentoPorcentaje,
                    .DescuentoMontoTotal = p.DescuentoMontoTotal, .SubtotalAntesDeImpuestos = p.SubtotalAntesDeImpuestos, .IEPSMonto = p.IEPSMonto,
                    .IVAMonto = p.IVAMonto, .Subtotal = p.Subtotal, .SAPStockTransferDocNum = p.SAPStockTransferDocNum, .IdAlmacenTraspaso = p.IdAlmacenTraspaso}).ToList
            ' Distinct is needed because a sale with several lines appears once per line.
            Dim ids = allProductos.Select(Function(p) p.IdVenta).Distinct.ToList
            Dim pagos = _dbEntities.VentaPago.Where(Function(p) ids.Contains(p.IdVenta)).Select(Function(p) New With {p.IdVenta, p.TipoPago.Nombre}).ToList
            Dim facturas = facturasDeVentas(ids)
            For Each p In allProductos
                Dim idVenta = p.IdVenta
                ' A sale paid twice with one type and once with another shows two names, each
                ' once. A sale with no payments gets an empty string.
                p.TipoPagoTxt = String.Join(", ", pagos.Where(Function(t) t.IdVenta = idVenta).Select(Function(t) t.Nombre).Distinct)
                p.IdFactura = If(facturas.ContainsKey(idVenta), facturas(idVenta), Nothing)
            Next
            Return allProductos
        End Function

        ''' <summary>The invoice in force (not cancelled nor failed) of each of the sales that has one.</summary>
        Private Function facturasDeVentas(ids As List(Of Integer)) As Dictionary(Of Integer, String)
            ' Cancelled and failed invoices are excluded. Grouping happens in memory after ToList,
            ' so a sale linked to several invoices in force does not make ToDictionary throw.
            ' Instead the first invoice of its group is kept.
            Return _dbEntities.FacturaVenta.Where(Function(fv) ids.Contains(fv.IdVenta) And fv.Factura.IdStatus <> "CAN" And fv.Factura.IdStatus <> "ERR").
                Select(Function(fv) New With {fv.IdVenta, fv.IdFactura}).ToList.
                GroupBy(Function(fv) fv.IdVenta).ToDictionary(Function(g) g.Key, Function(g) g.First.IdFactura)
        End Function

        ''' <summary>The points given and redeemed in the branches from the first day through the last.</summary>
        Private Function puntosReporte(allSucursales As List(Of String), fechaInicial As Date, fechaFinal As Date) As List(Of VentaReporteModel)
            ' Date window as in lineasReporte: the whole last day is included.
            Dim hasta = fechaFinal.AddDays(1)
            ' The If(…, 0) coalescing turns null points and null category order into 0, so the
            ' callers' > 0 filters and any sort by OrdenCategoria never meet Nothing.
            Return (From vp In _dbEntities.VentaPuntos
                    Where allSucursales.Contains(vp.IdSucursal) And vp.Fecha >= fechaInicial And vp.Fecha < hasta
                    Order By vp.Fecha, vp.Ticket
                    Select New VentaReporteModel With {
                        .Fecha = vp.Fecha, .SucursalTxt = vp.Sucursal.Nombre, .Ticket = vp.Ticket, .IdCategoria = vp.Producto.IdCategoria,
                        .CategoriaTxt = vp.Producto.Categoria.Nombre, .OrdenCategoria = If(vp.Producto.Categoria.Orden, 0), .CodigoProducto = vp.CodigoProducto,
                        .ProductoTxt = vp.Producto.Nombre, .UsuarioWeb = vp.FolioUsuarioWeb,
                        .PuntosAcumulados = If(vp.PuntosAcumulados, 0), .PuntosCanjeados = If(vp.PuntosCanjeados, 0)}).ToList
        End Function

        ''' <summary>Fills the workbook in ~/tmp with llenar and answers it as the siblings do.</summary>
        Private Function excelReporte(nombre As String, fechaInicial As Date, fechaFinal As Date, llenar As Action(Of String)) As HttpResponseMessage
            ' The download name is the report name, both dates and the current time to the second.
            ' VentasPorCategoria, for example, becomes
            ' "VentasPorCategoria.<start>-<end>.<now>.xlsx".
            Dim fileName = nombre & "." & fechaInicial.ToString("yyyyMMdd") & "-" & fechaFinal.ToString("yyyyMMdd") & "." & Now.ToString("yyyyMMddHHmmss") & ".xlsx"
            ' The GUID prefix exists only on disk. It keeps two requests for the same report in
            ' the same second from writing the same file, and the client never sees it.
            Dim path = HttpContext.Current.Server.MapPath("~/tmp/" & System.Guid.NewGuid().ToString("N") & "." & fileName)
            ' llenar must finish writing the workbook at path before the file is opened below.
            llenar(path)
            ' DeleteOnClose removes the temporary file once the response stream is disposed after
            ' sending. Nothing else cleans ~/tmp for these reports.
            Dim result As New HttpResponseMessage(HttpStatusCode.OK) With {.Content = New StreamContent(New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read, 4096, FileOptions.DeleteOnClose))}
            result.Content.Headers.ContentType = New MediaTypeHeaderValue("application/vnd.openxmlformats-officedocument.spreadsheetml.sheet")
            result.Content.Headers.Add("content-disposition", "attachment; filename=" & fileName)
            Return result
        End Function

    End Class
End Namespace
