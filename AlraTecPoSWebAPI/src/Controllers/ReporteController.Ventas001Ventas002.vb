Imports System.Data.Entity
Imports System.Data.SqlClient
Imports System.IO
Imports System.Linq.Expressions
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Web
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports OfficeOpenXml
Imports OfficeOpenXml.Style
Imports SKIA.FuncionesComunes.v14

Namespace Controllers
    Partial Public Class ReporteController
        Inherits ApiController

        ''' <summary>
        ''' Copies the sales-by-date template to path, writes the branch in E4 and the date range in
        ''' E5, then writes one row per sale line from row 9 down. The totals go two rows below the
        ''' last data row. With 3 items, rows 9–11 hold data, renglon ends at 12 and the totals land
        ''' in row 14.
        ''' </summary>
        Private Sub ventas001DoExcel(path As String, suc As Sucursal, fechaInicial As Date, fechaFinal As Date, allProductos As List(Of VentaReporteModel))
            Dim templateFile As String = HttpContext.Current.Server.MapPath("~/templates/VentasPorFechas.v01.xlsx")
            ' Any old file at path is deleted first, and Copy also overwrites, so every call
            ' starts from a fresh copy of the template.
            If File.Exists(path) Then
                File.Delete(path)
            End If
            File.Copy(templateFile, path, True)
            ' Save has to run inside this Using block, because the package is disposed when the
            ' block ends.
            Using package = New ExcelPackage(New FileInfo(path))
            Dim ws As ExcelWorksheet = package.Workbook.Worksheets(1)
            ws.Cells("E4").Value = suc.IdAlmacen & " - " & suc.Nombre
            ' Both dates use the same shape: the capitalised short weekday, a comma, then the
            ' FechaMayusculasMinusculas text, joined by " al ".
            ws.Cells("E5").Value = "Fechas:  del " & Texto.MayusculaPrimerLetra(Convert.ToDateTime(fechaInicial).ToString("ddd")) & ", " & FechaMayusculasMinusculas(fechaInicial) & " al " & Texto.MayusculaPrimerLetra(Convert.ToDateTime(fechaFinal).ToString("ddd")) & ", " & FechaMayusculasMinusculas(fechaFinal)
            Dim renglon As Integer = 9

            For Each item In allProductos
                ' InsertRow pushes the template's style row down to renglon + 1, and its A:Z
                ' formatting is copied back up, so the style row always sits just below the last
                ' item.
                ws.InsertRow(renglon, 1)
                ws.Cells("A" & (renglon + 1) & ":Z" & (renglon + 1)).Copy(ws.Cells("A" & renglon & ":Z" & renglon))

                ws.Cells(renglon, 2).Value = FechaHoraMayusculasMinusculas(item.Fecha)
                ws.Cells(renglon, 3).Value = item.Ticket
                ws.Cells(renglon, 4).Value = item.IdFactura
                ws.Cells(renglon, 5).Value = item.TipoPagoTxt
                ws.Cells(renglon, 6).Value = item.CodigoProducto
                ws.Cells(renglon, 7).Value = item.ProductoTxt
                ws.Cells(renglon, 8).Value = item.Cantidad
                ws.Cells(renglon, 9).Value = item.PrecioPublico
                ws.Cells(renglon, 10).Value = item.PromocionTxt
                ' DescuentoPorcentaje holds a whole percentage, so it is divided by 100 before it
                ' is written; 15 becomes 0.15.
                ws.Cells(renglon, 11).Value = item.DescuentoPorcentaje / 100
                ws.Cells(renglon, 12).Value = item.DescuentoMontoTotal
                ws.Cells(renglon, 13).Value = item.SubtotalAntesDeImpuestos
                ws.Cells(renglon, 14).Value = item.IEPSMonto
                ws.Cells(renglon, 15).Value = item.IVAMonto
                ws.Cells(renglon, 16).Value = item.Subtotal

                renglon += 1
            Next

            ' The totals are plain sums of the lists, so an empty list leaves renglon at 9 and
            ' writes zeros into row 11. Columns 9 to 11 (price, promotion and discount percent)
            ' get no total.
            ws.Cells(renglon + 2, 8).Value = allProductos.Select(Function(a) a.Cantidad).Sum
            ws.Cells(renglon + 2, 12).Value = allProductos.Select(Function(a) a.DescuentoMontoTotal).Sum
            ws.Cells(renglon + 2, 13).Value = allProductos.Select(Function(a) a.SubtotalAntesDeImpuestos).Sum
            ws.Cells(renglon + 2, 14).Value = allProductos.Select(Function(a) a.IEPSMonto).Sum
            ws.Cells(renglon + 2, 15).Value = allProductos.Select(Function(a) a.IVAMonto).Sum
            ws.Cells(renglon + 2, 16).Value = allProductos.Select(Function(a) a.Subtotal).Sum
            package.Save()
            End Using
        End Sub

        ''' <summary>
        ''' Ventas por sucursal: one row per branch from row 9 of the template, totals two rows
        ''' below the last one; the total average ticket is the total over all customers.
        ''' </summary>
        Private Sub ventas002DoExcel(path As String, fechaInicial As Date, fechaFinal As Date, allSucursales As List(Of VentaReporteModel))
            Dim templateFile As String = HttpContext.Current.Server.MapPath("~/templates/VentasPorSucursal.v01.xlsx")
            If File.Exists(path) Then
                File.Delete(path)
            End If
            File.Copy(templateFile, path, True)
            Using package = New ExcelPackage(New FileInfo(path))
            Dim ws As ExcelWorksheet = package.Workbook.Worksheets(1)
            ws.Cells("D4").Value = "Fechas:  del " & Texto.MayusculaPrimerLetra(Convert.ToDateTime(fechaInicial).ToString("ddd")) & ", " & FechaMayusculasMinusculas(fechaInicial) & " al " & Texto.MayusculaPrimerLetra(Convert.ToDateTime(fechaFinal).ToString("ddd")) & ", " & FechaMayusculasMinusculas(fechaFinal)
            ' Branch rows start at row 9, the same first row as the sales-by-date sheet.
            Dim renglon As Integer = 9

            For Each item In allSucursales
                ws.InsertRow(renglon, 1)
                ' Copying the pushed-down style row back over the new row gives each branch row
                ' the template's A:Z formatting.
                ws.Cells("A" & (renglon + 1) & ":Z" & (renglon + 1)).Copy(ws.Cells("A" & renglon & ":Z" & renglon))

                ws.Cells(renglon, 2).Value = item.SucursalTxt
                ws.Cells(renglon, 3).Value = item.Cantidad
                ws.Cells(renglon, 4).Value = item.CantidadPasteles
                ws.Cells(renglon, 5).Value = item.CantidadPays
                ws.Cells(renglon, 6).Value = item.CantidadKilos
                ws.Cells(renglon, 7).Value = item.ClientesAtendidos
                ws.Cells(renglon, 8).Value = item.TicketPromedio
                ws.Cells(renglon, 9).Value = item.Subtotal
                ws.Cells(renglon, 10).Value = item.DescuentoMonto
                ws.Cells(renglon, 11).Value = item.SubtotalAntesDeImpuestos
                ws.Cells(renglon, 12).Value = item.IEPSMonto
                ws.Cells(renglon, 13).Value = item.IVAMonto
                ws.Cells(renglon, 14).Value = item.Total

                renglon += 1
            Next

            ' Customers and total are kept in variables because both feed the average ticket as
            ' well as their own total cells.
            Dim clientes As Integer = allSucursales.Select(Function(a) a.ClientesAtendidos).Sum
            Dim total As Double = allSucursales.Select(Function(a) a.Total).Sum
            ws.Cells(renglon + 2, 3).Value = allSucursales.Select(Function(a) a.Cantidad).Sum
            ws.Cells(renglon + 2, 4).Value = allSucursales.Select(Function(a) a.CantidadPasteles).Sum
            ws.Cells(renglon + 2, 5).Value = allSucursales.Select(Function(a) a.CantidadPays).Sum
            ws.Cells(renglon + 2, 6).Value = allSucursales.Select(Function(a) a.CantidadKilos).Sum
            ws.Cells(renglon + 2, 7).Value = clientes
            ' The total average ticket is total sales over all customers, not an average of the
            ' branch averages. Branches of 1000/10 and 300/20 give 1300/30 = 43.33, while their
            ' own averages of 100 and 15 would average 57.5. With zero customers, such as an empty
            ' list, 0 is written.
            ws.Cells(renglon + 2, 8).Value = If(clientes = 0, 0, Math.Round(total / clientes, 2, MidpointRounding.AwayFromZero))
            ws.Cells(renglon + 2, 9).Value = allSucursales.Select(Function(a) a.Subtotal).Sum
            ws.Cells(renglon + 2, 10).Value = allSucursales.Select(Function(a) a.DescuentoMonto).Sum
            ws.Cells(renglon + 2, 11).Value = allSucursales.Select(Function(a) a.SubtotalAntesDeImpuestos).Sum
            ws.Cells(renglon + 2, 12).Value = allSucursales.Select(Function(a) a.IEPSMonto).Sum
            ws.Cells(renglon + 2, 13).Value = allSucursales.Select(Function(a) a.IVAMonto).Sum
            ws.Cells(renglon + 2, 14).Value = total
            package.Save()
            End Using
        End Sub

        ''' <summary>
        ''' Parses the two dates, reads the user's branch list, runs four SQL queries, merges their
        ''' results per branch, builds the workbook with ventas002DoExcel and streams it back as a
        ''' download.
        ''' </summary>
        <HttpGet>
        <Route("reportes/ventas/002/{idUsuario}/{fechaInicialTxt}/{fechaFinalTxt}")>
        Public Function ventas002(<FromUri> ByVal idUsuario As Integer, <FromUri> ByVal fechaInicialTxt As String, <FromUri> ByVal fechaFinalTxt As String) As HttpResponseMessage
            Dim fechaInicial As Date = GlobalFunctions.DateFromWebApp(fechaInicialTxt)
            Dim fechaFinal As Date = GlobalFunctions.DateFromWebApp(fechaFinalTxt)
            ' Both dates are written as yyyyMMMdd in upper case, with any period from the
            ' abbreviated month name removed. The timestamp to the second is added before the
            ' extension.
            Dim fileName As String = "VentasPorSucursal." & fechaInicial.ToString("yyyyMMMdd").ToUpper.Replace(".", "") & "-" & fechaFinal.ToString("yyyyMMMdd").ToUpper.Replace(".", "") & "." & Now.ToString("yyyyMMddHHmmss") & ".xlsx"
            fileName = fileName.Replace("ñ", "n").Replace("á", "a").Replace("é", "e").Replace("í", "i").Replace("ó", "o").Replace("ú", "u").Replace(" ", "_")
            ' The GUID prefix keeps each request's temp file apart on disk, while fileName, the
            ' download name, leaves it out.
            Dim path As String = HttpContext.Current.Server.MapPath("~/tmp/" & System.Guid.NewGuid().ToString("N") & "." & fileName)

            fechaFinal.AddDays(1)

            ' Single throws when no user has this idUsuario. The Sucursales column holds a
            ' comma-separated list of branch ids.
            Dim strSucursales As String = (From u In _dbEntities.Usuario Where u.IdUsuario = idUsuario Select listaSucursales = u.Sucursales).Single
            Dim sucursales As New List(Of String)
            If strSucursales IsNot Nothing Then
                ' A "000" entry in the list stands for every branch, so all branch ids are loaded
                ' instead of the listed ones.
                If strSucursales.Split(","c).Contains("000") Then
                    sucursales = (From s In _dbEntities.Sucursal Select s.IdSucursal).ToList
                Else
                    For Each idSuc In strSucursales.Split(","c)
                        sucursales.Add(idSuc)
                    Next
                End If
            End If

            ' The range is half-open. The bound is the day after fechaFinal, and the queries
            ' compare with "<" on convert(date, ...), so a final day D gives the bound D+1 and
            ' every sale time on day D is kept.
            Dim strFechaInicial As String = fechaInicial.ToString("yyyy-MM-dd")
            Dim strFechaFinal As String = fechaFinal.AddDays(1).ToString("yyyy-MM-dd")

            ' Sums active sales (IdStatus 'A') per branch, keeping only rows whose three flag
            ' columns uber, didi and rappi are all 0. subtotal adds the discount back onto the
            ' pre-tax amount, and DescuentoMonto is negated so it comes out as a negative figure.
            ' count(v.ticket) counts the sales with a non-null ticket as customers served. Rows
            ' are ordered by IdAlmacen, and that order carries through to the sheet.
            Dim sSQL As String = "SELECT v.IdSucursal, suc.IdAlmacen + ' - ' + suc.Nombre as SucursalTxt, 
		                            sum(v.SubtotalAntesDeImpuestos + v.DescuentoMonto) as subtotal,
                                    sum(v.DescuentoMonto) * (-1) as DescuentoMonto,
		                            sum(v.SubtotalAntesDeImpuestos) as SubtotalAntesDeImpuestos,
                                    sum(v.IEPSMonto) as IEPSMonto,
                                    sum(v.IVAMonto) as IVAMonto,
                                    sum(v.Total) as Total,
                                    sum(v.Cantidad) as Cantidad,
                                    count(v.ticket) as ClientesAtendidos
                                FROM venta v
                                    JOIN Sucursal suc ON v.IdSucursal = suc.IdSucursal
                                WHERE v.IdStatus = 'A' 
                                    AND v.uber = 0 AND v.didi = 0 AND v.rappi = 0 
                                    AND convert(date, v.fecha) >= @fechaInicial 
                                          AND convert(date, v.fecha) < @fechaFinal 
                                GROUP BY v.IdSucursal, suc.IdAlmacen, suc.Nombre
                                ORDER BY suc.IdAlmacen, v.IdSucursal"

            ' SqlQuery maps each result column by name onto a VentaReporteModel property.
            ' Properties with no matching column keep their default values.
            Dim dt = _dbEntities.Database.SqlQuery(Of VentaReporteModel)(sSQL, New SqlParameter("@fechaInicial", strFechaInicial), New SqlParameter("@fechaFinal", strFechaFinal)).ToList

            ' Units of category PAST sold per branch, with the same status, flag and date filters.
            ' Branches that sold none are absent from the result, not returned as 0.
            Dim sqlPastel As String = "SELECT v.IdSucursal,
		                                        convert(int, isnull(sum(vp.Cantidad), 0)) as Cantidad
                                            FROM venta v
                                                JOIN ventaProducto vp ON vp.IdVenta = v.IdVenta
                                                JOIN producto p ON p.CodigoProducto = vp.CodigoProducto
                                                JOIN Sucursal suc ON v.IdSucursal = suc.IdSucursal
                                            WHERE v.IdStatus = 'A' 
                                                AND p.IdCategoria IN ('PAST')
                                                AND v.uber = 0 AND v.didi = 0 AND v.rappi = 0 
                                                AND convert(date, v.fecha) >= @fechaInicial 
                                                AND convert(date, v.fecha) < @fechaFinal 
                                            GROUP BY v.IdSucursal"

            Dim dtPasteles = _dbEntities.Database.SqlQuery(Of VentaReporteModel)(sqlPastel, New SqlParameter("@fechaInicial", strFechaInicial), New SqlParameter("@fechaFinal", strFechaFinal)).ToList

            ' The same query as for PAST, but for category PAY.
            Dim sqlPay As String = "SELECT v.IdSucursal,
		                                        convert(int, isnull(sum(vp.Cantidad), 0)) as Cantidad
                                            FROM venta v
                                                JOIN ventaProducto vp ON vp.IdVenta = v.IdVenta
                                                JOIN producto p ON p.CodigoProducto = vp.CodigoProducto
                                                JOIN Sucursal suc ON v.IdSucursal = suc.IdSucursal
                                            WHERE v.IdStatus = 'A' 
                                                AND p.IdCategoria IN ('PAY')
                                                AND v.uber = 0 AND v.didi = 0 AND v.rappi = 0 
                                                AND convert(date, v.fecha) >= @fechaInicial 
                                                AND convert(date, v.fecha) < @fechaFinal 
                                            GROUP BY v.IdSucursal"

            Dim dtPays = _dbEntities.Database.SqlQuery(Of VentaReporteModel)(sqlPay, New SqlParameter("@fechaInicial", strFechaInicial), New SqlParameter("@fechaFinal", strFechaFinal)).ToList

            ' The inner query groups by branch and product and multiplies the units sold by
            ' PesoEnKilos; the outer query adds these up per branch. Three units of a 1.5 kg
            ' product plus two of a 0.5 kg one give 4.5 + 1 = 5.5. Only products with a positive
            ' PesoEnKilos count.
            Dim sqlKilos As String = "SELECT tmp.IdSucursal, sum(tmp.kilos) as CantidadKilos
                                          FROM
                                            (
                                                SELECT v.IdSucursal, vp.CodigoProducto,
	                                                convert(int, isnull(sum(vp.Cantidad), 0)) as Cantidad,
	                                                p.PesoEnKilos, 
	                                                convert(int, isnull(sum(vp.Cantidad), 0)) * p.PesoEnKilos as Kilos
                                                FROM venta v
                                                    JOIN ventaProducto vp ON vp.IdVenta = v.IdVenta
                                                    JOIN producto p ON p.CodigoProducto = vp.CodigoProducto
                                                    JOIN Sucursal suc ON v.IdSucursal = suc.IdSucursal
                                                WHERE v.IdStatus = 'A' 
                                                    AND p.PesoEnKilos > 0 
                                                    AND v.uber = 0 AND v.didi = 0 AND v.rappi = 0 
                                                    AND convert(date, v.fecha) >= @fechaInicial 
                                                    AND convert(date, v.fecha) < @fechaFinal 
                                                GROUP BY v.IdSucursal, vp.CodigoProducto, p.PesoEnKilos
                                            ) tmp
                                            GROUP BY tmp.IdSucursal"
            Dim dtKilos = _dbEntities.Database.SqlQuery(Of VentaReporteModel)(sqlKilos, New SqlParameter("@fechaInicial", strFechaInicial), New SqlParameter("@fechaFinal", strFechaFinal)).ToList

            ' Each money field is rounded to 2 decimals, with halves going away from zero, so
            ' 10.125 becomes 10.13.
            For Each suc In dt
                suc.FechaTxt = FechaMayusculasMinusculas(suc.Fecha)

                suc.Subtotal = Math.Round(suc.Subtotal, 2, MidpointRounding.AwayFromZero)
                suc.DescuentoMonto = Math.Round(suc.DescuentoMonto, 2, MidpointRounding.AwayFromZero)
                suc.SubtotalAntesDeImpuestos = Math.Round(suc.SubtotalAntesDeImpuestos, 2, MidpointRounding.AwayFromZero)
                suc.IEPSMonto = Math.Round(suc.IEPSMonto, 2, MidpointRounding.AwayFromZero)
                suc.IVAMonto = Math.Round(suc.IVAMonto, 2, MidpointRounding.AwayFromZero)
                suc.Total = Math.Round(suc.Total, 2, MidpointRounding.AwayFromZero)

                ' Each side query groups by IdSucursal, so at most one row matches.
                ' SingleOrDefault gives 0 for a branch missing from that query.
                suc.CantidadPasteles = (From v In dtPasteles Where v.IdSucursal = suc.IdSucursal).Select(Function(c) c.Cantidad).SingleOrDefault
                suc.CantidadPays = (From v In dtPays Where v.IdSucursal = suc.IdSucursal).Select(Function(c) c.Cantidad).SingleOrDefault
                suc.CantidadKilos = (From v In dtKilos Where v.IdSucursal = suc.IdSucursal).Select(Function(c) c.CantidadKilos).SingleOrDefault

                ' The average ticket is the branch total over its customers served; a total of
                ' 1500 with 40 customers gives 37.5.
                suc.TicketPromedio = Math.Round(suc.Total / suc.ClientesAtendidos, 2, MidpointRounding.AwayFromZero)

            Next
            ' The workbook is saved to path before this method returns, and that order is needed
            ' because the file is opened for reading on the next line.
            ventas002DoExcel(path, fechaInicial, fechaFinal, dt)

            ' With DeleteOnClose, the temp file is removed when StreamContent closes the stream
            ' once the response is done.
            Dim stream As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read, 4096, FileOptions.DeleteOnClose)
            Dim result = New HttpResponseMessage(HttpStatusCode.OK) With {
            .Content = New StreamContent(stream)
        }
            result.Content.Headers.ContentType = New MediaTypeHeaderValue("application/vnd.openxmlformats-officedocument.spreadsheetml.sheet")
            ' The download name goes into the header as it is, without the GUID prefix used on
            ' disk.
            result.Content.Headers.Add("content-disposition", "attachment; filename=" & fileName)
            Return result
        End Function

    End Class
End Namespace
