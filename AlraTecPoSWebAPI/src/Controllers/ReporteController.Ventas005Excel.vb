' Builds the sales-by-product Excel report by copying a template workbook to the given path and
' then filling the copy with EPPlus. The header cells get the branch text and the date range. Each
' product becomes a row starting at row 9, and the package is saved back to the same file.
Imports System.IO
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.CFDI
Imports AlraTec.PoS.CFDI_v4
Imports AlraTec.PoS.WebAPI.Models
Imports SKIA.PrintTicket
Imports SKIA.FuncionesComunes
Imports OfficeOpenXml
Imports OfficeOpenXml.Style

Namespace Controllers
    Partial Public Class ReporteController
        Inherits System.Web.Http.ApiController

#Region "Reportes Pendientes"

#Region "Ventas"
#Region "Ventas 005 - Ventas - Ventas por categoría de productos"
        Private Sub ventas005DoExcel(ByVal path As String, ByVal sucursalTxt As String, ByVal fechaInicial As Date, ByVal fechaFinal As Date, ByVal allProductos As List(Of VentaReporteModel))
            Dim template As String = HttpContext.Current.Server.MapPath("~/templates/VentasPorProducto.v01.xlsx")
            If File.Exists(path) Then File.Delete(path)

            File.Copy(template, path, True)

            Using package = New ExcelPackage(New FileInfo(path))
            Dim worksheet = package.Workbook.Worksheets(1)

            worksheet.Cells("C4").Value = "Sucursal: " & sucursalTxt
            ' The day name comes from the current culture's "ddd" abbreviation with its first
            ' letter capitalised. It goes before each formatted start and end date.
            worksheet.Cells("C5").Value = "Fechas:  del " & SKIA.FuncionesComunes.v14.Texto.MayusculaPrimerLetra(Convert.ToDateTime(fechaInicial).ToString("ddd")) & ", " & GlobalFunctions.FechaMayusculasMinusculas(fechaInicial) & " al " &
                SKIA.FuncionesComunes.v14.Texto.MayusculaPrimerLetra(Convert.ToDateTime(fechaFinal).ToString("ddd")) & ", " & GlobalFunctions.FechaMayusculasMinusculas(fechaFinal)


            ' Row 9 is the first data row and is the row that gets pushed down by the inserts
            ' below.
            Dim i = 9
            For Each item In allProductos
                ' Inserting at i shifts the existing row i down to i+1. Copying A:Z back from i+1
                ' gives the new row that row's styling and content before the values are written.
                ' For example, the first item is written at row 9 and the shifted row lands at 10.
                ' The second item is written at row 10 and that row moves to 11.
                worksheet.InsertRow(i, 1)
                worksheet.Cells("A" & i + 1 & ":Z" & i + 1).Copy(worksheet.Cells("A" & i & ":Z" & i))

                worksheet.Cells(i, 2).Value = item.ProductoTxt
                worksheet.Cells(i, 3).Value = item.Cantidad
                worksheet.Cells(i, 4).Value = item.CantidadKilos
                worksheet.Cells(i, 5).Value = item.SubtotalAntesDeImpuestos
                worksheet.Cells(i, 6).Value = item.Subtotal

                i += 1
            Next

            ' Nothing reaches the file at path until this save.
            package.Save()
            End Using
        End Sub
#End Region
#End Region

#End Region

    End Class
End Namespace
