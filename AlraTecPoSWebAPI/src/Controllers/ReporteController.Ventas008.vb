' Builds two Excel reports of sales lines under one promotion, each from its own xlsx template: a
' plain one and a transfer one that also shows the transfer document number and warehouse. Both
' methods copy the template over the output path, fill three header cells, and insert one
' formatted row per sale line starting at row 10. They then write column totals two rows below the
' last data row and save the package back to the same file. Both need HttpContext.Current to
' resolve the template path, and the transfer variant also reads the Almacen set through the
' shared _dbEntities context.
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports System.Web.Http.Description
Imports AlraTec.PoS.CFDI
Imports AlraTec.PoS.WebAPI.Models
Imports System.Data.Entity
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports System.Web
Imports Flurl
Imports Flurl.Http
Imports System.IO
Imports AlraTec.PoS.CFDI_v4
Imports OfficeOpenXml
Imports SKIA.PrintTicket
Imports SKIA.FuncionesComunes.v14
Imports System.ComponentModel.DataAnnotations
Namespace Controllers
    Partial Public Class ReporteController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' Writes the plain promotion report to path. The data columns run from B (date) to N
        ''' (subtotal), and allProductos is written in list order.
        ''' </summary>
        Private Sub ventas008DoExcel(path As String, sucursalTxt As String, promo As Promocion,
                                    fechaInicial As Date, fechaFinal As Date, allProductos As List(Of VentaReporteModel))

            Dim templateFile As String = HttpContext.Current.Server.MapPath("~/templates/VentasPorPromocion.v01.xlsx")

            ' Any earlier output at path is removed and replaced by a fresh copy of the template,
            ' so each run starts from the untouched layout.
            If File.Exists(path) Then
                File.Delete(path)
            End If

            File.Copy(templateFile, path, True)

            Dim excelFile As FileInfo = New FileInfo(path)
            ' The package opens the copied file itself, so Save at the end writes into path; Using
            ' disposes it afterwards.
            Using package As ExcelPackage = New ExcelPackage(excelFile)
            Dim ws As ExcelWorksheet = package.Workbook.Worksheets(1)

            ws.Cells("E4").Value = "Promoción: " & promo.Nombre
            ws.Cells("E5").Value = "Sucursal: " & sucursalTxt
            ' Each date is shown as its current-culture "ddd" day abbreviation with the first
            ' letter upper-cased, a comma, then the FechaMayusculasMinusculas text.
            ws.Cells("E6").Value = "Fechas:  del " & Texto.MayusculaPrimerLetra(Convert.ToDateTime(fechaInicial).ToString("ddd")) & ", " & FechaMayusculasMinusculas(fechaInicial) & " al " & Texto.MayusculaPrimerLetra(Convert.ToDateTime(fechaFinal).ToString("ddd")) & ", " & FechaMayusculasMinusculas(fechaFinal)

            Dim rowNum As Integer = 10

            '***************** PRODUCTOS *********************

            For Each item In allProductos
                ' InsertRow pushes the existing row 10 (the template's styled row) down by one,
                ' and the copy of columns A to Z from the row below restores its formatting on the
                ' new row. With 3 items, rows 10 to 12 are filled and the styled row ends at 13.
                ws.InsertRow(rowNum, 1)

                ws.Cells("A" & rowNum + 1 & ":Z" & rowNum + 1).Copy(ws.Cells("A" & rowNum & ":Z" & rowNum))

                ws.Cells(rowNum, 2).Value = FechaHoraMayusculasMinusculas(item.Fecha)
                ws.Cells(rowNum, 3).Value = item.Ticket
                ws.Cells(rowNum, 4).Value = item.TipoPagoTxt
                ws.Cells(rowNum, 5).Value = item.CodigoProducto
                ws.Cells(rowNum, 6).Value = item.ProductoTxt
                ws.Cells(rowNum, 7).Value = item.Cantidad
                ws.Cells(rowNum, 8).Value = item.PrecioPublico
                ' The percentage is stored as a fraction, so 15 is written as 0.15.
                ws.Cells(rowNum, 9).Value = item.DescuentoPorcentaje / 100
                ws.Cells(rowNum, 10).Value = item.DescuentoMontoTotal
                ws.Cells(rowNum, 11).Value = item.SubtotalAntesDeImpuestos
                ws.Cells(rowNum, 12).Value = item.IEPSMonto
                ws.Cells(rowNum, 13).Value = item.IVAMonto
                ws.Cells(rowNum, 14).Value = item.Subtotal

                rowNum += 1
            Next

            ' Totals go two rows past the final rowNum. With 3 items rowNum is 13 and totals land
            ' on row 15; with an empty list they are zeros on row 12.
            ws.Cells(rowNum + 2, 7).Value = allProductos.Select(Function(a) a.Cantidad).Sum()
            ws.Cells(rowNum + 2, 10).Value = allProductos.Select(Function(a) a.DescuentoMontoTotal).Sum()
            ws.Cells(rowNum + 2, 11).Value = allProductos.Select(Function(a) a.SubtotalAntesDeImpuestos).Sum()
            ws.Cells(rowNum + 2, 12).Value = allProductos.Select(Function(a) a.IEPSMonto).Sum()
            ws.Cells(rowNum + 2, 13).Value = allProductos.Select(Function(a) a.IVAMonto).Sum()
            ws.Cells(rowNum + 2, 14).Value = allProductos.Select(Function(a) a.Subtotal).Sum()

            package.Save()
            End Using
        End Sub

        ''' <summary>
        ''' Same flow as ventas008DoExcel with its own template. The columns shift one place left
        ''' because payment type is dropped, and transfer document number and warehouse are added in
        ''' N and O.
        ''' </summary>
        Private Sub ventas008TraspasoDoExcel(path As String, sucursalTxt As String, promo As Promocion,
                                    fechaInicial As Date, fechaFinal As Date, allProductos As List(Of VentaReporteModel))

            Dim templateFile As String = HttpContext.Current.Server.MapPath("~/templates/VentasPorPromocionTraspaso.v01.xlsx")

            If File.Exists(path) Then
                File.Delete(path)
            End If

            File.Copy(templateFile, path, True)

            Dim excelFile As FileInfo = New FileInfo(path)
            Using package As ExcelPackage = New ExcelPackage(excelFile)
            Dim ws As ExcelWorksheet = package.Workbook.Worksheets(1)

            ws.Cells("D4").Value = "Promoción: " & promo.Nombre
            ws.Cells("D5").Value = "Sucursal: " & sucursalTxt
            ws.Cells("D6").Value = "Fechas:  del " & Texto.MayusculaPrimerLetra(Convert.ToDateTime(fechaInicial).ToString("ddd")) & ", " & FechaMayusculasMinusculas(fechaInicial) & " al " & Texto.MayusculaPrimerLetra(Convert.ToDateTime(fechaFinal).ToString("ddd")) & ", " & FechaMayusculasMinusculas(fechaFinal)

            ' The whole Almacen set is loaded once, so the per-row name lookup runs in memory
            ' rather than querying per line.
            Dim cedis = _dbEntities.Almacen.Select(Function(a) a).ToList()
            Dim rowNum As Integer = 10

            '***************** PRODUCTOS *********************

            For Each item In allProductos
                ws.InsertRow(rowNum, 1)

                ws.Cells("A" & rowNum + 1 & ":Z" & rowNum + 1).Copy(ws.Cells("A" & rowNum & ":Z" & rowNum))

                ws.Cells(rowNum, 2).Value = FechaHoraMayusculasMinusculas(item.Fecha)
                ws.Cells(rowNum, 3).Value = item.Ticket
                ws.Cells(rowNum, 4).Value = item.CodigoProducto
                ws.Cells(rowNum, 5).Value = item.ProductoTxt
                ws.Cells(rowNum, 6).Value = item.Cantidad
                ws.Cells(rowNum, 7).Value = item.PrecioPublico
                ws.Cells(rowNum, 8).Value = item.DescuentoPorcentaje / 100
                ws.Cells(rowNum, 9).Value = item.DescuentoMontoTotal
                ws.Cells(rowNum, 10).Value = item.SubtotalAntesDeImpuestos
                ws.Cells(rowNum, 11).Value = item.IEPSMonto
                ws.Cells(rowNum, 12).Value = item.IVAMonto
                ws.Cells(rowNum, 13).Value = item.Subtotal

                ws.Cells(rowNum, 14).Value = item.SAPStockTransferDocNum
                ' When no warehouse matches IdAlmacenTraspaso, FirstOrDefault yields Nothing and
                ' the cell shows only the id followed by " - ".
                ws.Cells(rowNum, 15).Value = item.IdAlmacenTraspaso & " - " & cedis.Where(Function(a) a.IdAlmacen = item.IdAlmacenTraspaso).Select(Function(a) a.Nombre).FirstOrDefault()

                rowNum += 1
            Next

            ' Totals use the shifted column numbers of this layout, one less than the plain
            ' report.
            ws.Cells(rowNum + 2, 6).Value = allProductos.Select(Function(a) a.Cantidad).Sum()
            ws.Cells(rowNum + 2, 9).Value = allProductos.Select(Function(a) a.DescuentoMontoTotal).Sum()
            ws.Cells(rowNum + 2, 10).Value = allProductos.Select(Function(a) a.SubtotalAntesDeImpuestos).Sum()
            ws.Cells(rowNum + 2, 11).Value = allProductos.Select(Function(a) a.IEPSMonto).Sum()
            ws.Cells(rowNum + 2, 12).Value = allProductos.Select(Function(a) a.IVAMonto).Sum()
            ws.Cells(rowNum + 2, 13).Value = allProductos.Select(Function(a) a.Subtotal).Sum()

            package.Save()
            End Using
        End Sub
    End Class
End Namespace
