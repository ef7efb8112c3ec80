Imports System.Collections.Generic
Imports System.Data.Entity
Imports System.IO
Imports System.Linq
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Web
Imports System.Web.Http
Imports System.Web.Http.Description
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports Newtonsoft.Json
Imports System.Math
Imports OfficeOpenXml
Imports SKIA.FuncionesComunes.v14
Imports AlraTec.PoS.CFDI
Imports AlraTec.PoS.CFDI_v4
Imports System.IO.Compression
Imports System.ServiceModel
Imports SKIA.PrintTicket

Namespace Controllers
    Partial Public Class ReporteController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' Builds a spreadsheet of stock write-offs ("bajas") for a branch or group of branches
        ''' over a date range and returns it as a download. First it picks a label and a set of
        ''' branch ids from idSucursal. Then it loads every Baja in the range for those ids and
        ''' collects each one's product lines through BajaController. It fills the template through
        ''' bajasPorFechaSucursalDoExcel and streams the temporary file back.
        ''' </summary>
        <System.Web.Http.Route("reportes/bajasPorFechaSucursal/{idSucursal}/{fechaInicialTxt}/{fechaFinalTxt}/{idUsuario}")>
        <System.Web.Http.HttpGet>
        Public Function bajasPorFechaSucursal(<System.Web.Http.FromUri> ByVal idSucursal As String,
                                              <System.Web.Http.FromUri> ByVal fechaInicialTxt As String,
                                              <System.Web.Http.FromUri> ByVal fechaFinalTxt As String,
                                               <System.Web.Http.FromUri> ByVal idUsuario As Integer) As System.Net.Http.HttpResponseMessage
            Dim sucursalTxt As String = ""

            ' "000" selects all branches. The label "Todas" is used only in the file name, because
            ' sucursalTxt is rebuilt as a list of branch names before the sheet is written.
            If idSucursal = "000" Then
                sucursalTxt = "Todas"
            Else
                ' SingleOrDefault yields Nothing when no branch has this id and throws when more
                ' than one does.
                Dim s As Sucursal = Me._dbEntities.Sucursal.Where(Function(s1) s1.IdSucursal = idSucursal).Select(Function(s2) s2).SingleOrDefault
                If s Is Nothing Then
                    ' A value that is not a branch id may still be a group code: "PLS", or an id
                    ' containing ":" whose part after the first colon is a concession id.
                    If idSucursal = "PLS" Then
                        sucursalTxt = "Sucursales PLS"
                    ElseIf idSucursal.Contains(":") Then
                        Dim idConcesion As String = idSucursal.Split(":")(1)
                        ' If no concession has that id, the label falls back to the raw id, so
                        ' "C:12" with no match is shown as "12".
                        sucursalTxt = If(Me._dbEntities.Concesion.Where(Function(c1) c1.IdConcesion = idConcesion).Select(Function(c2) c2.Nombre).SingleOrDefault, idConcesion)
                    Else
                        sucursalTxt = idSucursal
                    End If
                Else
                    sucursalTxt = s.IdAlmacen & " - " & s.Nombre
                End If
            End If


            Dim fechaInicial As Date = GlobalFunctions.DateFromWebApp(fechaInicialTxt)
            Dim fechaFinal As Date = GlobalFunctions.DateFromWebApp(fechaFinalTxt)

            ' The label becomes file-name friendly, so "A01 - Centro" turns into "A01-Centro".
            ' Month abbreviations are upper-cased and stripped of dots, which some cultures add.
            ' The seconds-level timestamp makes requests in different seconds produce different
            ' names.
            Dim filename As String = "BajasPorFechaSucursal." & sucursalTxt.Replace(" - ", "-").Replace(" ", "_") & "." & fechaInicial.ToString("yyyyMMMdd").ToUpper.Replace(".", "") & "-" & fechaFinal.ToString("yyyyMMMdd").ToUpper.Replace(".", "") & "." & Now.ToString("yyyyMMddHHmmss") & ".xlsx"
            ' Only these lowercase accented letters are mapped; uppercase ones pass through
            ' unchanged.
            filename = filename.Replace("ñ", "n")
            filename = filename.Replace("á", "a")
            filename = filename.Replace("é", "e")
            filename = filename.Replace("í", "i")
            filename = filename.Replace("ó", "o")
            filename = filename.Replace("ú", "u")
            filename = filename.Replace(" ", "_")

            Dim tmpPath As String = HttpContext.Current.Server.MapPath("~/tmp/" & filename)

            ' The query uses Fecha < fechaFinal + 1 day. When the final date is at midnight, this
            ' keeps every time of day on that final date.
            Dim fechaFinal2 As Date = fechaFinal.AddDays(1)

            Dim allSucursalesId As List(Of String) = New List(Of String)

            If idSucursal = "000" Then
                Dim sucursalCtrl = New SucursalController()
                ' Branches come from the user's active branches with "PLS" excluded. Their names
                ' are joined as "Name1, Name2" and replace the "Todas" label on both sheets.
                Dim allSucursales As List(Of SucursalModel) = sucursalCtrl.getAllSucursalesActivas2(idUsuario).Where(Function(s) s.IdSucursal <> "PLS").Select(Function(s) s).ToList
                sucursalTxt = ""
                For Each s As SucursalModel In allSucursales
                    allSucursalesId.Add(s.IdSucursal)
                    If sucursalTxt.Length > 0 Then
                        sucursalTxt = sucursalTxt & ", "
                    End If
                    sucursalTxt = sucursalTxt & s.Nombre
                Next
            ElseIf idSucursal = "PLS" Then
                Dim sucursalCtrl = New SucursalController()
                ' For "PLS", the set is the user's active branches whose id starts with "A".
                Dim allSucursales As List(Of SucursalModel) = sucursalCtrl.getAllSucursalesActivas2(idUsuario).Where(Function(s) s.IdSucursal.StartsWith("A")).Select(Function(s) s).ToList
                For Each s As SucursalModel In allSucursales
                    allSucursalesId.Add(s.IdSucursal)
                Next
            ElseIf idSucursal.Contains("C:") Then
                ' Only ids containing "C:" reach this branch. Other colon ids fall through to the
                ' single-id case below.
                Dim idConcesion As String = idSucursal.Split(":")(1)
                Dim sucursalCtrl = New SucursalController()
                Dim allSucursales As List(Of SucursalModel) = sucursalCtrl.getAllSucursalesActivas2(idUsuario).Where(Function(s) s.IdConcesion = idConcesion).Select(Function(s) s).ToList
                For Each s As SucursalModel In allSucursales
                    allSucursalesId.Add(s.IdSucursal)
                Next
            Else
                ' An unknown id still gives a file. It just has no data rows, because no Baja
                ' matches it.
                allSucursalesId.Add(idSucursal)
            End If

            Dim allBajas As List(Of Baja) = Me._dbEntities.Baja.Where(Function(i) i.Fecha >= fechaInicial AndAlso i.Fecha < fechaFinal2 AndAlso allSucursalesId.Contains(i.IdSucursal)).Select(Function(i) i).ToList

            Dim bajaCtrl As BajaController = New BajaController
            Dim allProductos As New List(Of ProductoBajaModel)
            ' Each Baja triggers its own product lookup, and the lines are appended in the order
            ' the Bajas were returned.
            For Each b As Baja In allBajas
                Dim temp As List(Of ProductoBajaModel) = bajaCtrl.getAllBajaProductos(b.IdBaja)
                allProductos.AddRange(temp)
            Next

            ' The file must be fully written and saved before the stream below opens it.
            bajasPorFechaSucursalDoExcel(tmpPath, sucursalTxt, fechaInicial, fechaFinal, allProductos)

            ' DeleteOnClose removes the temporary file once the response has been sent and the
            ' stream closed. The stream must stay open because StreamContent reads it lazily.
            Dim stream As FileStream = New IO.FileStream(tmpPath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read, 4096, IO.FileOptions.DeleteOnClose)
            Dim result As HttpResponseMessage = New HttpResponseMessage(HttpStatusCode.OK)

            result.Content = New StreamContent(stream)
            result.Content.Headers.ContentType = New System.Net.Http.Headers.MediaTypeHeaderValue("application/vnd.openxmlformats-officedocument.spreadsheetml.sheet")
            result.Content.Headers.ContentDisposition = New System.Net.Http.Headers.ContentDispositionHeaderValue("attachment") With {.FileName = filename}

            Return result
        End Function
        ''' <summary>
        ''' Rebuilds the report from the template. Sheet 1 gets one row per product line starting at
        ''' row 9. Sheet 2 gets one row per category starting at row 10, with the total quantity
        ''' written off.
        ''' </summary>
        Private Sub bajasPorFechaSucursalDoExcel(ByVal path As String, ByVal sucursalTxt As String, ByVal fechaInicial As Date, ByVal fechaFinal As Date, ByVal allProductos As List(Of ProductoBajaModel))
            Dim templatePath As String = HttpContext.Current.Server.MapPath("~/templates/BajasPorFechaSucursal.v01.xlsx")

            ' Copying over any earlier file means every report starts from the untouched template.
            If IO.File.Exists(path) = True Then IO.File.Delete(path)
            IO.File.Copy(templatePath, path, True)

            Dim fiExcel As FileInfo = New FileInfo(path)
            Using pExcel As ExcelPackage = New ExcelPackage(fiExcel)
            Dim wbExcel As ExcelWorkbook = pExcel.Workbook
            Dim wsExcel As ExcelWorksheet = wbExcel.Worksheets(1)
            wsExcel.Cells("E4").Value = "Sucursal: " & sucursalTxt
            ' "ddd" gives the weekday abbreviation in the current thread culture.
            wsExcel.Cells("E5").Value = "Fechas:  del " & Texto.MayusculaPrimerLetra(Convert.ToDateTime(fechaInicial).ToString("ddd")) & ", " & GlobalFunctions.FechaMayusculasMinusculas(fechaInicial) & " al " & Texto.MayusculaPrimerLetra(Convert.ToDateTime(fechaFinal).ToString("ddd")) & ", " & GlobalFunctions.FechaMayusculasMinusculas(fechaFinal)

            Dim rowIndex As Integer = 9

            For Each p As ProductoBajaModel In allProductos
                ' Inserting at rowIndex pushes the template row down, and the copy pulls its
                ' formatting back up. With 2 lines, data fills rows 9 and 10 and the template ends
                ' at row 11.
                wsExcel.InsertRow(rowIndex, 1)
                wsExcel.Cells("A" & rowIndex + 1 & ":J" & rowIndex + 1).Copy(wsExcel.Cells("A" & rowIndex & ":J" & rowIndex))

                wsExcel.Cells(rowIndex, 2).Value = GlobalFunctions.FechaMayusculasMinusculas(p.Fecha)
                wsExcel.Cells(rowIndex, 3).Value = p.IdBaja
                wsExcel.Cells(rowIndex, 4).Value = p.Folio
                wsExcel.Cells(rowIndex, 5).Value = p.UsuarioCreacion
                wsExcel.Cells(rowIndex, 6).Value = p.CategoriaTxt
                wsExcel.Cells(rowIndex, 7).Value = p.CodigoProducto
                wsExcel.Cells(rowIndex, 8).Value = p.ProductoTxt
                wsExcel.Cells(rowIndex, 9).Value = p.CantidadBaja
                wsExcel.Cells(rowIndex, 10).Value = p.TipoBajaTxt

                rowIndex = rowIndex + 1
            Next

            wsExcel = wbExcel.Worksheets(2)
            wsExcel.Cells("D4").Value = "Sucursal: " & sucursalTxt
            wsExcel.Cells("D5").Value = "Fechas:  del " & Texto.MayusculaPrimerLetra(Convert.ToDateTime(fechaInicial).ToString("ddd")) & ", " & GlobalFunctions.FechaMayusculasMinusculas(fechaInicial) & " al " & Texto.MayusculaPrimerLetra(Convert.ToDateTime(fechaFinal).ToString("ddd")) & ", " & GlobalFunctions.FechaMayusculasMinusculas(fechaFinal)

            ' Distinct on the Key fields keeps one entry per (IdCategoria, CategoriaTxt) pair. The
            ' input is ordered by OrdenCategoria first.
            Dim allCategorias = allProductos.OrderBy(Function(p) p.OrdenCategoria).Select(Function(p) New With {Key p.IdCategoria, Key p.CategoriaTxt}).Distinct.ToList
            rowIndex = 10
            For Each t In allCategorias
                wsExcel.InsertRow(rowIndex, 1)
                wsExcel.Cells("A" & rowIndex + 1 & ":E" & rowIndex + 1).Copy(wsExcel.Cells("A" & rowIndex & ":E" & rowIndex))

                wsExcel.Cells(rowIndex, 2).Value = t.CategoriaTxt
                ' This sums CantidadBaja per category; for example, lines of 3 and 2 give 5.
                ' DefaultIfEmpty makes a category with no lines come out as 0.
                wsExcel.Cells(rowIndex, 3).Value = allProductos.Where(Function(a) a.IdCategoria = t.IdCategoria).Select(Function(a) a.CantidadBaja).DefaultIfEmpty.Sum

                rowIndex = rowIndex + 1
            Next

            ' Nothing reaches the file until Save runs.
            pExcel.Save()
            End Using
        End Sub

    End Class
End Namespace
