' Builds two Excel reports with EPPlus (OfficeOpenXml) from workbook templates: an invoice summary
' and a line-item listing from the FacturasCanceladas template. Each method overwrites the output
' path with a fresh copy of its template. It then writes the branch and date-range headers into E4
' and E5 and inserts one row per model, starting at row 9. Column sums go two rows below the data,
' and the package is saved. Both methods need the template's formatted row at row 9 and use
' HttpContext.Current, so they only work during a web request.
Imports System.Data.SqlClient
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports System.Web.UI
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.ClassLibrary.Models
Imports AlraTec.PoS.Dataset

Namespace Controllers
    Partial Public Class ReporteController
        Inherits ApiController


#Region " Reporte de Facturas "
        ''' <summary>
        ''' Writes one row per invoice with its type, payment, status, receiver and amounts, then
        ''' totals the five money columns.
        ''' </summary>
        Private Sub facturas002DoExcel(path As String, sucursalTxt As String, fechaInicial As Date, fechaFinal As Date, allFacturas As List(Of Models.FacturaReporteModel))
            Dim template = HttpContext.Current.Server.MapPath("~/templates/FacturasImpresion.v01.xlsx")
            ' Replacing any earlier file means each call starts from the unmodified template, not
            ' a previously filled report.
            If IO.File.Exists(path) Then
                IO.File.Delete(path)
            End If
            IO.File.Copy(template, path, True)
            'Let's MAP ...
            Dim NewFile = New IO.FileInfo(path)
            ' Disposing the package releases the file handle on path after Save.
            Using xlPackage As OfficeOpenXml.ExcelPackage = New OfficeOpenXml.ExcelPackage(NewFile)
            Dim worksheet = xlPackage.Workbook.Worksheets(1)
            worksheet.Cells("E4").Value = "Sucursal: " + sucursalTxt
            ' The "ddd" day abbreviation follows the current thread culture, and its first letter
            ' is then capitalized.
            worksheet.Cells("E5").Value = "Fechas:  del " + SKIA.FuncionesComunes.v14.Texto.MayusculaPrimerLetra(Convert.ToDateTime(fechaInicial).ToString("ddd")) + ", " +
                                          FechaMayusculasMinusculas(fechaInicial) + " al " + SKIA.FuncionesComunes.v14.Texto.MayusculaPrimerLetra(Convert.ToDateTime(fechaFinal).ToString("ddd")) + ", " + FechaMayusculasMinusculas(fechaFinal)

            ' Row 9 is the template's first data row.
            Dim renglon As Integer = 9
            For Each item In allFacturas
                ' Inserting at renglon pushes the template row down by one, and the next line
                ' copies its A:Z cells back up so the new row gets its formatting. Trace: item 1
                ' inserts at 9 and copies row 10 into 9. Item 2 inserts at 10 and copies row 11
                ' into 10. The template row therefore always sits just below the last data row.
                worksheet.InsertRow(renglon, 1)
                worksheet.Cells("A" & renglon + 1 & ":Z" & renglon + 1).Copy(worksheet.Cells("A" & renglon & ":Z" & renglon))

                worksheet.Cells(renglon, 2).Value = FechaHoraMayusculasMinusculas(item.Fecha)
                worksheet.Cells(renglon, 3).Value = item.IdFactura
                worksheet.Cells(renglon, 4).Value = item.TipoFacturaTxt
                worksheet.Cells(renglon, 5).Value = item.TipoPagoTxt
                worksheet.Cells(renglon, 6).Value = item.StatusTxt
                worksheet.Cells(renglon, 7).Value = item.ReceptorRazonSocial
                worksheet.Cells(renglon, 8).Value = item.Subtotal
                worksheet.Cells(renglon, 9).Value = item.Descuento
                worksheet.Cells(renglon, 10).Value = item.IVAImporte
                worksheet.Cells(renglon, 11).Value = item.IEPSImporte
                worksheet.Cells(renglon, 12).Value = item.Total

                renglon += 1
            Next

            ' With three items, data fills rows 9–11 and renglon ends at 12, so totals land on row
            ' 14. An empty list writes zero sums on row 11.
            worksheet.Cells(renglon + 2, 8).Value = allFacturas.Select(Function(a) a.Subtotal).Sum
            worksheet.Cells(renglon + 2, 9).Value = allFacturas.Select(Function(a) a.Descuento).Sum
            worksheet.Cells(renglon + 2, 10).Value = allFacturas.Select(Function(a) a.IVAImporte).Sum
            worksheet.Cells(renglon + 2, 11).Value = allFacturas.Select(Function(a) a.IEPSImporte).Sum
            worksheet.Cells(renglon + 2, 12).Value = allFacturas.Select(Function(a) a.Total).Sum


            ' Save writes every change back to the copied file at path.
            xlPackage.Save()
            End Using
        End Sub

        ''' <summary>
        ''' Follows the same copy, header, insert and total flow, but each model is one product line
        ''' carrying its invoice's UUID, customer RFC, name and ticket.
        ''' </summary>
        Private Sub facturas003DoExcel(path As String, sucursalTxt As String, fechaInicial As Date, fechaFinal As Date, allProductos As List(Of Models.FacturaReporteModel))
            Dim template = HttpContext.Current.Server.MapPath("~/templates/FacturasCanceladas.v01.xlsx")
            If IO.File.Exists(path) Then
                IO.File.Delete(path)
            End If
            IO.File.Copy(template, path, True)
            'Let's MAP ...
            Dim NewFile = New IO.FileInfo(path)
            Using xlPackage As OfficeOpenXml.ExcelPackage = New OfficeOpenXml.ExcelPackage(NewFile)
            Dim worksheet = xlPackage.Workbook.Worksheets(1)
            worksheet.Cells("E4").Value = "Sucursal: " + sucursalTxt
            worksheet.Cells("E5").Value = "Fechas:  del " + SKIA.FuncionesComunes.v14.Texto.MayusculaPrimerLetra(Convert.ToDateTime(fechaInicial).ToString("ddd")) + ", " +
                                          FechaMayusculasMinusculas(fechaInicial) + " al " + SKIA.FuncionesComunes.v14.Texto.MayusculaPrimerLetra(Convert.ToDateTime(fechaFinal).ToString("ddd")) + ", " + FechaMayusculasMinusculas(fechaFinal)

            Dim renglon As Integer = 9
            For Each item In allProductos
                worksheet.InsertRow(renglon, 1)
                worksheet.Cells("A" & renglon + 1 & ":Z" & renglon + 1).Copy(worksheet.Cells("A" & renglon & ":Z" & renglon))

                worksheet.Cells(renglon, 2).Value = FechaHoraMayusculasMinusculas(item.Fecha)
                worksheet.Cells(renglon, 3).Value = item.IdFactura
                worksheet.Cells(renglon, 4).Value = item.UUID
                worksheet.Cells(renglon, 5).Value = item.RFCCliente
                worksheet.Cells(renglon, 6).Value = item.RazonSocialCliente
                worksheet.Cells(renglon, 7).Value = item.Ticket
                worksheet.Cells(renglon, 8).Value = item.TipoPagoTxt

                worksheet.Cells(renglon, 9).Value = item.CodigoProducto
                worksheet.Cells(renglon, 10).Value = item.ProductoTxt
                worksheet.Cells(renglon, 11).Value = item.Cantidad
                worksheet.Cells(renglon, 12).Value = item.PrecioPublico
                worksheet.Cells(renglon, 13).Value = item.PromocionTxt
                ' The percentage is stored as a fraction, so 15 becomes 0.15, which is how Excel
                ' represents 15%.
                worksheet.Cells(renglon, 14).Value = item.DescuentoPorcentaje / 100
                worksheet.Cells(renglon, 15).Value = item.DescuentoMontoTotal
                worksheet.Cells(renglon, 16).Value = item.SubtotalAntesDeImpuestos

                worksheet.Cells(renglon, 17).Value = item.IEPSMonto
                worksheet.Cells(renglon, 18).Value = item.IVAMonto
                worksheet.Cells(renglon, 19).Value = item.Subtotal

                renglon += 1
            Next

            ' Only the quantity and amount columns are summed, while unit price, promotion and
            ' discount percentage get no total.
            worksheet.Cells(renglon + 2, 11).Value = allProductos.Select(Function(a) a.Cantidad).Sum
            worksheet.Cells(renglon + 2, 15).Value = allProductos.Select(Function(a) a.DescuentoMontoTotal).Sum
            worksheet.Cells(renglon + 2, 16).Value = allProductos.Select(Function(a) a.SubtotalAntesDeImpuestos).Sum
            worksheet.Cells(renglon + 2, 17).Value = allProductos.Select(Function(a) a.IEPSMonto).Sum
            worksheet.Cells(renglon + 2, 18).Value = allProductos.Select(Function(a) a.IVAMonto).Sum
            worksheet.Cells(renglon + 2, 19).Value = allProductos.Select(Function(a) a.Subtotal).Sum

            xlPackage.Save()
            End Using
        End Sub

#End Region


    End Class
End Namespace
