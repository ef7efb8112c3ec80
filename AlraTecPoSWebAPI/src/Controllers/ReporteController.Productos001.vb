' Builds a product list as an Excel download. The GET action filters products by status and
' category and orders them, then passes the list to a helper that fills a copy of an xlsx template
' using EPPlus (OfficeOpenXml). The helper writes one row per product on one worksheet, and one
' row per category with its product count on another. The helper must finish saving before the
' action opens the file, because the file only exists once the helper has written it. The file is
' then streamed back and deleted when its stream closes.
Imports System.IO
Imports System.Linq
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Web.Http
Imports AlraTec.PoS.WebAPI.Models
Imports AlraTec.PoS.WebAPI.Models.ReportModels
Imports AlraTec.PoS.ClassLibrary
Imports System.Web


Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.Owin
Imports Microsoft.Owin.Security
Imports System.Data.Entity
Imports System.Net.Http.Headers
Imports OfficeOpenXml


Imports AlraTec.PoS.ClassLibrary.ModelValModels
Imports AlraTec.PoS.WebAPI.Models.Customs
Imports EntiDbContext = AlraTec.PoS.ClassLibrary.AlraTecPoSEntities
Imports System.Data.Entity.Core.Objects
Imports System.Data.Entity.Infrastructure
Imports Microsoft.AspNet.Identity.EntityFramework
Imports AlraTec.PoS.WebAPI.Models.Filters
Imports AlraTec.PoS.WebAPI.Models.ComboModels
Imports System.Data.Entity.SqlServer
Imports System.Security.Claims
Imports System.Security.Cryptography
Imports MITETIX.PrintTicket._50mm
Imports MITETIX.FuncionesComunes.v14
Imports AlraTec.PoS.WebAPI.Models.ReportModels.Filters
Imports AlraTec.PoS.WebAPI.Models.VentaModels.Filters

Namespace Controllers
    Partial Public Class ReporteController
        Inherits System.Web.Http.ApiController


        ''' <summary>
        ''' All route values arrive as strings. A category of "-" means no category filter and "PyP"
        ''' selects two fixed categories. A status of "-" means both A and I, and a weight flag of
        ''' "1" switches to the weight template.
        ''' </summary>
        <HttpGet>
        <Route("reportes/productos/001/{idCategoria}/{idStatus}/{mostrarPesoEnKilos}")>
        Public Function productos001(
            <FromUri> idCategoria As String,
            <FromUri> idStatus As String,
            <FromUri> mostrarPesoEnKilos As String
        ) As HttpResponseMessage

            Dim filtroIdCategoria = idCategoria
            Dim fileNameExcel = "Productos." & Now.ToString("yyyyMMddHHmmss") & ".xlsx"
            fileNameExcel = fileNameExcel.Replace("ñ", "n")
            fileNameExcel = fileNameExcel.Replace("á", "a")
            fileNameExcel = fileNameExcel.Replace("é", "e")
            fileNameExcel = fileNameExcel.Replace("í", "i")
            fileNameExcel = fileNameExcel.Replace("ó", "o")
            fileNameExcel = fileNameExcel.Replace("ú", "u")
            fileNameExcel = fileNameExcel.Replace(" ", "_")
            ' The GUID prefix gives concurrent requests different paths under ~/tmp, while the
            ' client still sees only fileNameExcel as the download name.
            Dim dest As String = System.Web.HttpContext.Current.Server.MapPath("~/tmp/" & System.Guid.NewGuid().ToString("N") & "." & fileNameExcel)

            Dim filtroIdStatus As New List(Of String)

            ' "-" expands to the two statuses A and I. Any other value is used as the single
            ' status to match.
            If idStatus = "-" Then
                filtroIdStatus.Add("A")
                filtroIdStatus.Add("I")
            Else
                filtroIdStatus.Add(idStatus)
            End If

            ' Ordering by code length and then by code puts short numeric codes first, so "9"
            ' sorts before "10" because length 1 is less than 2. ToList runs the query, so the
            ' category filters below work in memory.
            Dim query = _dbEntities.Producto _
                .Where(Function(p) filtroIdStatus.Contains(p.IdStatus)) _
                .OrderBy(Function(p) p.CodigoProducto.Length) _
                .ThenBy(Function(p) p.CodigoProducto) _
                .Select(Function(p) New ProductoReporteModel With {
                    .CodigoProducto = p.CodigoProducto,
                    .Nombre = p.Nombre,
                    .PesoEnKilos = p.PesoEnKilos,
                    .IdCategoria = p.IdCategoria,
                    .CategoriaTxt = p.Categoria.Nombre,
                    .OrdenCategoria = CInt(p.Categoria.Orden)
                }) _
                .ToList()

            ' "PyP" keeps only categories PAST and PAY, sorted by category order and then by name.
            ' Any other value except "-" keeps that single category sorted by name, which replaces
            ' the code ordering.
            If filtroIdCategoria = "PyP" Then
                query = query.Where(Function(p) {"PAST", "PAY"}.Contains(p.IdCategoria)).OrderBy(Function(p) p.OrdenCategoria).ThenBy(Function(p) p.Nombre).Select(Function(p) p).ToList

            ElseIf filtroIdCategoria <> "-" Then
                query = query.Where(Function(p) p.IdCategoria = filtroIdCategoria).OrderBy(Function(p) p.Nombre).Select(Function(p) p).ToList
            End If

            productos001DoExcel(dest, mostrarPesoEnKilos, query)

            Dim result As HttpResponseMessage
            Dim stream As FileStream

            ' DeleteOnClose removes the temporary file once the response content stream is
            ' disposed, so nothing is left in ~/tmp.
            stream = New FileStream(dest, FileMode.Open, FileAccess.Read, FileShare.Read, 4096, FileOptions.DeleteOnClose)
            result = New HttpResponseMessage(HttpStatusCode.OK)
            result.Content = New StreamContent(stream)
            result.Content.Headers.ContentType = New MediaTypeHeaderValue("application/vnd.openxmlformats-officedocument.spreadsheetml.sheet")
            result.Content.Headers.Add("content-disposition", "attachment; filename=" & fileNameExcel)
            Return result

        End Function


        Private Sub productos001DoExcel(path As String, mostrarPesoEnKilos As String, allProductos As List(Of ProductoReporteModel))
            Dim templateLocation As String = ""

            ' Only "1" selects the weight template. Any other value uses the plain template, and
            ' the weight column is then left empty in the loop below.
            If mostrarPesoEnKilos = "1" Then
                templateLocation = System.Web.HttpContext.Current.Server.MapPath("~/templates/ProductosConPesoEnKilos.v01.xlsx")
            Else

                templateLocation = System.Web.HttpContext.Current.Server.MapPath("~/templates/Productos.v01.xlsx")

            End If

            ' Any existing file at this path is removed before the template copy is written over
            ' it.
            If System.IO.File.Exists(path) Then
                System.IO.File.Delete(path)
            End If

            System.IO.File.Copy(templateLocation, path, True)

            Dim newFile As New System.IO.FileInfo(path)
            Using excelPackage = New ExcelPackage(newFile)

            Dim excelWorksheet = excelPackage.Workbook.Worksheets(1)
            ' Product rows start at row 8 of Worksheets(1). The template's styled row sits at that
            ' position.
            Dim index As Integer = 8

            For Each p In allProductos
                ' Inserting a row at index pushes the styled template row down to index + 1.
                ' Copying A:Z from it back into the new row carries the formatting, so the
                ' template row always stays just below the data. For example, product one goes in
                ' row 8 and the template moves to row 9, then product two goes in row 9 and the
                ' template moves to row 10.
                excelWorksheet.InsertRow(index, 1)
                excelWorksheet.Cells("A" & index + 1 & ":" & "Z" & index + 1).Copy(excelWorksheet.Cells("A" & index & ":" & "Z" & index))

                ' CATEGORIA
                excelWorksheet.Cells(index, 2).Value = p.CategoriaTxt

                ' PRODUCTO
                excelWorksheet.Cells(index, 3).Value = p.CodigoProducto
                excelWorksheet.Cells(index, 4).Value = p.Nombre

                If mostrarPesoEnKilos = "1" Then
                    excelWorksheet.Cells(index, 5).Value = p.PesoEnKilos
                End If

                index += 1
            Next

            excelWorksheet = excelPackage.Workbook.Worksheets(2)
            ' Distinct on this anonymous type compares by both Key fields, which gives one entry
            ' per category in category order.
            Dim categorias = allProductos.OrderBy(Function(p) p.OrdenCategoria).Select(Function(p) New With {Key .IdCategoria = p.IdCategoria, Key .CategoriaTxt = p.CategoriaTxt}).Distinct().ToList()
            ' The category sheet uses the same insert-and-copy pattern, starting at row 9 and
            ' copying columns A:E.
            index = 9

            For Each categoria In categorias
                excelWorksheet.InsertRow(index, 1)
                excelWorksheet.Cells("A" & index + 1 & ":" & "E" & index + 1).Copy(excelWorksheet.Cells("A" & index & ":" & "E" & index))

                ' CATEGORIA
                excelWorksheet.Cells(index, 2).Value = categoria.CategoriaTxt

                ' Each category was taken from allProductos, so at least one product matches it.
                ' The value is its product count, for example 3 for a category holding three
                ' products.
                excelWorksheet.Cells(index, 3).Value = allProductos.Where(Function(a) a.IdCategoria = categoria.IdCategoria).Select(Function(a) a.CodigoProducto).DefaultIfEmpty("").Count

                index += 1
            Next


            ' Save writes the workbook back to path, which the action then opens for streaming.
            excelPackage.Save()
            End Using

        End Sub

    End Class
End Namespace
