' Builds the stock-by-branch Excel report from a template workbook. The helper copies the template
' to the target path and fills two worksheets. The first lists each product flagged for branches
' with status A, one row per product, with one quantity column per branch. The second sums those
' quantities per category, using the same branch columns. Rows are inserted above a template row
' and take its formatting, so the rows below the data keep their layout while being pushed down,
' and the workbook is saved in place at the end of the Using block.
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports System.Web
Imports System.Drawing
Imports OfficeOpenXml
Imports OfficeOpenXml.Style
Imports System.Net.Http
Imports System.Web.Hosting
Imports System.IO

Namespace Controllers
    Partial Public Class ReporteController
        Inherits ApiController

#Region "Auxiliares"

        ''' <summary>
        ''' allExistencias holds one entry per branch, each with its own quantity list, and its
        ''' order sets the column order on both sheets. The file at path is replaced by a fresh copy
        ''' of the template.
        ''' </summary>
        Private Sub existenciasPorSucursalDoExcel(path As String, fecha As Date, allExistencias As List(Of ProductosPorSucursalModel), allSucursales As List(Of SucursalModel))
            Dim fechaTxt As String

            Dim rutaPlantillaPoliza As String = System.Web.HttpContext.Current.Server.MapPath("~/templates/ExistenciasPorSucursal.v01.xlsx")

            Dim fillColorEncabezado As Color = ColorTranslator.FromHtml("#D9D9D9")

            ' The template itself is never edited: EPPlus opens and saves only the copy at path.
            If (System.IO.File.Exists(path)) Then
                System.IO.File.Delete(path)
            End If
            System.IO.File.Copy(rutaPlantillaPoliza, path, True)

            Using pack As ExcelPackage = New ExcelPackage(New System.IO.FileInfo(path))

            Dim fechaDia As DateTime = Convert.ToDateTime(fecha)
            ' The day abbreviation comes from the current culture and gets its first letter
            ' capitalized, then the date text is added; both sheets show this same string in D4.
            fechaTxt = SKIA.FuncionesComunes.v14.Texto.MayusculaPrimerLetra(fechaDia.ToString("ddd")) & ", " & GlobalFunctions.FechaMayusculasMinusculas(fecha)

            Dim wsHoja1 As ExcelWorksheet = pack.Workbook.Worksheets(1)

            wsHoja1.Cells("D4").Value = "Fecha: " & fechaTxt

            ' Ordering by code length before the code itself makes numeric codes sort by value,
            ' e.g. 9, 10, 100 instead of the text order 10, 100, 9.
            Dim allProductos As List(Of ProductoModel) = (From p In _dbEntities.Producto
                                                          Where p.Sucursal = True And p.IdStatus = "A"
                                                          Order By p.CodigoProducto.Length, p.CodigoProducto
                                                          Select New ProductoModel With {
                                                              .IdProducto = p.IdProducto,
                                                              .CodigoProducto = p.CodigoProducto,
                                                              .IdCategoria = p.IdCategoria,
                                                              .CategoriaTxt = p.Categoria.Nombre,
                                                              .IdStatus = p.IdStatus,
                                                              .Nombre = p.Nombre}).ToList

            ' Row 9 is the first data row, just below header row 8.
            Dim posSta As Integer = 9

            For Each c In allProductos
                ' Inserting at posSta pushes the template row down one, then its A:Z formatting is
                ' copied back into the new row. With three products, rows 9 to 11 get data and the
                ' original row 9 ends up at row 12.
                wsHoja1.InsertRow(posSta, 1)
                wsHoja1.Cells("A" & posSta + 1 & ":Z" & posSta + 1).Copy(wsHoja1.Cells("A" & posSta & ":Z" & posSta))

                wsHoja1.Cells(posSta, 2).Value = c.CategoriaTxt
                wsHoja1.Cells(posSta, 3).Value = c.CodigoProducto
                wsHoja1.Cells(posSta, 4).Value = c.Nombre

                posSta += 1
            Next

            ' Branch columns start at E (5) on sheet 1, after the product columns B to D.
            Dim pos As Integer = 5
            Dim allCategorias As New Dictionary(Of String, Integer)
            Dim filaCategoria As Integer

            For Each pbs In allExistencias
                posSta = 9
                wsHoja1.Cells(8, pos).Style.Border.Left.Style = ExcelBorderStyle.Thin
                wsHoja1.Cells(8, pos).Style.Border.Bottom.Style = ExcelBorderStyle.Thick
                wsHoja1.Cells(8, pos).Style.Border.Top.Style = ExcelBorderStyle.Thick
                ' True only for the final branch column. With three branches, pos runs 5, 6, 7,
                ' and column 7 gets the thick right edge that closes the table.
                If pos = 5 + allExistencias.Count - 1 Then
                    wsHoja1.Cells(8, pos).Style.Border.Right.Style = ExcelBorderStyle.Thick
                End If

                wsHoja1.Cells(8, pos).Style.Fill.PatternType = ExcelFillStyle.Solid
                wsHoja1.Cells(8, pos).Style.Fill.BackgroundColor.SetColor(fillColorEncabezado)
                wsHoja1.Cells(8, pos).Style.Font.Bold = True

                ' The lookup returns the branch name itself when it appears in allSucursales, else
                ' Nothing, which leaves the header blank.
                wsHoja1.Cells(8, pos).Value = (From s In allSucursales Where s.Nombre = pbs.Sucursal Select s.Nombre).FirstOrDefault

                For Each dato In allProductos
                    wsHoja1.Cells(posSta, pos).Style.Border.Left.Style = ExcelBorderStyle.Thin
                    wsHoja1.Cells(posSta, pos).Style.Border.Top.Style = ExcelBorderStyle.Thin
                    wsHoja1.Cells(posSta, pos).Style.Border.Bottom.Style = ExcelBorderStyle.Thin
                    If pos = 5 + allExistencias.Count - 1 Then
                        wsHoja1.Cells(posSta, pos).Style.Border.Right.Style = ExcelBorderStyle.Thick
                    End If
                    ' A product missing from this branch's list gets FirstOrDefault's default
                    ' value, so every product row is written in every branch column.
                    wsHoja1.Cells(posSta, pos).Value = (From e In pbs.AllExistencias Where e.IdProducto = dato.IdProducto Select e.CantidadExistencias).FirstOrDefault

                    posSta += 1
                Next
                ' After the loop, posSta is the first row below the products, where the template
                ' row was pushed. That row and the next get borders, the lower one with a thick
                ' bottom edge.
                wsHoja1.Cells(posSta, pos).Style.Border.Left.Style = ExcelBorderStyle.Thin
                wsHoja1.Cells(posSta, pos).Style.Border.Top.Style = ExcelBorderStyle.Thin
                wsHoja1.Cells(posSta, pos).Style.Border.Bottom.Style = ExcelBorderStyle.Thin
                wsHoja1.Cells(posSta, pos).Style.Border.Right.Style = ExcelBorderStyle.Thin

                wsHoja1.Cells(posSta + 1, pos).Style.Border.Left.Style = ExcelBorderStyle.Thin
                wsHoja1.Cells(posSta + 1, pos).Style.Border.Top.Style = ExcelBorderStyle.Thin
                wsHoja1.Cells(posSta + 1, pos).Style.Border.Bottom.Style = ExcelBorderStyle.Thick
                If pos = 5 + allExistencias.Count - 1 Then
                    wsHoja1.Cells(posSta, pos).Style.Border.Right.Style = ExcelBorderStyle.Thick
                    wsHoja1.Cells(posSta + 1, pos).Style.Border.Right.Style = ExcelBorderStyle.Thick
                Else
                    wsHoja1.Cells(posSta, pos).Style.Border.Right.Style = ExcelBorderStyle.Thin
                    wsHoja1.Cells(posSta + 1, pos).Style.Border.Right.Style = ExcelBorderStyle.Thin
                End If

                pos += 1
            Next

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Hoja 2'
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            posSta = 9
            ' Sheet 2 uses the same layout, with data starting again at row 9 below header row 8.
            Dim wsHoja2 As ExcelWorksheet = pack.Workbook.Worksheets(2)


            ' Sheet 2 takes its category list from every branch, so a category missing from the
            ' first branch still gets a row. An empty allExistencias throws here.
            Dim tmpDato As ProductosPorSucursalModel = allExistencias(0)

            ' Maps category text to its sheet row, so each branch column writes its sum to the
            ' right row. It is keyed by text, so two ids sharing one text make Add throw.
            Dim cat As New Dictionary(Of String, Integer)

            wsHoja2.Cells("D4").Value = "Fecha: " & fechaTxt

            ' Distinct works on the (id, text) pair after sorting by OrdenCategoria, so the
            ' category rows follow that order.
            Dim allCategoriasProductos = (From p In allExistencias.SelectMany(Function(x) x.AllExistencias) Order By p.OrdenCategoria Select IdCategoriaProducto = p.IdCategoria, p.CategoriaTxt).Distinct.ToList

            For Each de In allCategoriasProductos
                cat.Add(de.CategoriaTxt, posSta)
                wsHoja2.InsertRow(posSta, 1)
                wsHoja2.Cells("A" & posSta + 1 & ":Z" & posSta + 1).Copy(wsHoja2.Cells("A" & posSta & ":Z" & posSta))
                wsHoja2.Cells(posSta, 2).Value = de.CategoriaTxt
                posSta += 1
            Next

            ' Branch columns start at C (3) here, right after the category column B.
            pos = 3

            For Each pbs In allExistencias
                wsHoja2.Cells(8, pos).Style.Border.Left.Style = ExcelBorderStyle.Thin
                wsHoja2.Cells(8, pos).Style.Border.Bottom.Style = ExcelBorderStyle.Thick
                wsHoja2.Cells(8, pos).Style.Border.Top.Style = ExcelBorderStyle.Thick
                If pos = 3 + allExistencias.Count - 1 Then
                    wsHoja2.Cells(8, pos).Style.Border.Right.Style = ExcelBorderStyle.Thick
                End If

                wsHoja2.Cells(8, pos).Style.Fill.PatternType = ExcelFillStyle.Solid
                wsHoja2.Cells(8, pos).Style.Fill.BackgroundColor.SetColor(fillColorEncabezado)
                wsHoja2.Cells(8, pos).Style.Font.Bold = True

                wsHoja2.Cells(8, pos).Value = (From s In allSucursales Where s.Nombre = pbs.Sucursal Select s.Nombre).FirstOrDefault

                For Each c In allCategoriasProductos
                    ' Each category row was fixed when the rows were inserted, so every branch
                    ' writes to the same row for a given category.
                    filaCategoria = cat(c.CategoriaTxt)

                    wsHoja2.Cells(filaCategoria, pos).Style.Border.Left.Style = ExcelBorderStyle.Thin
                    wsHoja2.Cells(filaCategoria, pos).Style.Border.Top.Style = ExcelBorderStyle.Thin
                    wsHoja2.Cells(filaCategoria, pos).Style.Border.Bottom.Style = ExcelBorderStyle.Thin
                    If pos = 3 + allExistencias.Count - 1 Then
                        wsHoja2.Cells(filaCategoria, pos).Style.Border.Right.Style = ExcelBorderStyle.Thick
                    End If
                    ' Adds up every product quantity of this category for the branch; a branch
                    ' with no products in the category writes 0.
                    wsHoja2.Cells(filaCategoria, pos).Value = (From a In pbs.AllExistencias Where a.IdCategoria = c.IdCategoriaProducto Select a.CantidadExistencias).DefaultIfEmpty.Sum
                Next

                ' The three rows below the categories get borders, the last with a thick bottom
                ' edge; the final branch column also gets thick right edges on them.
                wsHoja2.Cells(posSta, pos).Style.Border.Left.Style = ExcelBorderStyle.Thin
                wsHoja2.Cells(posSta, pos).Style.Border.Top.Style = ExcelBorderStyle.Thin
                wsHoja2.Cells(posSta, pos).Style.Border.Bottom.Style = ExcelBorderStyle.Thin

                wsHoja2.Cells(posSta + 1, pos).Style.Border.Left.Style = ExcelBorderStyle.Thin
                wsHoja2.Cells(posSta + 1, pos).Style.Border.Top.Style = ExcelBorderStyle.Thin
                wsHoja2.Cells(posSta + 1, pos).Style.Border.Bottom.Style = ExcelBorderStyle.Thin

                wsHoja2.Cells(posSta + 2, pos).Style.Border.Left.Style = ExcelBorderStyle.Thin
                wsHoja2.Cells(posSta + 2, pos).Style.Border.Top.Style = ExcelBorderStyle.Thin
                wsHoja2.Cells(posSta + 2, pos).Style.Border.Bottom.Style = ExcelBorderStyle.Thick

                If pos = 3 + allExistencias.Count - 1 Then
                    wsHoja2.Cells(posSta, pos).Style.Border.Right.Style = ExcelBorderStyle.Thick
                    wsHoja2.Cells(posSta + 1, pos).Style.Border.Right.Style = ExcelBorderStyle.Thick
                    wsHoja2.Cells(posSta + 2, pos).Style.Border.Right.Style = ExcelBorderStyle.Thick
                Else
                    wsHoja2.Cells(posSta, pos).Style.Border.Right.Style = ExcelBorderStyle.Thin
                    wsHoja2.Cells(posSta + 1, pos).Style.Border.Right.Style = ExcelBorderStyle.Thin
                    wsHoja2.Cells(posSta + 2, pos).Style.Border.Right.Style = ExcelBorderStyle.Thin
                End If
                pos += 1
            Next


            ' Writes the filled workbook back to path, the file the package was opened from.
            pack.Save()
            End Using
        End Sub

#End Region

    End Class
End Namespace
