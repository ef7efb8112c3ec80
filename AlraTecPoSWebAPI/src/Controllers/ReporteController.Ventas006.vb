' Builds a sales-by-category Excel report by copying a workbook template to the target path,
' writing the branch and date range into the header, then inserting one row per category with its
' name and quantity.
Imports System.IO
Imports System.Net.Http
Imports System.Web.Http
Imports System.Web
Imports AlraTec.PoS.ClassLibrary
Imports OfficeOpenXml
Imports System.Web.Http.ModelBinding
Imports System.Net.Http.Formatting
Imports AlraTec.PoS.WebAPI.VentasPuntoVentaModels
Imports SKIA.FuncionesComunes.v14

Namespace Controllers
    Partial Public Class ReporteController
        Inherits System.Web.Http.ApiController

        Private Sub ventas006DoExcel(path As String, sucursalTxt As String, fechaInicial As DateTime, fechaFinal As DateTime, allCategorias As List(Of AlraTec.PoS.WebAPI.Models.VentaReporteModel))
            Dim templatePath = System.Web.HttpContext.Current.Server.MapPath("~/templates/VentasPorCategoria.v01.xlsx")
            If System.IO.File.Exists(path) Then
                System.IO.File.Delete(path)
            End If
            ' Any file already at path is replaced, so each call starts from a fresh copy of the
            ' template.
            System.IO.File.Copy(templatePath, path, True)

            Dim file = New FileInfo(path)

            Using pkg = New ExcelPackage(file)

            With pkg.Workbook.Worksheets(1)
                .Cells("D4").Value = "Sucursal: " & sucursalTxt
                .Cells("D5").Value = "Fechas:  del " & Texto.MayusculaPrimerLetra(Convert.ToDateTime(fechaInicial).ToString("ddd")) & ", " & FechaMayusculasMinusculas(fechaInicial) & " al " & Texto.MayusculaPrimerLetra(Convert.ToDateTime(fechaFinal).ToString("ddd")) & ", " & FechaMayusculasMinusculas(fechaFinal)

                Dim renglon = 9
                For Each it In allCategorias
                    ' Inserting at row 9 pushes the template row down to renglon + 1, and its A–Z
                    ' cells are copied back up so each new row keeps the template formatting.
                    .InsertRow(renglon, 1)
                    .Cells($"A{renglon + 1}:Z{renglon + 1}").Copy(.Cells($"A{renglon}:Z{renglon}"))
                    .Cells(renglon, 2).Value = it.CategoriaTxt
                    .Cells(renglon, 3).Value = it.Cantidad
                    renglon += 1
                Next
            End With
            ' Saves back to path; an empty list changes only the header cells.
            pkg.Save()
            End Using
        End Sub

    End Class
End Namespace
