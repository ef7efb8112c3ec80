' Builds two Excel reports, one for a branch transfer and one for an order, and returns each as a
' downloaded attachment. Each endpoint loads its record, builds a file name from its date and the
' current time, and fills a temporary workbook under ~/tmp. The transfer workbook is filled by
' traspasoDoExcel and the order workbook by pedidoDoExcel. Each temporary file is opened with
' DeleteOnClose, so it is removed once the response stream is disposed.
Imports System.IO
Imports System.Net.Http.Headers
Imports System.Web
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports OfficeOpenXml
Imports OfficeOpenXml.Table
Imports System.Web.Hosting
Imports AlraTec.PoS.WebAPI.Models
Imports SKIA.FuncionesComunes.v14

Namespace Controllers
    Partial Public Class ReporteController
        Inherits System.Web.Http.ApiController

#Region "Traspaso Sucursal"

        ' GET: reportes/traspasoSucursal/idSucursal/idTraspasoSuc
        <HttpGet>
        <Route("reportes/traspasoSucursal/{idSucursal}/{idTraspasoSuc}")>
        Public Function traspasoSucursal(<FromUri> idSucursal As String, <FromUri> idTraspasoSuc As String) As Net.Http.HttpResponseMessage
            ' traer traspaso completo
            Dim traspaso = (From i In _dbEntities.TraspasoSucursal Where i.IdTraspasoSucursal = idTraspasoSuc Select i).Single

            ' The period is the two-digit day followed by the abbreviated month and year with dots
            ' removed. The month text is passed through Texto.MayusculaPrimerLetra after the dots
            ' are stripped.
            Dim periodo As String
            periodo = Convert.ToDateTime(traspaso.FechaTraspaso).ToString("dd")
            periodo += Texto.MayusculaPrimerLetra(Convert.ToDateTime(traspaso.FechaTraspaso).ToString("MMMyyyy").Replace(".", ""))

            ' Sucursal1 is the origin branch, as the sheet labels show. The timestamp to the
            ' second keeps repeated requests for the same transfer from colliding on one file
            ' name.
            Dim nombre As String = "Traspaso." & traspaso.IdTraspasoSucursal & "." & traspaso.IdAlmacenOrigen & "-" & traspaso.Sucursal1.Nombre.Replace(" ", "_") & "." & periodo & "." & Now.ToString("yyyyMMddHHmmss") & ".xlsx"
            ' Only lowercase accented letters and spaces are replaced; the content-disposition
            ' header value below quotes and encodes any other character of the name.
            nombre = nombre.Replace("ñ", "n")
            nombre = nombre.Replace("á", "a")
            nombre = nombre.Replace("é", "e")
            nombre = nombre.Replace("í", "i")
            nombre = nombre.Replace("ó", "o")
            nombre = nombre.Replace("ú", "u")
            nombre = nombre.Replace(" ", "_")
            ' MapPath goes through HttpContext.Current, so this must run on the request thread.
            Dim path = HttpContext.Current.Server.MapPath("~/tmp/" & nombre)

            Dim traspasoCtrl = New TraspasoController()
            Dim productos = traspasoCtrl.getAllTraspasoSucProductos(idTraspasoSuc)
            traspasoDoExcel(path, traspaso, productos)

            ' DeleteOnClose removes the temporary file when StreamContent disposes the stream
            ' after the response is sent. For that reason the file must not be opened elsewhere
            ' without sharing.
            Dim stream = New FileStream(path, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read, 4096, IO.FileOptions.DeleteOnClose)
            Dim msg As Net.Http.HttpResponseMessage = New Net.Http.HttpResponseMessage(Net.HttpStatusCode.OK)
            msg.Content = New Net.Http.StreamContent(stream)
            msg.Content.Headers.ContentType = New MediaTypeHeaderValue("application/vnd.openxmlformats-officedocument.spreadsheetml.sheet")
            msg.Content.Headers.ContentDisposition = New ContentDispositionHeaderValue("attachment") With {.FileName = nombre}
            Return msg
        End Function

        ''' <summary>
        ''' Copies the template to path, opens the copy, fills the header and both sheets, and saves
        ''' it. The caller then streams the file from path.
        ''' </summary>
        Private Sub traspasoDoExcel(path As String, traspaso As TraspasoSucursal, allProductos As List(Of ProductoTraspasoModel))
            Dim pathTemplate As String = HttpContext.Current.Server.MapPath("~/templates/traspaso.v01.xlsx")

            If File.Exists(path) Then
                File.Delete(path)
            End If

            ' Every report starts from an unchanged copy of the template, so the template's own
            ' data rows are never altered.
            File.Copy(pathTemplate, path, True)
            Using package As New ExcelPackage(New FileInfo(path))

            Dim fecha = Convert.ToDateTime(traspaso.FechaTraspaso)
            Dim fechaTxt = Texto.MayusculaPrimerLetra(fecha.ToString("ddd")) & ", " + GlobalFunctions.FechaMayusculasMinusculas(traspaso.FechaTraspaso)

            ' Index 1 selects the per-product sheet and index 2 the per-category sheet.
            Dim ws As ExcelWorksheet = package.Workbook.Worksheets(1)
            ws.Cells!D4.Value = "Fecha: " & fechaTxt
            ws.Cells!D5.Value = "Folio: " & traspaso.Folio & " (" & traspaso.IdTraspasoSucursal & ")"
            ws.Cells!D6.Value = "Origen: " & traspaso.Sucursal1.IdAlmacen & " - " & traspaso.Sucursal1.Nombre
            ws.Cells!D7.Value = "Destino: " & traspaso.Sucursal.IdAlmacen & " - " & traspaso.Sucursal.Nombre

            ' Each pass inserts a blank row at ifil, which pushes the template row down one place.
            ' It then copies that template row, now at ifil+1, back over the new row so the
            ' formatting repeats. With three products, rows 11 to 13 are filled and the template
            ' row ends at row 14.
            Dim ifil = 11
            For Each item In allProductos
                ws.InsertRow(ifil, 1)

                ws.Cells("A" & ifil + 1 & ":H" & ifil + 1).Copy(ws.Cells("A" & ifil & ":H" & ifil))

                ws.Cells(ifil, 2).Value = item.CategoriaTxt
                ws.Cells(ifil, 3).Value = item.CodigoProducto
                ws.Cells(ifil, 4).Value = item.ProductoTxt
                ws.Cells(ifil, 5).Value = item.CantidadTraspaso

                ifil += 1
            Next

            Dim wsDet As ExcelWorksheet = package.Workbook.Worksheets(2)
            wsDet.Cells!D4.Value = "Fecha: " & fechaTxt
            wsDet.Cells!D5.Value = "Folio: " & traspaso.Folio & " (" & traspaso.IdTraspasoSucursal & ")"
            wsDet.Cells!D6.Value = "Origen: " & traspaso.Sucursal1.IdAlmacen & " - " & traspaso.Sucursal1.Nombre
            wsDet.Cells!D7.Value = "Destino: " & traspaso.Sucursal.IdAlmacen & " - " & traspaso.Sucursal.Nombre

            ' The anonymous type with Key fields makes Distinct compare on id and text. Distinct
            ' keeps first-occurrence order, so the categories stay ordered by OrdenCategoria.
            Dim categorias = (From p In allProductos Order By p.OrdenCategoria Select New With {Key .IdCategoria = p.IdCategoria, Key .CategoriaTxt = p.CategoriaTxt}).Distinct.ToList

            ' The category sheet's data starts one row lower and copies only columns A to E.
            ifil = 12
            For Each cat In categorias
                wsDet.InsertRow(ifil, 1)

                wsDet.Cells("A" & ifil + 1 & ":E" & ifil + 1).Copy(wsDet.Cells("A" & ifil & ":E" & ifil))

                wsDet.Cells(ifil, 2).Value = cat.CategoriaTxt
                ' Sums the transferred quantity of every product in this category. Since each
                ' category comes from allProductos, the set is never empty.
                wsDet.Cells(ifil, 3).Value = (From p In allProductos Where p.IdCategoria = cat.IdCategoria).Select(Function(a) a.CantidadTraspaso).DefaultIfEmpty().Sum()

                ifil += 1
            Next

            ' Writes the workbook back to path, where the caller opens it for streaming.
            package.Save()
            End Using
        End Sub

#End Region

#Region "Pedidos"

        ' GET: reportes/pedido/idSucursal/folio
        <HttpGet>
        <Route("reportes/pedido/{idSucursal}/{folio}")>
        Public Function pedido(<FromUri> idSucursal As String, <FromUri> folio As String) As Net.Http.HttpResponseMessage
            ' traer pedido completo
            Dim pedidoSel As New Pedido

            ' On the central server, the order is read through the named connection with a
            ' 300-second command timeout. If neither setting is true, pedidoSel stays the new
            ' empty Pedido. Single throws unless exactly one order has this folio.
            If My.Settings.ServidorCentral Then
                Dim db = New AlraTecPoSEntities("AlraTecAlmacenCnx")
                db.Database.CommandTimeout = 300

                pedidoSel = (From p In db.Pedido Where p.Folio = folio Select p).Single
            ElseIf My.Settings.ServidorSucursal Then
                pedidoSel = (From p In _dbEntities.Pedido Where p.Folio = folio Select p).Single
            End If

            Dim periodo As String
            periodo = Convert.ToDateTime(pedidoSel.Fecha).ToString("dd")
            periodo += Texto.MayusculaPrimerLetra(Convert.ToDateTime(pedidoSel.Fecha).ToString("MMMyyyy").Replace(".", ""))

            Dim nombre As String = "Pedido." & pedidoSel.Folio & "." & periodo & "." & Now.ToString("yyyyMMddHHmmss") & ".xlsx"
            nombre = nombre.Replace("ñ", "n")
            nombre = nombre.Replace("á", "a")
            nombre = nombre.Replace("é", "e")
            nombre = nombre.Replace("í", "i")
            nombre = nombre.Replace("ó", "o")
            nombre = nombre.Replace("ú", "u")
            nombre = nombre.Replace(" ", "_")
            Dim path = HttpContext.Current.Server.MapPath("~/tmp/" & nombre)

            Dim pedidoCtrl = New PedidoController()
            Dim productos = pedidoCtrl.getAllProductos2(idSucursal, pedidoSel.IdPedido, pedidoSel.IdTipoTemporada, pedidoSel.IdTipoNivel, "")
            ' Only products with a positive ordered quantity are kept, sorted by product code.
            productos = (From p In productos Where p.CantidadPedido > 0).OrderBy(Function(p) p.CodigoProducto).Select(Function(p) p).ToList
            ' The branch label is "IdAlmacen - Nombre" and is always read from _dbEntities, even
            ' when the order came from the central connection.
            Dim sucursal As String = (From s In _dbEntities.Sucursal Where s.IdSucursal = pedidoSel.IdSucursal Select String.Concat(s.IdAlmacen, " - ", s.Nombre)).Single
            pedidoDoExcel(path, pedidoSel, productos, sucursal)

            Dim stream = New FileStream(path, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read, 4096, IO.FileOptions.DeleteOnClose)
            Dim msg As Net.Http.HttpResponseMessage = New Net.Http.HttpResponseMessage(Net.HttpStatusCode.OK)
            msg.Content = New Net.Http.StreamContent(stream)
            msg.Content.Headers.ContentType = New MediaTypeHeaderValue("application/vnd.openxmlformats-officedocument.spreadsheetml.sheet")
            msg.Content.Headers.Add("content-disposition", "attachment; filename=" & nombre)
            Return msg
        End Function

#End Region

    End Class

End Namespace
