' Fills Excel report templates with EPPlus for one branch and serves the stock report as a
' download. The existencias action parses the URL date, loads the branch, and builds a timestamped
' file name. It then gets product rows from ExistenciasController, has existenciasDoExcel fill a
' template copy under ~/tmp, and streams that file back. Each fill method writes date and branch
' headers on the first two worksheets, then grows a per-product list on sheet 1 and a per-category
' totals list on sheet 2.
Imports System.Data.Entity
Imports System.Drawing
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Web
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports OfficeOpenXml
Imports SKIA.FuncionesComunes.v14.Texto

Namespace Controllers
    Partial Public Class ReporteController
        Inherits ApiController

        ''' <summary>
        ''' Writes an inventory count into the Inventario template at path; the counted column and
        ''' red highlighting are filled only when IdStatus is "TER", otherwise those cells keep the
        ''' template content.
        ''' </summary>
        Private Sub inventarioDoExcel(path As String, inv As SucursalInventario, allProductos As List(Of ProductoInventarioModel))
            Dim src = HttpContext.Current.Server.MapPath("~/templates/Inventario.v01.xlsx")

            ' Deleting first and copying with overwrite means an earlier file at path is replaced
            ' by a fresh template copy; a missing template makes Copy throw.
            If File.Exists(path) Then
                IO.File.Delete(path)
            End If
            IO.File.Copy(src, path, True)

            Using pck As New ExcelPackage(New FileInfo(path))

            ' Capitalized short day name, a comma, then the FechaMayusculasMinusculas text; both
            ' follow the server culture.
            Dim fecha = MayusculaPrimerLetra(Convert.ToDateTime(inv.FechaInventario).ToString("ddd")) & ", " & FechaMayusculasMinusculas(inv.FechaInventario)

            '*** Worksheet [Inventario]
            Dim ws01 = pck.Workbook.Worksheets(1)

            ws01.Cells("D4").Value = "Fecha: " & fecha
            ws01.Cells("D5").Value = "Sucursal: " & inv.Sucursal.IdAlmacen & " - " & inv.Sucursal.Nombre

            ' Row 9 is the template row. Each pass inserts a row at r, pushing the template row to
            ' r+1, then copies its A:H cells onto row r for the same formatting. For example, the
            ' first product lands on row 9 with the template at 10, and the second on 10 with the
            ' template at 11.
            Dim r = 9
            For Each p In allProductos
                ws01.InsertRow(r, 1)
                ws01.Cells("A" & (r + 1) & ":H" & (r + 1)).Copy(ws01.Cells("A" & r & ":H" & r))

                ws01.Cells(r, 2).Value = p.CategoriaTxt
                ws01.Cells(r, 3).Value = p.CodigoProducto
                ws01.Cells(r, 4).Value = p.ProductoTxt
                ws01.Cells(r, 5).Value = p.CantidadExistencias
                ws01.Cells(r, 6).Value = p.CantidadVenta
                If inv.IdStatus = "TER" Then
                    ws01.Cells(r, 7).Value = p.CantidadInventario

                    Dim fontColor As Color = New Color
                    ' A mismatch between system stock and counted quantity turns columns B through
                    ' G of the row red.
                    If p.CantidadExistencias <> p.CantidadInventario Then
                        fontColor = Color.Red
                        ws01.Cells(r, 2).Style.Font.Color.SetColor(fontColor)
                        ws01.Cells(r, 3).Style.Font.Color.SetColor(fontColor)
                        ws01.Cells(r, 4).Style.Font.Color.SetColor(fontColor)
                        ws01.Cells(r, 5).Style.Font.Color.SetColor(fontColor)
                        ws01.Cells(r, 6).Style.Font.Color.SetColor(fontColor)
                        ws01.Cells(r, 7).Style.Font.Color.SetColor(fontColor)
                    End If
                End If

                r = r + 1
            Next

            '*** Worksheet [Por Categoría]
            Dim ws02 = pck.Workbook.Worksheets(2)

            ws02.Cells("D4").Value = "Fecha: " & fecha
            ws02.Cells("D5").Value = "Sucursal: " & inv.Sucursal.IdAlmacen & " - " & inv.Sucursal.Nombre

            ' Anonymous types with Key fields compare by IdCategoria and CategoriaTxt, so Distinct
            ' keeps one entry per category; sorting by OrdenCategoria is done before duplicates
            ' are dropped.
            Dim categorias = (From p In allProductos Order By p.OrdenCategoria Select New With {Key .IdCategoria = p.IdCategoria, Key .CategoriaTxt = p.CategoriaTxt}).Distinct.ToList

            ' The category sheet's template row is row 10 and grows the same way, copying A:E.
            r = 10

            For Each cat In categorias
                ws02.InsertRow(r, 1)
                ws02.Cells("A" & (r + 1) & ":E" & (r + 1)).Copy(ws02.Cells("A" & r & ":E" & r))

                ws02.Cells(r, 2).Value = cat.CategoriaTxt
                ' Every category comes from allProductos, so each filter matches at least one
                ' product; DefaultIfEmpty would make Sum zero otherwise.
                ws02.Cells(r, 3).Value = (From a In allProductos Where a.IdCategoria = cat.IdCategoria Select a.CantidadExistencias).DefaultIfEmpty.Sum
                ws02.Cells(r, 4).Value = (From a In allProductos Where a.IdCategoria = cat.IdCategoria Select a.CantidadVenta).DefaultIfEmpty.Sum
                If inv.IdStatus = "TER" Then
                    ws02.Cells(r, 5).Value = (From a In allProductos Where a.IdCategoria = cat.IdCategoria Select a.CantidadInventario).DefaultIfEmpty.Sum

                    Dim fontColor As Color = New Color
                    ' Compares this category's stock total in column C with its counted total in
                    ' column E.
                    If ws02.Cells(r, 3).Value <> ws02.Cells(r, 5).Value Then
                        fontColor = Color.Red
                        ws02.Cells(r, 2).Style.Font.Color.SetColor(fontColor)
                        ws02.Cells(r, 3).Style.Font.Color.SetColor(fontColor)
                        ws02.Cells(r, 4).Style.Font.Color.SetColor(fontColor)
                        ws02.Cells(r, 5).Style.Font.Color.SetColor(fontColor)
                    End If
                End If

                r = r + 1
            Next

            ' Writes the filled workbook back to path; End Using disposes the package and releases
            ' the file.
            pck.Save()
            End Using
        End Sub

        ''' <summary>
        ''' Returns the stock report of a branch for the date in the URL as an .xlsx attachment.
        ''' </summary>
        <HttpGet()>
        <Route("reportes/existencias/{idSucursal}/{fechaTxt}")>
        Public Function existencias(<FromUri()> idSucursal As String, <FromUri()> fechaTxt As String) As HttpResponseMessage
            Dim fecha As DateTime = DateFromWebApp(fechaTxt)
            ' Two-digit day, short month name and four-digit year with dots removed and first
            ' letter capitalized, a dot, then 24-hour hour and minute.
            Dim f1 = Convert.ToDateTime(fecha).ToString("dd") & MayusculaPrimerLetra(Convert.ToDateTime(fecha).ToString("MMMyyyy").Replace(".", "")) & "." & Convert.ToDateTime(fecha).ToString("HHmm")
            ' Single throws when no branch, or more than one, has this id.
            Dim suc = _dbEntities.Sucursal.Where(Function(s) s.IdSucursal = idSucursal).Select(Function(s) s).Single()

            ' The trailing timestamp to the second keeps repeated requests from reusing a name in
            ' ~/tmp.
            Dim fileName As String = "Existencias." & suc.IdAlmacen & "-" & suc.Nombre.Replace(" ", "_") & "." & f1 & "." & Now.ToString("yyyyMMddHHmmss") & ".xlsx"
            ' Only lowercase ñ and accented vowels are mapped to plain letters.
            fileName = fileName.Replace("ñ", "n")
            fileName = fileName.Replace("á", "a")
            fileName = fileName.Replace("é", "e")
            fileName = fileName.Replace("í", "i")
            fileName = fileName.Replace("ó", "o")
            fileName = fileName.Replace("ú", "u")
            ' Spaces are replaced; the content-disposition header value below quotes and encodes
            ' any other character of the file name.
            fileName = fileName.Replace(" ", "_")


            Dim filePath = HttpContext.Current.Server.MapPath("~/tmp/" + fileName)

            Dim Controller As New ExistenciasController()
            Dim productos = Controller.getAllExistencias2(idSucursal, fechaTxt)

            existenciasDoExcel(filePath, suc, fecha, productos)

            ' DeleteOnClose removes the temporary workbook from ~/tmp once the stream closes, so
            ' served files do not accumulate.
            Dim fs1 As FileStream
            ' The stream stays open here because StreamContent reads it while sending, and it is
            ' closed when the response is disposed.
            fs1 = New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read, 4096, FileOptions.DeleteOnClose)

            Dim response As HttpResponseMessage = New HttpResponseMessage(HttpStatusCode.OK)
            response.Content = New StreamContent(fs1)
            response.Content.Headers.ContentType = New MediaTypeHeaderValue("application/vnd.openxmlformats-officedocument.spreadsheetml.sheet")
            ' The attachment disposition makes the client save the body under the built file name.
            response.Content.Headers.ContentDisposition = New ContentDispositionHeaderValue("attachment") With {.FileName = fileName}

            Return response
        End Function

        ''' <summary>
        ''' Same template flow as inventarioDoExcel, using the Existencias template and only the
        ''' day-1 stock figure, with no counted column or highlighting.
        ''' </summary>
        Private Sub existenciasDoExcel(path As String, sucursal As Sucursal, fecha As Date, allProductos As List(Of ProductoExistenciaModel))
            Dim src = HttpContext.Current.Server.MapPath("~/templates/Existencias.v01.xlsx")

            If File.Exists(path) Then
                IO.File.Delete(path)
            End If
            IO.File.Copy(src, path, True)

            Using pck As New ExcelPackage(New FileInfo(path))

            Dim fechaTxt = MayusculaPrimerLetra(Convert.ToDateTime(fecha).ToString("ddd")) & ", " & FechaMayusculasMinusculas(fecha)

            '*** Worksheet [Existencias]
            Dim ws01 = pck.Workbook.Worksheets(1)

            ws01.Cells("D4").Value = "Fecha: " & fechaTxt
            ws01.Cells("D5").Value = "Sucursal: " & sucursal.IdAlmacen & " - " & sucursal.Nombre

            ' Row 9 is the template row, grown per product as on the inventory sheet; only columns
            ' B to E are written.
            Dim r = 9
            For Each p In allProductos
                ws01.InsertRow(r, 1)
                ws01.Cells("A" & (r + 1) & ":H" & (r + 1)).Copy(ws01.Cells("A" & r & ":H" & r))

                ws01.Cells(r, 2).Value = p.CategoriaTxt
                ws01.Cells(r, 3).Value = p.CodigoProducto
                ws01.Cells(r, 4).Value = p.ProductoTxt
                ws01.Cells(r, 5).Value = p.CantidadExistenciasDia1

                r = r + 1
            Next

            '*** Worksheet [Por Categoría]
            Dim ws02 = pck.Workbook.Worksheets(2)

            ws02.Cells("D4").Value = "Fecha: " & fechaTxt
            ws02.Cells("D5").Value = "Sucursal: " & sucursal.IdAlmacen & " - " & sucursal.Nombre

            Dim categorias = (From p In allProductos Order By p.OrdenCategoria Select New With {Key .IdCategoria = p.IdCategoria, Key .CategoriaTxt = p.CategoriaTxt}).Distinct.ToList

            r = 10

            For Each cat In categorias
                ws02.InsertRow(r, 1)
                ws02.Cells("A" & (r + 1) & ":E" & (r + 1)).Copy(ws02.Cells("A" & r & ":E" & r))

                ws02.Cells(r, 2).Value = cat.CategoriaTxt
                ' Column C holds the category's total day-1 stock.
                ws02.Cells(r, 3).Value = (From a In allProductos Where a.IdCategoria = cat.IdCategoria Select a.CantidadExistenciasDia1).DefaultIfEmpty.Sum

                r = r + 1
            Next

            ' Must finish before the caller opens the file for streaming.
            pck.Save()
            End Using
        End Sub

    End Class
End Namespace
