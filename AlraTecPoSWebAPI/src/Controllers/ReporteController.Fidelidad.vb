' Builds loyalty-program Excel reports by copying an .xlsx template to a target path and filling
' it with EPPlus. Two private writers take a list of sale lines and fill a detail sheet and a
' per-category summary sheet. One writes points earned and the other points redeemed, and both use
' the same header and row-insertion layout. The public endpoint maps a points-range key to bounds
' and reads matching web users from _dbEntities. It hands them to usuariosWebDoExcel to write a
' file under ~/tmp, then streams that file back as a download that is deleted when the stream
' closes.
Imports System.Data.Entity
Imports System.Data.Entity.SqlServer
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Web
Imports System.Web.Http
Imports System.Web.Http.Description
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports Newtonsoft.Json
Imports OfficeOpenXml
Imports MITETIX.FuncionesComunes.v14

Namespace Controllers
    Partial Public Class ReporteController
        Inherits System.Web.Http.ApiController

#Region "Fidelidad.PuntosOtorgados.v01"
        ''' <summary>
        ''' Writes the earned-points report to path, replacing any file already there. sucursalTxt
        ''' and the two dates only go into the headers, so filtering allProductos is left to the
        ''' caller.
        ''' </summary>
        Private Sub puntosOtorgadosPorFechaSucursalDoExcel(ByVal path As String,
                                                           ByVal sucursalTxt As String, ByVal fechaInicial As DateTime, ByVal fechaFinal As DateTime,
                                                           ByVal allProductos As List(Of VentaReporteModel))

            'Source file in application.
            Dim source As String = HttpContext.Current.Server.MapPath("~/templates/Fidelidad.PuntosOtorgados.v01.xlsx")

            ' Deleting first and then copying with overwrite means the workbook always starts as
            ' an exact copy of the template.
            If System.IO.File.Exists(path) Then
                System.IO.File.Delete(path)
            End If
            File.Copy(source, path, True)

            ' The package is bound to the copied file, so Save writes back to path, and the Using
            ' block disposes the package afterwards.
            Using package As New ExcelPackage(New System.IO.FileInfo(path))

            With package.Workbook.Worksheets(1)
                .Cells("D4").Value = "Sucursal: " & sucursalTxt
                ' The range text is the abbreviated weekday from ToString("ddd") in the current
                ' culture, capitalized by MayusculaPrimerLetra, then the date from
                ' FechaMayusculasMinusculas, once for each end of the range.
                .Cells("D5").Value = "Fechas: " & " del " &
                    Convert.ToDateTime(fechaInicial).ToString("ddd").MayusculaPrimerLetra & ", " &
                    FechaMayusculasMinusculas(fechaInicial) &
                    " al " & Convert.ToDateTime(fechaFinal).ToString("ddd").MayusculaPrimerLetra & ", " &
                    FechaMayusculasMinusculas(fechaFinal)

                ' Row 9 holds the template's formatted sample row. Each product is inserted above
                ' it, so that row keeps sliding down.
                Dim row As Integer = 9
                For Each producto As VentaReporteModel In allProductos
                    .InsertRow(row, 1)
                    ' After InsertRow the template row has moved to row + 1. Copying A:J from
                    ' there into the new blank row gives it the template's formats before the
                    ' values are written.
                    .Cells("A" & row + 1 & ":J" & row + 1).Copy(.Cells("A" & row & ":J" & row))

                    .Cells(row, 2).Value = FechaHoraMayusculasMinusculas(producto.Fecha)
                    .Cells(row, 3).Value = producto.SucursalTxt
                    .Cells(row, 4).Value = producto.Ticket
                    .Cells(row, 5).Value = producto.CategoriaTxt
                    .Cells(row, 6).Value = producto.CodigoProducto
                    .Cells(row, 7).Value = producto.ProductoTxt
                    .Cells(row, 8).Value = producto.UsuarioWeb
                    .Cells(row, 9).Value = producto.PuntosAcumulados
                    row = row + 1
                Next

                ' When the loop ends the template row sits at row, so the total lands two rows
                ' below it in column I. For three products, rows 9 to 11 are filled, row is 12 and
                ' the total goes to I14. An empty list gives 0 in I11.
                .Cells(row + 2, 9).Value = allProductos.Select(Function(a) a.PuntosAcumulados).Sum
            End With

            With package.Workbook.Worksheets(2)
                .Cells("D4").Value = "Sucursal: " & sucursalTxt
                .Cells("D5").Value = "Fechas: " & " del " &
                    Convert.ToDateTime(fechaInicial).ToString("ddd").MayusculaPrimerLetra & ", " &
                    FechaMayusculasMinusculas(fechaInicial) &
                    " al " & Convert.ToDateTime(fechaFinal).ToString("ddd").MayusculaPrimerLetra & ", " &
                    FechaMayusculasMinusculas(fechaFinal)

                ' Categories are ordered by OrdenCategoria before Distinct. Distinct compares the
                ' anonymous objects on both Key fields and keeps first occurrences, so the summary
                ' follows category order. One IdCategoria with two different names would give two
                ' rows.
                Dim aux = allProductos.OrderBy(Function(p) p.OrdenCategoria).Select(Function(p) New With {Key p.IdCategoria, Key p.CategoriaTxt}).Distinct.ToList

                ' The summary sheet's template row is at 10, one lower than on the detail sheet,
                ' and only A:E is copied.
                Dim row As Integer = 10
                For Each item In aux
                    .InsertRow(row, 1)
                    .Cells("A" & row + 1 & ":E" & row + 1).Copy(.Cells("A" & row & ":E" & row))
                    .Cells(row, 2).Value = item.CategoriaTxt
                    ' Each category row sums the points of every product with that IdCategoria.
                    ' DefaultIfEmpty(0) makes an empty match sum to 0.
                    .Cells(row, 3).Value = allProductos.Where(Function(a) a.IdCategoria = item.IdCategoria).Select(Function(a) a.PuntosAcumulados).DefaultIfEmpty(0).Sum
                    row = row + 1
                Next
            End With

            ' Without Save the filled cells are lost and the file at path stays a plain copy of
            ' the template.
            package.Save()
            End Using

        End Sub

        ''' <summary>
        ''' Returns an Excel download of web users whose total points fall in the range selected by
        ''' idPuntaje.
        ''' </summary>
        <HttpGet>
        <Route("reportes/fidelidad/003/{idPuntaje}")>
        Public Function fidelidad003(<FromUri> ByVal idPuntaje As String) As HttpResponseMessage
            ' The timestamp is only precise to the second, so the file in ~/tmp gets a unique
            ' prefix that keeps each request on its own file.
            Dim nombreArchivo As String = "Fidelidad.UsuariosFidelidad." & Now.ToString("yyyyMMddHHmmss") & ".xlsx"
            ' Any accented vowel, ñ or space in the name is mapped to plain ASCII, because the
            ' name is sent unquoted in content-disposition.
            nombreArchivo = nombreArchivo.Replace("ñ", "n")
            nombreArchivo = nombreArchivo.Replace("á", "a")
            nombreArchivo = nombreArchivo.Replace("é", "e")
            nombreArchivo = nombreArchivo.Replace("í", "i")
            nombreArchivo = nombreArchivo.Replace("ó", "o")
            nombreArchivo = nombreArchivo.Replace("ú", "u")
            nombreArchivo = nombreArchivo.Replace(" ", "_") 'Exel stream doesn't like space, ñ

            ' GUID format "N" gives 32 hex digits without hyphens. The GUID is only on the disk
            ' path, while the client sees just nombreArchivo.
            Dim path As String = HttpContext.Current.Server.MapPath("~/tmp/" & System.Guid.NewGuid().ToString("N") & "." & nombreArchivo)

            Dim puntosIni As Integer = 0
            Dim puntosFin As Integer = 0
            Dim puntosTxt As String = ""

            ' Bounds are inclusive on both ends, and "0-100" starts at 1, so users with 0 points
            ' appear only under "-". The upper bound 99999 caps "-" and "200". Any other key
            ' leaves both bounds at 0 and puntosTxt empty, which selects only users with exactly 0
            ' points.
            Select Case idPuntaje
                Case "-"
                    puntosIni = 0
                    puntosFin = 99999
                    puntosTxt = "Todos"
                Case "0-100"
                    puntosIni = 1
                    puntosFin = 100
                    puntosTxt = "0 a 100 puntos"
                Case "101-200"
                    puntosIni = 101
                    puntosFin = 200
                    puntosTxt = "101 a 200 puntos"
                Case "200"
                    puntosIni = 201
                    puntosFin = 99999
                    puntosTxt = "Más de 200 puntos"
            End Select
            ' The range and the Email <> "-" filter run in the database, and the first ToList
            ' executes the query. Ordering by Folio and mapping to UsuarioWebModel then happen in
            ' memory. ColoniaTxt, MunicipioTxt and EstadoTxt come from the Colonia1, Municipio and
            ' Estado navigation properties.
            Dim allUsuarios = (From uWeb In _dbEntities.UsuarioWeb
                               Where uWeb.PuntosTotales >= puntosIni And uWeb.PuntosTotales <= puntosFin And uWeb.Email <> "-"
                               Select uWeb.Folio, uWeb.Nombre, uWeb.CodigoPostal, uWeb.Colonia, uWeb.IdColonia, ColoniaTxt = uWeb.Colonia1.Nombre, MunicipioTxt = uWeb.Municipio.Nombre, EstadoTxt = uWeb.Estado.Nombre, uWeb.PuntosTotales).ToList.OrderBy(Function(w) w.Folio).
                                    Select(Function(uWeb) New UsuarioWebModel With
                                    {
                                        .Folio = uWeb.Folio,
                                        .Nombre = uWeb.Nombre,
                                        .CodigoPostal = uWeb.CodigoPostal,
                                        .Colonia = uWeb.Colonia,
                                        .IdColonia = uWeb.IdColonia,
                                        .ColoniaTxt = uWeb.ColoniaTxt,
                                        .MunicipioTxt = uWeb.MunicipioTxt,
                                        .EstadoTxt = uWeb.EstadoTxt,
                                        .PuntosTotales = uWeb.PuntosTotales
                                    }).ToList

            ' The file at path must exist when this returns, because FileMode.Open below throws if
            ' it does not.
            usuariosWebDoExcel(path, puntosTxt, allUsuarios)

            ' The stream stays open after the method returns. StreamContent reads it when the
            ' response is sent and closes it when the response is disposed.
            Dim stream As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read, 4096, FileOptions.DeleteOnClose)
            ' The stream was opened with DeleteOnClose, so the temporary workbook is removed once
            ' the disposed response closes it. Until then FileShare.Read still allows other
            ' readers.
            Dim result As HttpResponseMessage

            result = New HttpResponseMessage(HttpStatusCode.OK)

            Dim streamContent As StreamContent = New StreamContent(stream)
            result.Content = streamContent

            ' This is the MIME type for .xlsx workbooks, so clients treat the download as a
            ' spreadsheet.
            result.Content.Headers.ContentType = New MediaTypeHeaderValue("application/vnd.openxmlformats-officedocument.spreadsheetml.sheet")
            result.Content.Headers.Add("content-disposition", "attachment; filename=" & nombreArchivo)
            Return result

        End Function

        ''' <summary>
        ''' Follows the same steps and cell layout as puntosOtorgadosPorFechaSucursalDoExcel, but
        ''' starts from the redeemed-products template and writes and totals PuntosCanjeados instead
        ''' of PuntosAcumulados.
        ''' </summary>
        Private Sub productosCanjeadosPorFechaSucursalDoExcel(ByVal path As String,
                                                              ByVal sucursalTxt As String, ByVal fechaInicial As DateTime, ByVal fechaFinal As DateTime,
                                                              ByVal allProductos As List(Of VentaReporteModel))

            'Source file in application.
            Dim source As String = HttpContext.Current.Server.MapPath("~/templates/Fidelidad.ProductosCanjeados.v01.xlsx")

            If System.IO.File.Exists(path) Then
                System.IO.File.Delete(path)
            End If
            File.Copy(source, path, True)

            Using package As New ExcelPackage(New System.IO.FileInfo(path))

            With package.Workbook.Worksheets(1)
                .Cells("D4").Value = "Sucursal: " & sucursalTxt
                .Cells("D5").Value = "Fechas: " & " del " &
                    Convert.ToDateTime(fechaInicial).ToString("ddd").MayusculaPrimerLetra & ", " &
                    FechaMayusculasMinusculas(fechaInicial) &
                    " al " & Convert.ToDateTime(fechaFinal).ToString("ddd").MayusculaPrimerLetra & ", " &
                    FechaMayusculasMinusculas(fechaFinal)

                Dim row As Integer = 9
                For Each producto As VentaReporteModel In allProductos
                    .InsertRow(row, 1)
                    ' As on the earned-points sheet, the shifted template row at row + 1 supplies
                    ' the formats for the newly inserted row.
                    .Cells("A" & row + 1 & ":J" & row + 1).Copy(.Cells("A" & row & ":J" & row))

                    .Cells(row, 2).Value = FechaHoraMayusculasMinusculas(producto.Fecha)
                    .Cells(row, 3).Value = producto.SucursalTxt
                    .Cells(row, 4).Value = producto.Ticket
                    .Cells(row, 5).Value = producto.CategoriaTxt
                    .Cells(row, 6).Value = producto.CodigoProducto
                    .Cells(row, 7).Value = producto.ProductoTxt
                    .Cells(row, 8).Value = producto.UsuarioWeb
                    .Cells(row, 9).Value = producto.PuntosCanjeados
                    row = row + 1
                Next

                ' The grand total of redeemed points goes two rows below the trailing template
                ' row, in column I.
                .Cells(row + 2, 9).Value = allProductos.Select(Function(a) a.PuntosCanjeados).Sum
            End With

            With package.Workbook.Worksheets(2)
                .Cells("D4").Value = "Sucursal: " & sucursalTxt
                .Cells("D5").Value = "Fechas: " & " del " &
                    Convert.ToDateTime(fechaInicial).ToString("ddd").MayusculaPrimerLetra & ", " &
                    FechaMayusculasMinusculas(fechaInicial) &
                    " al " & Convert.ToDateTime(fechaFinal).ToString("ddd").MayusculaPrimerLetra & ", " &
                    FechaMayusculasMinusculas(fechaFinal)

                ' Builds one summary row per distinct IdCategoria and CategoriaTxt pair, in
                ' OrdenCategoria order.
                Dim aux = allProductos.OrderBy(Function(p) p.OrdenCategoria).Select(Function(p) New With {Key p.IdCategoria, Key p.CategoriaTxt}).Distinct.ToList

                Dim row As Integer = 10
                For Each item In aux
                    .InsertRow(row, 1)
                    .Cells("A" & row + 1 & ":E" & row + 1).Copy(.Cells("A" & row & ":E" & row))
                    .Cells(row, 2).Value = item.CategoriaTxt
                    ' Sums redeemed points per category, and DefaultIfEmpty(0) turns an empty
                    ' match into 0.
                    .Cells(row, 3).Value = allProductos.Where(Function(a) a.IdCategoria = item.IdCategoria).Select(Function(a) a.PuntosCanjeados).DefaultIfEmpty(0).Sum
                    row = row + 1
                Next
            End With

            ' Saves both sheets back to path before the package is disposed.
            package.Save()
            End Using

        End Sub

#End Region

    End Class

End Namespace
