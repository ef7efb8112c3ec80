Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary

Imports AlraTec.PoS.WebAPI.Models
Imports System.Web
Imports OfficeOpenXml
Imports System.IO
Imports System.Data.Entity
Imports System.Web.Http.Description
Imports SKIA.PrintTicket
Imports System.Net.Http.Headers
Imports System.ServiceModel.Channels
Imports SKIA.FuncionesComunes.v14
Imports AlraTec.PoS.CFDI
Imports AlraTec.PoS.CFDI_v4

Namespace Controllers
    Partial Public Class ReporteController
        Inherits System.Web.Http.ApiController

#Region "Altas"


        ''' <summary>
        ''' Builds an Excel report of every alta product in a date range and streams it as a
        ''' download. The scope can be one branch, all branches ("000"), the "PLS" chain or a
        ''' concession given as "C:" plus its id. The steps run in order: header text, file name,
        ''' branch id list, altas and their products, then the workbook.
        ''' </summary>
        <HttpGet>
        <Route("reportes/altasPorFechaSucursal/{idSucursal}/{fechaInicialTxt}/{fechaFinalTxt}/{idUsuario}")>
        Public Function altasPorFechaSucursal(<FromUri> idSucursal As String, <FromUri> fechaInicialTxt As String, <FromUri> fechaFinalTxt As String, <FromUri> idUsuario As Integer) As HttpResponseMessage
            ' sucursalTxt feeds both the file name and the "Sucursal:" header cells, so it is
            ' resolved before the file name is built.
            Dim sucursalTxt As String = ""

            'Por sucursal
            If idSucursal = "000" Then
                sucursalTxt = "Todas"
            Else
                ' SingleOrDefault gives Nothing for ids that are not branches, such as "PLS" or a
                ' concession key, and those fall to the checks below.
                Dim sucursal = _dbEntities.Sucursal.Where(Function(s) s.IdSucursal = idSucursal).Select(Function(s) s).SingleOrDefault
                If sucursal Is Nothing Then
                    If idSucursal = "PLS" Then
                        sucursalTxt = "Sucursales PLS"
                    ElseIf idSucursal.Contains(":") Then
                        ' The text after the first colon is the concession id, so "C:12" gives
                        ' "12". When no concession has that id, the If operator falls back to the
                        ' id text itself.
                        Dim idConcesion As String = idSucursal.Split(":")(1)
                        sucursalTxt = If(_dbEntities.Concesion.Where(Function(c) c.IdConcesion = idConcesion).Select(Function(c) c.Nombre).SingleOrDefault, idConcesion)
                    Else
                        ' Any other unknown id is shown as given.
                        sucursalTxt = idSucursal
                    End If
                Else
                    sucursalTxt = sucursal.IdAlmacen & " - " & sucursal.Nombre
                End If
            End If

            Dim fechaInicial As Date = DateFromWebApp(fechaInicialTxt)
            Dim fechaFinal As Date = DateFromWebApp(fechaFinalTxt)
            ' Both dates use year, abbreviated month and day, uppercased with dots removed. The
            ' timestamp to the second keeps repeated requests from sharing a name.
            Dim fileName As String = "AltasPorFechaSucursal." & sucursalTxt.Replace(" - ", "-").Replace(" ", "_") & "." & fechaInicial.ToString("yyyyMMMdd").ToUpper.Replace(".", "") & "-" & fechaFinal.ToString("yyyyMMMdd").ToUpper.Replace(".", "") & "." & Now().ToString("yyyyMMddHHmmss") & ".xlsx"

            ' Lowercase accented vowels and ñ are folded to plain letters, and spaces become
            ' underscores. Uppercase accented letters pass through unchanged.
            fileName = fileName.Replace("ñ", "n")
            fileName = fileName.Replace("á", "a")
            fileName = fileName.Replace("é", "e")
            fileName = fileName.Replace("í", "i")
            fileName = fileName.Replace("ó", "o")
            fileName = fileName.Replace("ú", "u")
            fileName = fileName.Replace(" ", "_")
            ' File.Copy in the helper needs the application's tmp folder to exist, or it throws.
            Dim path As String = HttpContext.Current.Server.MapPath("~/tmp/" & fileName)

            ' The end date moves one day later and is compared with "<" below, so altas at any
            ' time on the final day count. A range from the 1st to the 3rd reads from the 1st at
            ' midnight up to, but not including, the 4th.
            Dim fechaFinalConsulta As Date = fechaFinal.AddDays(1)
            Dim allSucursales As New List(Of String)

            'Traer todas las sucursales
            If idSucursal = "000" Then
                ' In the all-branches case, the active branches available to idUsuario are
                ' expanded, leaving out the "000" entry itself.
                Dim sucursalControl As New SucursalController
                Dim sucursales As List(Of SucursalModel) = sucursalControl.getAllSucursalesActivas2(idUsuario).Where(Function(s) Not s.IdSucursal = "000").Select(Function(s) s).ToList
                ' sucursalTxt is rebuilt as a comma-separated list of branch names. The sheet
                ' headers then list each branch, while the file name, already built, keeps
                ' "Todas".
                sucursalTxt = ""
                For Each sucursal In sucursales
                    allSucursales.Add(sucursal.IdSucursal)
                    If sucursalTxt.Length > 0 Then sucursalTxt &= ", "
                    sucursalTxt &= sucursal.Nombre
                Next
            Else

                'Si es una cadena
                If idSucursal = "PLS" Then
                    ' In the chain case, only active branches whose concession text equals the
                    ' fixed name in the filter are kept.
                    Dim sucursalControl As New SucursalController
                    Dim sucursales As List(Of SucursalModel) = sucursalControl.getAllSucursalesActivas2(idUsuario).Where(Function(s) Not s.IdSucursal = "000" And s.ConcesionTxt = "Payless Shoesource México").Select(Function(s) s).ToList()
                    For Each sucursal In sucursales
                        allSucursales.Add(sucursal.IdSucursal)
                    Next
                    'Si es una cadena
                ElseIf idSucursal.Contains("C:") Then
                    ' In the concession case, branches whose IdConcesion matches the id after the
                    ' colon are kept. An unmatched id leaves the list empty, so the report has no
                    ' data rows.
                    Dim idConcesion As String = idSucursal.Split(":")(1)
                    Dim sucursalControl As New SucursalController
                    Dim sucursales As List(Of SucursalModel) = sucursalControl.getAllSucursalesActivas2(idUsuario).Where(Function(s) s.IdConcesion = idConcesion).Select(Function(s) s).ToList()
                    For Each sucursal In sucursales
                        allSucursales.Add(sucursal.IdSucursal)
                    Next
                Else
                    ' A single branch id is used directly, even when no Sucursal row matched it
                    ' above.
                    allSucursales.Add(idSucursal)
                End If
            End If

            ' Contains on the in-memory id list becomes a membership test inside the database
            ' query. An empty list returns no altas.
            Dim allAltas As List(Of Alta) = _dbEntities.Alta.Where(Function(i) i.Fecha >= fechaInicial AndAlso i.Fecha < fechaFinalConsulta AndAlso allSucursales.Contains(i.IdSucursal)).Select(Function(i) i).ToList
            Dim controlAlta As New AltaController


            'Por producto
            Dim allProductos As New List(Of ProductoAltaModel)
            ' Products load with one call per alta and are appended alta by alta, so rows from the
            ' same alta stay together.
            For Each itemAlta In allAltas
                Dim productos As List(Of ProductoAltaModel) = controlAlta.getAllAltaProductos(itemAlta.IdAlta)
                allProductos.AddRange(productos)
            Next

            ' The workbook must be saved and closed before the file is reopened for the response.
            altasPorFechaSucursalDoExcel(path, sucursalTxt, fechaInicial, fechaFinal, allProductos)

            ' DeleteOnClose removes the temp file once the response stream is disposed after
            ' sending.
            Dim stream = New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read, 4096, FileOptions.DeleteOnClose)
            Dim response As New HttpResponseMessage(HttpStatusCode.OK)

            response.Content = New StreamContent(stream)
            response.Content.Headers.ContentType = New  _
                   System.Net.Http.Headers.MediaTypeHeaderValue _
                   ("application/vnd.openxmlformats-officedocument.spreadsheetml.sheet")
            response.Content.Headers.ContentDisposition = New ContentDispositionHeaderValue("attachment") With {.FileName = fileName}
            Return response
        End Function
        ''' <summary>
        ''' Copies the template to path, writes a detail sheet with one row per product and a
        ''' summary sheet with one total per category, then saves.
        ''' </summary>
        Private Sub altasPorFechaSucursalDoExcel(path As String, sucursalTxt As String, fechaInicial As Date, fechaFinal As Date, allProductos As List(Of ProductoAltaModel))
            Dim template As String = HttpContext.Current.Server.MapPath("~/templates/AltasPorFechaSucursal.v01.xlsx")
            ' An earlier file under the same name is removed before the template is copied.
            If System.IO.File.Exists(path) Then System.IO.File.Delete(path)
            System.IO.File.Copy(template, path, True)
            Dim fileInfo As New FileInfo(path)
            Using excelPackage As New ExcelPackage(fileInfo)


            '##########################################HOJA 1
            Dim worksheet As ExcelWorksheet = excelPackage.Workbook.Worksheets(1)


            worksheet.Cells("E4").Value = "Sucursal: " & sucursalTxt
            ' Each end of the range is shown as its abbreviated weekday, with the first letter
            ' capitalised, followed by the formatted date.
            worksheet.Cells("E5").Value = "Fechas:  del " & Texto.MayusculaPrimerLetra(Convert.ToDateTime(fechaInicial).ToString("ddd")) & ", " & FechaMayusculasMinusculas(fechaInicial) & " al " & Texto.MayusculaPrimerLetra(Convert.ToDateTime(fechaFinal).ToString("ddd")) & ", " & FechaMayusculasMinusculas(fechaFinal)

            ' Row 9 is the styled template row. Each insert pushes it down, and its columns A to J
            ' are copied into the new row, so each product row keeps the formatting and products
            ' stay in list order above it.
            Dim currentRow As Integer = 9
            For Each alta As ProductoAltaModel In allProductos
                worksheet.InsertRow(currentRow, 1)
                worksheet.Cells("A" & currentRow + 1 & ":J" & currentRow + 1).Copy(worksheet.Cells("A" & currentRow & ":J" & currentRow))


                worksheet.Cells(currentRow, 2).Value = FechaMayusculasMinusculas(alta.Fecha)
                worksheet.Cells(currentRow, 3).Value = alta.IdAlta
                worksheet.Cells(currentRow, 4).Value = alta.Folio
                worksheet.Cells(currentRow, 5).Value = alta.UsuarioCreacion
                worksheet.Cells(currentRow, 6).Value = alta.CategoriaTxt
                worksheet.Cells(currentRow, 7).Value = alta.CodigoProducto
                worksheet.Cells(currentRow, 8).Value = alta.ProductoTxt
                worksheet.Cells(currentRow, 9).Value = alta.CantidadAlta
                worksheet.Cells(currentRow, 10).Value = alta.TipoAltaTxt


                currentRow += 1

            Next


            '##########################################'##########################################'##########################################

            '##########################################'##########################################'##########################################

            '##########################################HOJA 2
            worksheet = excelPackage.Workbook.Worksheets(2)


            ' The summary sheet puts its header cells in column D instead of E.
            worksheet.Cells("D4").Value = "Sucursal: " & sucursalTxt
            worksheet.Cells("D5").Value = "Fechas:  del " & Texto.MayusculaPrimerLetra(Convert.ToDateTime(fechaInicial).ToString("ddd")) & ", " & FechaMayusculasMinusculas(fechaInicial) & " al " & Texto.MayusculaPrimerLetra(Convert.ToDateTime(fechaFinal).ToString("ddd")) & ", " & FechaMayusculasMinusculas(fechaFinal)


            ' Summary rows start at row 10 and copy the template row over columns A to E.
            currentRow = 10

            ' Because the loop variable is Object, the member reads below are late-bound. The Key
            ' fields make Distinct collapse repeated categories, keeping each one's first position
            ' under the OrdenCategoria ordering.
            For Each alta As Object In allProductos.OrderBy(Function(p) p.OrdenCategoria).Select(Function(p) New With {Key p.IdCategoria, Key p.CategoriaTxt}).Distinct.ToList
                worksheet.InsertRow(currentRow, 1)
                worksheet.Cells("A" & currentRow + 1 & ":E" & currentRow + 1).Copy(worksheet.Cells("A" & currentRow & ":E" & currentRow))
                worksheet.Cells(currentRow, 2).Value = alta.CategoriaTxt
                ' Each category total is recomputed over the full product list. Every listed
                ' category came from that list, so at least one product always matches.
                worksheet.Cells(currentRow, 3).Value = allProductos.Where(Function(a) a.IdCategoria = alta.IdCategoria).Sum(Function(a) a.CantidadAlta)
                currentRow += 1

            Next


            '##########################################'##########################################'##########################################


            excelPackage.Save()
            End Using


        End Sub

#End Region

    End Class
End Namespace
