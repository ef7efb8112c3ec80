' Builds an Excel report for one alta record of a branch and returns it as a file download. The
' alta action loads the alta and branch rows, builds an ASCII file name, and gets the product
' lines from AltaController. It then passes them to altaDoExcel, which copies a template into the
' tmp folder and fills two sheets: one row per product, and one total per category. The workbook
' is saved before alta opens it for streaming.
Imports System.Data.Entity
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Web
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports OfficeOpenXml
Imports SKIA.FuncionesComunes.v14

Namespace Controllers
    Partial Public Class ReporteController
        Inherits System.Web.Http.ApiController

#Region "Variables"
#End Region

        <HttpGet>
        <Route("reportes/alta/{idSucursal}/{idAlta}")>
        Function alta(<FromUri> idSucursal As String,
                         <FromUri> idAlta As String) As HttpResponseMessage

            ' Single throws unless exactly one alta matches both ids. The same applies to the
            ' branch lookup below.
            Dim altaRegistro As ClassLibrary.Alta = _dbEntities.Alta.Where(Function(i) i.IdAlta = idAlta AndAlso i.IdSucursal = idSucursal).Select(Function(i) i).Single()
            Dim fecha = Convert.ToDateTime(altaRegistro.Fecha).ToString("dd")
            ' Gives the day digits, then the culture's abbreviated month and four-digit year with
            ' periods removed and the first letter capitalized.
            fecha = fecha + Texto.MayusculaPrimerLetra(Convert.ToDateTime(altaRegistro.Fecha).ToString("MMMyyyy").Replace(".", ""))

            Dim sucursal As ClassLibrary.Sucursal = _dbEntities.Sucursal.Where(Function(s) s.IdSucursal = idSucursal).Select(Function(s) s).Single()

            ' The timestamp down to seconds separates exports of the same alta made in different
            ' seconds.
            Dim fileName = "Alta." + sucursal.IdAlmacen + "-" + sucursal.Nombre.Replace(" ", "_") + "." + altaRegistro.IdAlta + "." + fecha + "." + Now.ToString("yyyyMMddHHmmss") + ".xlsx"
            ' Only the lowercase accented letters listed here are replaced.
            fileName = fileName.Replace("ñ", "n")
            fileName = fileName.Replace("á", "a")
            fileName = fileName.Replace("é", "e")
            fileName = fileName.Replace("í", "i")
            fileName = fileName.Replace("ó", "o")
            fileName = fileName.Replace("ú", "u")
            ' Spaces are replaced; the content-disposition header value below quotes the file name.
            fileName = fileName.Replace(" ", "_")
            Dim exportFile As String = HttpContext.Current.Server.MapPath("~/tmp/" + fileName)

            Dim altaController = New AltaController()
            Dim allProductos = altaController.getAllProductos2(idAlta)

            altaDoExcel(exportFile, sucursal, altaRegistro.Fecha, allProductos)

            ' DeleteOnClose removes the temporary workbook when the response stream is closed, so
            ' nothing stays in tmp after the download.
            Dim fs = New FileStream(exportFile, FileMode.Open, FileAccess.Read, FileShare.Read, 4096, FileOptions.DeleteOnClose)
            Dim message As HttpResponseMessage = New HttpResponseMessage(HttpStatusCode.OK)
            message.Content = New StreamContent(fs)
            message.Content.Headers.ContentType = New MediaTypeHeaderValue("application/vnd.openxmlformats-officedocument.spreadsheetml.sheet")
            message.Content.Headers.ContentDisposition = New ContentDispositionHeaderValue("attachment") With {.FileName = fileName}

            Return message

        End Function

        ''' <summary>
        ''' Worksheet 1 gets product rows starting at row 9. Worksheet 2 gets category totals
        ''' starting at row 10.
        ''' </summary>
        Private Sub altaDoExcel(path As String, sucursal As ClassLibrary.Sucursal, fecha As DateTime, allProductos As List(Of ProductoAltaModel))
            Dim sourceFile As String = HttpContext.Current.Server.MapPath("~/templates/Altas.v01.xlsx")

            If File.Exists(path) Then
                File.Delete(path)
            End If

            ' A fresh template copy is made on every call, so rows from earlier exports never
            ' carry over.
            File.Copy(sourceFile, path, True)
            Using book = New ExcelPackage(New FileInfo(path))

            Dim _fecha = Convert.ToDateTime(fecha)
            Dim strFecha = Texto.MayusculaPrimerLetra(_fecha.ToString("ddd")) + ", " + GlobalFunctions.FechaMayusculasMinusculas(fecha)

            Dim worksheet = book.Workbook.Worksheets(1)
            worksheet.Cells("D4").Value = "Fecha: " + strFecha
            worksheet.Cells("D5").Value = "Sucursal: " + sucursal.IdAlmacen + " - " + sucursal.Nombre

            Dim origen As Integer = 9
            For Each producto As ProductoAltaModel In allProductos
                ' Inserting at origen pushes the template row down to origen+1, and its A:H cells
                ' are copied back up. The template row therefore always sits just below the last
                ' data row, for example product 1 at row 9 with the template at 10, then product 2
                ' at row 10.
                worksheet.InsertRow(origen, 1)
                worksheet.Cells("A" & origen + 1 & ":" & "H" & origen + 1).Copy(worksheet.Cells("A" & origen & ":" & "H" & origen))

                worksheet.Cells(origen, 2).Value = producto.CategoriaTxt
                worksheet.Cells(origen, 3).Value = producto.CodigoProducto
                worksheet.Cells(origen, 4).Value = producto.ProductoTxt
                worksheet.Cells(origen, 5).Value = producto.CantidadAlta
                worksheet.Cells(origen, 6).Value = producto.TipoAltaTxt
                origen += 1
            Next

            worksheet = book.Workbook.Worksheets(2)
            worksheet.Cells("D4").Value = "Fecha: " + strFecha
            worksheet.Cells("D5").Value = "Sucursal: " + sucursal.IdAlmacen + " - " + sucursal.Nombre

            ' Distinct compares the Key fields IdCategoria and CategoriaTxt. Because the list is
            ' sorted first, the categories come out in OrdenCategoria order.
            Dim categorias = allProductos.OrderBy(Function(p) p.OrdenCategoria).Select(Function(p) New With {Key p.IdCategoria, Key p.CategoriaTxt}).Distinct().ToList()
            origen = 10
            For Each itm In categorias
                worksheet.InsertRow(origen, 1)
                worksheet.Cells("A" & origen + 1 & ":" & "E" & origen + 1).Copy(worksheet.Cells("A" & origen & ":" & "E" & origen))

                worksheet.Cells(origen, 2).Value = itm.CategoriaTxt
                ' Adds CantidadAlta over every product line of this category, so two lines of 3
                ' and 4 give 7.
                worksheet.Cells(origen, 3).Value = allProductos.Where(Function(a) a.IdCategoria = itm.IdCategoria).Sum(Function(a) a.CantidadAlta)
                origen += 1
            Next

            ' Save writes into the copied file at path, which alta then opens for streaming.
            book.Save()
            End Using
        End Sub

    End Class
End Namespace
