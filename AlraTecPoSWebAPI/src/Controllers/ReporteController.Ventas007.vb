Imports System.IO
Imports System.Net.Http
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports OfficeOpenXml
Imports OfficeOpenXml.Drawing
Imports HorizontalAlignment = OfficeOpenXml.Style.ExcelHorizontalAlignment
Imports System.Web.Http.Results
Imports System.Web
Imports System.Web.Hosting
Imports System.Globalization.CultureInfo
Imports SKIA.FuncionesComunes.v14
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports Microsoft.AspNet.Identity.Owin
Imports Microsoft.AspNet.Identity

Namespace Controllers
    Partial Public Class ReporteController
        Inherits System.Web.Http.ApiController

        Private Sub ventas007DoExcel(path As String, sucursalTxt As String, fechaInicial As DateTime, fechaFinal As DateTime, allSegmentos As List(Of VentaReporteModel))

            ' HttpContext.Current is only set during a request.
            Dim pathTemplate As String = HttpContext.Current.Server.MapPath("~/templates/VentasPorSegmento.v01.xlsx")
            ' Each report starts from a fresh copy of the template.
            If File.Exists(path) Then
                File.Delete(path)
            End If
            File.Copy(pathTemplate, path, True)

            'getting the file we copied to work with
            Dim excelFile As New FileInfo(path)
            Using ePack As New ExcelPackage(excelFile)
            Dim workSheet As ExcelWorksheet = ePack.Workbook.Worksheets(1)

            'adding report info
            workSheet.Cells("D4").Value = "Sucursal: " + sucursalTxt
            ' "ddd" gives the abbreviated weekday name in the current thread culture.
            workSheet.Cells("D5").Value = "Fechas:  del " & Texto.MayusculaPrimerLetra(Convert.ToDateTime(fechaInicial).ToString("ddd")) & ", " & GlobalFunctions.FechaMayusculasMinusculas(fechaInicial) + " al " & Texto.MayusculaPrimerLetra(Convert.ToDateTime(fechaFinal).ToString("ddd")) & ", " & GlobalFunctions.FechaMayusculasMinusculas(fechaFinal)

            ' InsertRow here pushes the template row down, so it always sits at rowIndex + 1 and
            ' is copied up. With three segments, rows 9-11 are filled in list order and the
            ' template row ends at 12. An empty list leaves row 9 as the template.
            Dim rowIndex As Integer = 9
            'start adding rows to report (copy does not work well)
            'so we add rows after the standard rows and just copy contents from previous row
            For Each segmento In allSegmentos
                'insert row
                workSheet.InsertRow(rowIndex, 1)

                'copy template row
                workSheet.Cells("A" & rowIndex + 1 & ":Z" & rowIndex + 1).Copy(workSheet.Cells("A" & rowIndex & ":Z" & rowIndex))

                'fill row
                workSheet.Cells(rowIndex, 2).Value = segmento.SegmentoTxt
                workSheet.Cells(rowIndex, 3).Value = segmento.Cantidad

                rowIndex += 1
            Next

            ePack.Save()
            End Using
        End Sub

    End Class

End Namespace
