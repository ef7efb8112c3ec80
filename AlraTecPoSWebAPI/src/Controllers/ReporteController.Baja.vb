' Builds an Excel report for one branch's "baja" record and returns it as a file download. The
' HTTP action looks up the record and its branch, builds a file name, and gets the product lines
' from BajaController. It then calls bajaDoExcel, which copies a template into the tmp folder and
' fills two worksheets: one with a row per product and one with a summed row per category. The
' finished file is streamed back and deleted from disk once the stream is closed.
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports System.Net.Http.Headers
Imports Newtonsoft.Json
Imports System.Data.Entity
Imports AlraTec.PoS.WebAPI.Models
Imports OfficeOpenXml
Imports System.IO
Imports SKIA.FuncionesComunes.v14

Namespace Controllers
    Partial Public Class ReporteController
        Inherits System.Web.Http.ApiController

        Private Sub bajaDoExcel(path As String, sucursal As Sucursal, fecha As DateTime, allProductos As List(Of ProductoBajaModel))
            Dim templatesPath As String = System.Web.HttpContext.Current.Server.MapPath("~/templates/Bajas.v01.xlsx")
            ' Any earlier file at this path is replaced by a fresh copy of the template, so every
            ' call starts from the blank layout.
            If File.Exists(path) Then
                File.Delete(path)
            End If
            File.Copy(templatesPath, path, True)

            Dim dateAsString As String

            Using package As New ExcelPackage(New System.IO.FileInfo(path))
            Dim fechaD As DateTime = Convert.ToDateTime(fecha)
            dateAsString = Texto.MayusculaPrimerLetra(fechaD.ToString("ddd")) & ", " & FechaMayusculasMinusculas(fecha)

            'Pagina 2 - detallada
            Dim pag2 As OfficeOpenXml.ExcelWorksheet = package.Workbook.Worksheets(1)
            ' Both sheets share the same header cells D4 and D5, holding the date text and the
            ' branch's warehouse id and name.
            pag2.Cells("D4").Value = "Fecha: " & dateAsString
            pag2.Cells("D5").Value = "Sucursal: " & sucursal.IdAlmacen & " - " & sucursal.Nombre
            Dim idx As Integer = 9

            For Each producto In allProductos
                ' Inserting at idx pushes the template row down to idx+1, and copying it back
                ' styles the new row. The template row therefore always stays just below the data.
                ' For example, the first product inserts at 9, the template moves to 10, and the
                ' next product inserts at 10.
                pag2.InsertRow(idx, 1)
                pag2.Cells("A" & idx + 1 & ":H" & idx + 1).Copy(pag2.Cells("A" & idx & ":H" & idx))
                pag2.Cells(idx, 2).Value = producto.CategoriaTxt
                pag2.Cells(idx, 3).Value = producto.CodigoProducto
                pag2.Cells(idx, 4).Value = producto.ProductoTxt
                pag2.Cells(idx, 5).Value = producto.CantidadBaja
                pag2.Cells(idx, 6).Value = producto.TipoBajaTxt
                idx += 1
            Next

            ' pagina 3 esquematica
            Dim pag3 As OfficeOpenXml.ExcelWorksheet = package.Workbook.Worksheets(2)
            pag3.Cells("D4").Value = "Fecha: " & dateAsString
            pag3.Cells("D5").Value = "Sucursal: " & sucursal.IdAlmacen & " - " & sucursal.Nombre

            Dim idxP3 = 10
            ' Categories are ordered by OrdenCategoria before duplicates are removed. Distinct on
            ' Key fields compares IdCategoria and CategoriaTxt together.
            Dim categorias = allProductos.OrderBy(Function(p) p.OrdenCategoria).Select(Function(p) New With {Key p.IdCategoria, Key p.CategoriaTxt}).Distinct.ToList()
            For Each categoria In categorias
                pag3.InsertRow(idxP3, 1)
                pag3.Cells("A" & idxP3 + 1 & ":E" & idxP3 + 1).Copy(pag3.Cells("A" & idxP3 & ":E" & idxP3))
                pag3.Cells(idxP3, 2).Value = categoria.CategoriaTxt
                ' The total is the sum of CantidadBaja across the category's products. For
                ' example, quantities 2 and 5 give 7. DefaultIfEmpty makes an empty match sum to
                ' 0.
                pag3.Cells(idxP3, 3).Value = allProductos.Where(Function(p) p.IdCategoria = categoria.IdCategoria).Select(Function(a) a.CantidadBaja).DefaultIfEmpty().Sum()
                idxP3 += 1
            Next

            ' Save writes both filled sheets back to the copied file at path.
            package.Save()
            End Using
        End Sub

        <Route("reportes/baja/{idSucursal}/{idBaja}")>
        <HttpGet>
        Public Function baja(<FromUri> idSucursal As String, <FromUri> idBaja As String) As HttpResponseMessage
            ' Single throws if there is no matching record or more than one.
            Dim registroBaja = (From i In _dbEntities.Baja Where i.IdBaja = idBaja AndAlso i.IdSucursal = idSucursal Select i).Single()
            Dim date1 As String = Convert.ToDateTime(registroBaja.Fecha).ToString("dd")
            ' date1 is the two-digit day followed by the month abbreviation and year, with periods
            ' removed and the first letter capitalized; the text depends on the current culture.
            date1 &= Texto.MayusculaPrimerLetra(Convert.ToDateTime(registroBaja.Fecha).ToString("MMMyyyy").Replace(".", ""))
            Dim sucursal = (From s In _dbEntities.Sucursal Where s.IdSucursal = idSucursal Select s).Single
            ' A timestamp makes the name unique per request, so concurrent downloads don't
            ' overwrite each other's file.
            Dim fileName As String = "Baja." & sucursal.IdAlmacen & "-" & sucursal.Nombre.Replace(" ", "_") & "." & registroBaja.IdBaja & "." & Now.ToString("yyyyMMddHHmmss") & date1 & ".xlsx"
            ' Only lowercase accented letters and spaces are replaced; the content-disposition
            ' header value below quotes and encodes any other character of the filename.
            fileName = fileName.Replace("ñ", "n")
            fileName = fileName.Replace("á", "a")
            fileName = fileName.Replace("é", "e")
            fileName = fileName.Replace("í", "i")
            fileName = fileName.Replace("ó", "o")
            fileName = fileName.Replace("ú", "u")
            fileName = fileName.Replace(" ", "_")

            Dim filePath As String = System.Web.HttpContext.Current.Server.MapPath("~/tmp/" & fileName)

            Dim bajaCtrl As New BajaController
            Dim allProductos = bajaCtrl.getAllProductos2(idBaja)
            bajaDoExcel(filePath, sucursal, registroBaja.Fecha, allProductos)

            ' DeleteOnClose removes the temporary file when the response stream is disposed after
            ' sending.
            Dim fs = New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read, 4096, FileOptions.DeleteOnClose)

            Dim result = New HttpResponseMessage(HttpStatusCode.OK)
            result.Content = New StreamContent(fs)
            result.Content.Headers.ContentType = New MediaTypeHeaderValue("application/vnd.openxmlformats-officedocument.spreadsheetml.sheet")
            result.Content.Headers.ContentDisposition = New ContentDispositionHeaderValue("attachment") With {.FileName = fileName}

            Return result
        End Function


    End Class
End Namespace
