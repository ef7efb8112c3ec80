' Fills a copy of an Excel template with one styled row per sale, then writes a totals row below
' the data. The caption cells D4 and D5 show the date range and the names of the selected
' branches, which are looked up through _dbEntities. The file at path is overwritten, so the
' method's output is the saved workbook on disk.
Option Strict Off

Imports OfficeOpenXml
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models

Imports System.Web.Http
Imports System.Web

Imports AlraTec.PoS.CFDI
Imports System.IO
Imports SKIA.FuncionesComunes.v14
Imports System.Data.Entity

Namespace Controllers

	Partial Public Class ReporteController
        Inherits System.Web.Http.ApiController


#Region " Descargar excel "

		Private Sub ventas004DoExcel(path As String, fechaInicial As DateTime, fechaFinal As DateTime, allProductos As List(Of VentaReporteModel), allSucursales As List(Of String))
			Dim templateFilePath = HttpContext.Current.Server.MapPath("~/templates/VentasPorTicketPorSucursal.v01.xlsx")
			' Any earlier report at path is removed so the template copy always starts clean.
			If File.Exists(path) Then
				File.Delete(path)
			End If
			File.Copy(templateFilePath, path, True)

			' The package opens the copied file, so Save at the end writes straight back to path.
			Using package As New ExcelPackage(New FileInfo(path))
			Dim ws As ExcelWorksheet = package.Workbook.Worksheets(1)

			ws.Cells("D4").Value = "Fechas:  del " + Texto.MayusculaPrimerLetra(System.Convert.ToDateTime(fechaInicial).ToString("ddd")) + ", " + GlobalFunctions.FechaMayusculasMinusculas(fechaInicial) + " al " + Texto.MayusculaPrimerLetra(System.Convert.ToDateTime(fechaFinal).ToString("ddd")) + ", " + GlobalFunctions.FechaMayusculasMinusculas(fechaFinal)

			Dim sucursalesTxt As String = ""

            ' Names come from the database in its own order, not in the order of allSucursales;
            ' ids with no matching row are skipped.
            Dim sucursales = _dbEntities.Sucursal.Where(Function(s) allSucursales.Contains(s.IdSucursal)).Select(Function(s) s).ToList()
            For Each s In sucursales
                ' The first name is written without a separator, since the text is still empty at
                ' that point.
                If sucursalesTxt.Length > 1 Then
                    sucursalesTxt += ", "
                End If
                sucursalesTxt += s.Nombre
            Next

            ' Row 9 is the template's styled row; each inserted row pushes it down by one.
            Dim rowIndex As Integer = 9
			ws.Cells("D5").Value = "Sucursales: " & sucursalesTxt

			For Each detVenta In allProductos
				' detalle 
				ws.InsertRow(rowIndex, 1)
				' The template row, now one below the new row, lends its formatting to it. For
				' example, inserting at 9 shifts the template to 10, and A10:Z10 is copied into
				' A9:Z9.
				ws.Cells("A" & (rowIndex + 1) & ":Z" & (rowIndex + 1)).Copy(ws.Cells("A" & rowIndex & ":Z" & rowIndex))

				ws.Cells(rowIndex, 2).Value = detVenta.SucursalTxt
				ws.Cells(rowIndex, 3).Value = detVenta.CajeroTxt
				ws.Cells(rowIndex, 4).Value = GlobalFunctions.FechaHoraMayusculasMinusculas(detVenta.Fecha)
				ws.Cells(rowIndex, 5).Value = detVenta.Ticket
				ws.Cells(rowIndex, 6).Value = detVenta.IdFactura
				ws.Cells(rowIndex, 7).Value = detVenta.PromocionTxt
				ws.Cells(rowIndex, 8).Value = detVenta.DescuentoMontoTotal
				ws.Cells(rowIndex, 9).Value = detVenta.SubtotalAntesDeImpuestos
				ws.Cells(rowIndex, 10).Value = detVenta.IEPSMonto
				ws.Cells(rowIndex, 11).Value = detVenta.IVAMonto
				ws.Cells(rowIndex, 12).Value = detVenta.Total
				ws.Cells(rowIndex, 13).Value = detVenta.Efectivo
				ws.Cells(rowIndex, 14).Value = detVenta.TD
				ws.Cells(rowIndex, 15).Value = detVenta.TC
				ws.Cells(rowIndex, 16).Value = detVenta.Uber
				ws.Cells(rowIndex, 17).Value = detVenta.Didi
				ws.Cells(rowIndex, 18).Value = detVenta.Rappi

				rowIndex += 1
			Next

			' total
			ws.Cells(rowIndex + 2, 8).Value = allProductos.Select(Function(p) p.DescuentoMontoTotal).Sum
			ws.Cells(rowIndex + 2, 9).Value = allProductos.Select(Function(p) p.SubtotalAntesDeImpuestos).Sum
			ws.Cells(rowIndex + 2, 10).Value = allProductos.Select(Function(p) p.IEPSMonto).Sum
			ws.Cells(rowIndex + 2, 11).Value = allProductos.Select(Function(p) p.IVAMonto).Sum
			ws.Cells(rowIndex + 2, 12).Value = allProductos.Select(Function(p) p.Total).Sum
			ws.Cells(rowIndex + 2, 13).Value = allProductos.Select(Function(p) p.Efectivo).Sum
			ws.Cells(rowIndex + 2, 14).Value = allProductos.Select(Function(p) p.TD).Sum
			ws.Cells(rowIndex + 2, 15).Value = allProductos.Select(Function(p) p.TC).Sum
			ws.Cells(rowIndex + 2, 16).Value = allProductos.Select(Function(p) p.Uber).Sum
			ws.Cells(rowIndex + 2, 17).Value = allProductos.Select(Function(p) p.Didi).Sum
			ws.Cells(rowIndex + 2, 18).Value = allProductos.Select(Function(p) p.Rappi).Sum


			package.Save()
			End Using
		End Sub

#End Region

	End Class

End Namespace
