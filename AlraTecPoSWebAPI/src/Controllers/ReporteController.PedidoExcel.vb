' Builds an order workbook by copying an Excel template to the target path and filling four
' worksheets with EPPlus: every product, the products in categories "PAST" and "PAY", all other
' products, and quantity totals per category. Each list grows by inserting a row at a fixed start
' row and copying the template row that was pushed below it, so cells under the list move down as
' rows are added. The date, folio and branch header is repeated on each sheet, and the package is
' saved once at the end.
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports System.Web
Imports System.Web.Http
Imports OfficeOpenXml
Imports System.IO
Imports MITETIX.FuncionesComunes.v14
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Web.Http.Description

Namespace Controllers
    Partial Public Class ReporteController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' The template must contain the worksheets read by index below; any earlier file at path
        ''' is replaced.
        ''' </summary>
        Private Sub pedidoDoExcel(ByVal path As String, ByVal pedido As Pedido, allProductos As List(Of ProductoPedidoModel), sucursalTxt As String)
            Dim template = HttpContext.Current.Server.MapPath("~/templates/pedido.v02.xlsx")
            If File.Exists(path) Then
                File.Delete(path)
            End If
            File.Copy(template, path, True)
            Using excel = New ExcelPackage(New FileInfo(path))
            ' The weekday abbreviation from "ddd" follows the current culture and is then
            ' capitalised, giving text like "<Day>, <formatted date>".
            Dim d = Convert.ToDateTime(pedido.Fecha)
            Dim fechaTxt = Texto.MayusculaPrimerLetra(d.ToString("ddd")) & ", " & FechaMayusculasMinusculas(pedido.Fecha)

            Dim sheet = excel.Workbook.Worksheets(1)
            sheet.Cells("C4").Value = "Fecha: " & fechaTxt
            sheet.Cells("C5").Value = "Folio: " & pedido.Folio
            sheet.Cells("C6").Value = "Sucursal: " & sucursalTxt
            ' This cell is written before rows are inserted, so it moves down with the list.
            sheet.Cells("D13").Value = "Fecha Impresión: " & FechaHoraSegundosMayusculasMinusculas(Now)

            ' For the first product a row is inserted at 10 and the template row moves to 11.
            ' A11:H11 is copied up into row 10 and then overwritten. The next product inserts at
            ' 11, pushing the template to 12, so products keep their list order.
            Dim n = 10
            For Each producto In allProductos
                sheet.InsertRow(n, 1)
                sheet.Cells("A" & n + 1 & ":H" & n + 1).Copy(sheet.Cells("A" & n & ":H" & n))
                sheet.Cells(n, 2).Value = producto.CategoriaTxt
                sheet.Cells(n, 3).Value = producto.CodigoProducto
                sheet.Cells(n, 4).Value = producto.ProductoTxt
                sheet.Cells(n, 5).Value = producto.CantidadPedido
                n = n + 1
            Next

            ' These rows are sorted by product code, while the first sheet keeps the incoming
            ' order.
            Dim tortas = allProductos.Where(Function(a) a.IdCategoria = "PAST" Or a.IdCategoria = "PAY").OrderBy(Function(a) a.CodigoProducto).Select(Function(a) a).ToList()

            Dim sheet1 = excel.Workbook.Worksheets(2)
            sheet1.Cells("C3").Value = "Pedido (Pasteles y Pays)"
            sheet1.Cells("C4").Value = "Fecha: " & FechaMayusculasMinusculas(pedido.Fecha) & "         Folio: " & pedido.Folio
            sheet1.Cells("C5").Value = "Suc: " & sucursalTxt
            sheet1.Cells("D14").Value = "Fecha Impresión: " & FechaHoraSegundosMayusculasMinusculas(Now)

            n = 10
            For Each producto In tortas
                sheet1.InsertRow(n, 1)
                sheet1.Cells("A" & n + 1 & ":H" & n + 1).Copy(sheet1.Cells("A" & n & ":H" & n))
                sheet1.Cells(n, 2).Value = producto.CategoriaTxt
                sheet1.Cells(n, 3).Value = producto.CodigoProducto
                sheet1.Cells(n, 4).Value = producto.ProductoTxt
                sheet1.Cells(n, 5).Value = producto.CantidadPedido
                sheet1.Row(n).Height = 22
                n = n + 1
            Next

            ' This filter is the exact negation of the one above, so each product lands on exactly
            ' one of these two sheets.
            Dim individuales = allProductos.Where(Function(a) a.IdCategoria <> "PAST" And a.IdCategoria <> "PAY").OrderBy(Function(a) a.CodigoProducto).Select(Function(a) a).ToList()

            Dim sheet2 = excel.Workbook.Worksheets(3)
            sheet2.Cells("C3").Value = "Pedido (Individuales)"
            sheet2.Cells("C4").Value = "Fecha: " & FechaMayusculasMinusculas(pedido.Fecha) & "         Folio: " & pedido.Folio
            sheet2.Cells("C5").Value = "Suc: " & sucursalTxt
            sheet2.Cells("D14").Value = "Fecha Impresión: " & FechaHoraSegundosMayusculasMinusculas(Now)

            n = 10
            For Each producto In individuales
                sheet2.InsertRow(n, 1)
                sheet2.Cells("A" & n + 1 & ":H" & n + 1).Copy(sheet2.Cells("A" & n & ":H" & n))
                sheet2.Cells(n, 2).Value = producto.CategoriaTxt
                sheet2.Cells(n, 3).Value = producto.CodigoProducto
                sheet2.Cells(n, 4).Value = producto.ProductoTxt
                sheet2.Cells(n, 5).Value = producto.CantidadPedido
                sheet2.Row(n).Height = 22
                n = n + 1
            Next


            Dim sheet3 = excel.Workbook.Worksheets(4)
            sheet3.Cells("D4").Value = "Fecha: " & fechaTxt
            sheet3.Cells("D5").Value = "Folio: " & pedido.Folio
            sheet3.Cells("D6").Value = "Sucursal: " & sucursalTxt

            ' Distinct compares the anonymous type by its Key fields and keeps the first
            ' occurrence, so the sorted category order survives.
            Dim categorias = allProductos.OrderBy(Function(p) p.OrdenCategoria).Select(Function(p) New With {Key p.IdCategoria, Key p.CategoriaTxt}).Distinct().ToList()

            n = 11
            For Each cat In categorias
                sheet3.InsertRow(n, 1)
                ' This sheet copies only columns A to E.
                sheet3.Cells("A" & n + 1 & ":E" & n + 1).Copy(sheet3.Cells("A" & n & ":E" & n))
                sheet3.Cells(n, 2).Value = cat.CategoriaTxt
                Dim t = sheet3.Cells(n, 3)
                ' DefaultIfEmpty makes an empty match sum to zero.
                t.Value = allProductos.Where(Function(a) a.IdCategoria = cat.IdCategoria).Select(Function(a) a.CantidadPedido).DefaultIfEmpty().Sum()
                n = n + 1
            Next

            ' The package was opened on the copied file, so Save writes to path.
            excel.Save()
            End Using
        End Sub

    End Class


End Namespace
