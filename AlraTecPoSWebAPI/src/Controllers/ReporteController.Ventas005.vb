Imports System.Data.Entity
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Web.Http
Imports System.Web.Http.Description
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports OfficeOpenXml

Namespace Controllers
    Partial Public Class ReporteController
        Inherits System.Web.Http.ApiController

#Region "Ventas 005"
        ''' <summary>
        ''' Builds a per-product sales report for a branch selection and date range. It fills a temp
        ''' workbook through ventas005DoExcel and returns that file as a download.
        ''' </summary>
        <HttpGet>
        <Route("reportes/ventas/005/{idSucursal}/{fechaInicialTxt}/{fechaFinalTxt}/{idUsuario}")>
        Public Function ventas005(<FromUri> idSucursal As String, <FromUri> fechaInicialTxt As String, <FromUri> fechaFinalTxt As String, <FromUri> idUsuario As Integer) As HttpResponseMessage
            Dim sucursalTxt As String = ""
            ' The text set here feeds both the file name and the sheet header. For "000" it is
            ' replaced after the file name is built, so the name says "Todas" while the header
            ' lists the branch names.
            If idSucursal = "000" Then
                sucursalTxt = "Todas"
            Else
                ' SingleOrDefault gives Nothing when no branch has this id, which sends the id to
                ' the PLS and concession checks.
                Dim sucursal As Sucursal = _dbEntities.Sucursal.Where(Function(s) s.IdSucursal = idSucursal).Select(Function(s) s).SingleOrDefault
                If sucursal Is Nothing Then
                    If idSucursal = "PLS" Then
                        sucursalTxt = "Sucursales PLS"
                    ElseIf idSucursal.Contains(":") Then
                        ' The concession id is the text after the first colon, so "C:12" gives
                        ' "12". When no concession has that id, the bare id is shown instead.
                        Dim ConcesionId As String = idSucursal.Split(":")(1)
                        sucursalTxt = If(_dbEntities.Concesion.Where(Function(c) c.IdConcesion = ConcesionId).Select(Function(c) c.Nombre).SingleOrDefault(), ConcesionId)
                    Else
                        sucursalTxt = idSucursal
                    End If
                Else
                    sucursalTxt = sucursal.IdAlmacen & " - " & sucursal.Nombre
                End If
            End If

            Dim fechaInicial As Date = GlobalFunctions.DateFromWebApp(fechaInicialTxt)
            Dim fechaFinal As Date = GlobalFunctions.DateFromWebApp(fechaFinalTxt)

            ' Branch spacing is compacted, so "01 - Centro" becomes "01-Centro". Periods are
            ' stripped from the month abbreviations, and the timestamp keeps repeated runs from
            ' sharing a name.
            Dim excelFileName As String = "VentasPorProducto." & sucursalTxt.Replace(" - ", "-").Replace(" ", "_") & "." & fechaInicial.ToString("yyyyMMMdd").ToUpper().Replace(".", "") & "-" & fechaFinal.ToString("yyyyMMMdd").ToUpper().Replace(".", "") & "." & Now.ToString("yyyyMMddHHmmss") & ".xlsx"
            ' Only lowercase accented letters are replaced.
            excelFileName = excelFileName.Replace("ñ", "n")
            excelFileName = excelFileName.Replace("á", "a")
            excelFileName = excelFileName.Replace("é", "e")
            excelFileName = excelFileName.Replace("í", "i")
            excelFileName = excelFileName.Replace("ó", "o")
            excelFileName = excelFileName.Replace("ú", "u")
            excelFileName = excelFileName.Replace(" ", "_")
            Dim FullFileName As String = System.Web.HttpContext.Current.Server.MapPath("~/tmp/" & excelFileName)

            ' The end bound is exclusive and one day past fechaFinal, so a sale at 23:59 on the
            ' final day still passes the < test.
            Dim filtroFechaFinal As Date = fechaFinal.AddDays(1)
            ' These ids are the only branches the sales query looks at.
            Dim listaSucursales As List(Of String) = New List(Of String)

            If idSucursal = "000" Then
                Dim scC As New SucursalController
                Dim lista = scC.getAllSucursalesActivas2(idUsuario)
                Dim listaSinTodas = lista.Where(Function(a) a.IdSucursal <> "000").Select(Function(a) a).ToList

                ' The branch names are rebuilt here as a comma-joined list for the sheet header
                ' only.
                sucursalTxt = ""
                For Each s As SucursalModel In listaSinTodas
                    listaSucursales.Add(s.IdSucursal)
                    If sucursalTxt.Length > 0 Then
                        sucursalTxt &= ", "
                    End If
                    sucursalTxt &= s.Nombre
                Next

            ElseIf idSucursal = "PLS" Then
                Dim scC As New SucursalController
                ' Only active branches whose type is "PLS" are included.
                Dim SucursalesPLS = scC.getAllSucursalesActivas2(idUsuario).Where(Function(s) s.IdTipoSucursal = "PLS").Select(Function(s) s).ToList

                For Each sucursal As SucursalModel In SucursalesPLS
                    listaSucursales.Add(sucursal.IdSucursal)
                Next

            ElseIf idSucursal.Contains("C:") Then
                Dim ConcesionID As String = idSucursal.Split(":")(1)
                Dim scC As New SucursalController
                ' Only the active branches whose IdConcesion matches the id after the colon are
                ' included.
                Dim SucursalesPorConcesion = scC.getAllSucursalesActivas2(idUsuario).Where(Function(s) s.IdConcesion = ConcesionID).Select(Function(s) s).ToList
                For Each sucursal In SucursalesPorConcesion
                    listaSucursales.Add(sucursal.IdSucursal)
                Next
            Else
                ' Any other id is used as is. An unknown id matches no sales, which leaves a sheet
                ' with only its header.
                listaSucursales.Add(idSucursal)
            End If
            ' Sales with status "CAN" are excluded. Grouping by code length first and then by code
            ' puts "9" before "10" for numeric codes. CantidadKilos temporarily holds the
            ' product's per-unit weight.
            Dim ventas005Lista As List(Of VentaReporteModel) = _dbEntities.VentaProducto _
                .Where(Function(vp) listaSucursales.Contains(vp.Venta.IdSucursal) And vp.Venta.Fecha >= fechaInicial And vp.Venta.Fecha < filtroFechaFinal And vp.Venta.IdStatus <> "CAN") _
                .GroupBy(Function(vp) New With {
                                .CodigoProducto = vp.Producto.CodigoProducto,
                                .Nombre = vp.Producto.Nombre,
                                .Length = vp.Producto.CodigoProducto.Length,
                                .PesoEnKilos = vp.Producto.PesoEnKilos
                }) _
                .OrderBy(Function(g) g.Key.Length) _
                .ThenBy(Function(g) g.Key.CodigoProducto) _
                .Select(Function(g) New VentaReporteModel With
                           {
                               .ProductoTxt = g.Key.CodigoProducto & " - " & g.Key.Nombre,
                               .Cantidad = CInt(g.Sum(Function(x) x.Cantidad)),
                               .SubtotalAntesDeImpuestos = g.Sum(Function(x) x.SubtotalAntesDeImpuestos),
                               .Subtotal = g.Sum(Function(x) x.Subtotal),
                               .CantidadKilos = g.Key.PesoEnKilos
                           }) _
                .ToList()

            For Each r As VentaReporteModel In ventas005Lista
                ' This turns the per-unit weight into a total: 3 units at 0.5 each give 1.5.
                r.CantidadKilos = r.Cantidad * r.CantidadKilos
            Next

            ' The workbook must be fully saved at FullFileName before it is opened for streaming.
            ventas005DoExcel(FullFileName, sucursalTxt, fechaInicial, fechaFinal, ventas005Lista)

            ' DeleteOnClose removes the temp file once the response stream is closed, so no copies
            ' pile up in ~/tmp.
            Dim stream As New FileStream(FullFileName, FileMode.Open, FileAccess.Read, FileShare.Read, 4096, FileOptions.DeleteOnClose)

            ' Process response.
            Dim response As New HttpResponseMessage(HttpStatusCode.OK)
            response.Content = New StreamContent(stream)

            response.Content.Headers.ContentType = New Headers.MediaTypeHeaderValue("application/vnd.openxmlformats-officedocument.spreadsheetml.sheet")
            ' The attachment disposition makes the browser save the download under the generated
            ' file name.
            response.Content.Headers.ContentDisposition = New Headers.ContentDispositionHeaderValue("attachment") With {.FileName = excelFileName}

            Return response
        End Function
#End Region

    End Class
End Namespace
