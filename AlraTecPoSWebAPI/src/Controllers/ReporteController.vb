Imports Flurl
Imports Flurl.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports Newtonsoft.Json

Imports System.Data.Entity
Imports System.Data.OleDb
Imports System.Drawing
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Web
Imports System.Web.Http


Namespace Controllers
    Partial Public Class ReporteController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' One context per controller instance, shared by every query of both parts of this partial
        ''' class. Web API creates the controller per request, so the context lives for one request.
        ''' </summary>
        Private _dbEntities As New AlraTecPoSEntities

#Region "Métodos"

        ''' <summary>
        ''' Lists the reports the token's user may run, as pairs of two-digit id and "Area &gt;&gt;
        ''' Name" text.
        ''' </summary>
        <HttpGet()>
        <Route("reportes/getAllReportes/{token}")>
        Public Function getAllReportes(<FromUri()> ByVal token As String) As HttpResponseMessage
            Try
                ' resourceName is used only to label the error response.
                Dim resourceName As String = String.Concat("sucursal/getAllReportes/", token)
                Dim direccionIP As String = HttpContext.Current.Request.UserHostAddress

                ' The first validation checks the token against the caller's IP address. A failure
                ' answers 401 with an ErrorModel body.
                If Not GlobalFunctions.ValidateToken(token, True, direccionIP).Valido Then Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, resourceName, "El token es inválido"))
                ' A second validation, without the address check, is made only to read the user
                ' id.
                Dim codigoUsuario As Integer = GlobalFunctions.ValidateToken(token, False, "").IdUsuario

                ' Single requires exactly one profile for the user; none or several throws, and
                ' the Catch below handles it.
                Dim _Perfil As Perfil = (From p In _dbEntities.Perfil
                                       Join up In _dbEntities.UsuarioPerfil On p.IdPerfil Equals up.IdPerfil
                                        Where up.IdUsuario = codigoUsuario
                                         Select p).Single

                Dim dataList = New List(Of ReporteModel)
                ' Either flag unlocks the full list. A user with neither still gets 200 with an
                ' empty list.
                If _Perfil.Administrador OrElse _Perfil.PoSReportesSucursales Then
                    dataList.Add(New ReporteModel With {.IdReporte = "01", .ReporteTxt = "Ventas >> Ventas por Fechas.", .Descripcion = "Detalle de los productos vendidos en un periodo específico en una sucursal."})
                    dataList.Add(New ReporteModel With {.IdReporte = "02", .ReporteTxt = "Ventas >> Ventas por Sucursal.", .Descripcion = "Total de ventas agrupadas por sucursal en un periodo. (No incluye ventas por plataformas UberEats, DidiFood, Rappi)"})
                    dataList.Add(New ReporteModel With {.IdReporte = "03", .ReporteTxt = "Ventas >> Ventas Totales de Todas las Sucursales.", .Descripcion = "Listado de ventas totales en un periodo de todas las sucursales del usuario."})
                    dataList.Add(New ReporteModel With {.IdReporte = "04", .ReporteTxt = "Ventas >> Ventas por Ticket de Todas las Sucursales (Tipo de Pago Separado).", .Descripcion = "Listado de ventas por Ticket en un periodo de todas las sucursales del usuario, con los tipos de pago separados."})
                    dataList.Add(New ReporteModel With {.IdReporte = "05", .ReporteTxt = "Ventas >> Ventas por Producto.", .Descripcion = "Total de ventas agrupadas por producto en un periodo en una sucursal."})
                    dataList.Add(New ReporteModel With {.IdReporte = "06", .ReporteTxt = "Ventas >> Ventas por Categoría.", .Descripcion = "Total de ventas agrupadas por categoría en un periodo en una sucursal."})
                    dataList.Add(New ReporteModel With {.IdReporte = "07", .ReporteTxt = "Ventas >> Ventas por Segmento.", .Descripcion = "Total de ventas agrupadas por segmento en un periodo en una sucursal."})
                    dataList.Add(New ReporteModel With {.IdReporte = "08", .ReporteTxt = "Ventas >> Ventas por Promoción.", .Descripcion = "Detalle de los productos a las cuales se les aplicó una promoción específica en un periodo en una sucursal."})
                    dataList.Add(New ReporteModel With {.IdReporte = "09", .ReporteTxt = "Ventas >> Ventas Canceladas.", .Descripcion = "Detalle de las ventas canceladas en un periodo en una sucursal."})
                    dataList.Add(New ReporteModel With {.IdReporte = "10", .ReporteTxt = "Ventas >> Ventas Canceladas (Formato para Imprimir).", .Descripcion = "Detalle de las ventas canceladas en un periodo en una sucursal (Formato para imprimir)."})
                    dataList.Add(New ReporteModel With {.IdReporte = "11", .ReporteTxt = "Ventas >> Ventas con Info de SAP Business One. (Solo en servidor central)", .Descripcion = "Listado de las ventas y su información en SAP B1 en un periodo en una sucursal."})

                    dataList.Add(New ReporteModel With {.IdReporte = "12", .ReporteTxt = "Facturación >> Facturas.", .Descripcion = "Detalle de las facturas en un periodo en una sucursal."})
                    dataList.Add(New ReporteModel With {.IdReporte = "13", .ReporteTxt = "Facturación >> Facturas (Formato para Imprimir).", .Descripcion = "Detalle de las facturas en un periodo en una sucursal (Formato para imprimir)."})
                    dataList.Add(New ReporteModel With {.IdReporte = "14", .ReporteTxt = "Facturación >> Facturas Canceladas.", .Descripcion = "Listado de facturas canceladas en un periodo en una sucursal."})

                    dataList.Add(New ReporteModel With {.IdReporte = "15", .ReporteTxt = "Existencias >> Existencias de Todas las Sucursales.", .Descripcion = "Listado de existencias por cada sucursal del usuario."})

                    dataList.Add(New ReporteModel With {.IdReporte = "16", .ReporteTxt = "Altas >> Altas por Fecha y Sucursal.", .Descripcion = "Listado de altas por sucursal y rango de fechas."})
                    dataList.Add(New ReporteModel With {.IdReporte = "17", .ReporteTxt = "Bajas >> Bajas por Fecha y Sucursal.", .Descripcion = "Listado de bajas por sucursal y rango de fechas."})

                    dataList.Add(New ReporteModel With {.IdReporte = "18", .ReporteTxt = "Fidelidad >> Puntos Otorgados.", .Descripcion = "Listado de puntos otorgados por sucursal y rango de fechas."})
                    dataList.Add(New ReporteModel With {.IdReporte = "19", .ReporteTxt = "Fidelidad >> Productos Canjeados.", .Descripcion = "Listado de productos canjeados con puntos de fidelidad, por sucursal y rango de fechas."})
                    dataList.Add(New ReporteModel With {.IdReporte = "20", .ReporteTxt = "Fidelidad >> Puntaje de Usuarios.", .Descripcion = "Listado de usuarios de fidelidad con puntaje."})

                    dataList.Add(New ReporteModel With {.IdReporte = "21", .ReporteTxt = "Catálogos >> Catálogo de Productos.", .Descripcion = "Listado de productos activos."})
                End If

                Return Request.CreateResponse(Of List(Of ReporteModel))(HttpStatusCode.OK, dataList)
            Catch ex As Exception
                ' Any exception, including the profile lookup's, is answered with 202 and the bare
                ' message as a string. Clients must therefore check both the status and the body
                ' type.
                Return Request.CreateResponse(Of String)(HttpStatusCode.Accepted, ex.Message.ToString())
            End Try
        End Function

        ''' <summary>
        ''' Builds and downloads one inventory count of one branch as a workbook.
        ''' </summary>
        <HttpGet()>
        <Route("reportes/inventario/{idSucursal}/{idInventario}")>
        Public Function inventario(<FromUri()> ByVal idSucursal As String, <FromUri()> ByVal idInventario As Integer) As HttpResponseMessage
            ' Single requires the inventory id to belong to the given branch; otherwise the
            ' request throws.
            Dim posProd = (From i In _dbEntities.SucursalInventario
                           Where i.IdSucursalInventario = idInventario AndAlso i.IdSucursal = idSucursal
                           Select i).Single

            ' The name part is the day, then the month abbreviation and year with the first letter
            ' capitalized and dots removed, then "." and the hour and minute. For example, day 05
            ' at 14:30 gives "05" + month-year + ".1430". The abbreviation follows the server's
            ' current culture.
            Dim nombreReporte As String = Convert.ToDateTime(posProd.FechaInventario).ToString("dd")
            nombreReporte = String.Concat(nombreReporte, SKIA.FuncionesComunes.v14.Texto.MayusculaPrimerLetra(Convert.ToDateTime(posProd.FechaInventario).ToString("MMMyyyy").Replace(".", "")))
            nombreReporte = String.Concat(nombreReporte, ".", Convert.ToDateTime(posProd.FechaInventario).ToString("HHmm"))

            Dim fileName As String = String.Concat("Inventario.", posProd.Sucursal.IdAlmacen, "-", posProd.Sucursal.Nombre.Replace(" ", "_"), ".", nombreReporte, ".", Now.ToString("yyyyMMddHHmmss"), ".xlsx")
            ' ñ, the lowercase accented vowels and spaces are replaced so the file name in the
            ' header avoids those characters. Uppercase accented letters are left as they are.
            fileName = fileName.Replace("ñ", "n")
            fileName = fileName.Replace("á", "a")
            fileName = fileName.Replace("é", "e")
            fileName = fileName.Replace("í", "i")
            fileName = fileName.Replace("ó", "o")
            fileName = fileName.Replace("ú", "u")
            fileName = fileName.Replace(" ", "_")

            Dim file As String = HttpContext.Current.Server.MapPath(String.Concat("~/tmp/", fileName))
            Dim inventarioController As New InventarioController
            ' The rows come from InventarioController, built with the same branch and inventory
            ' ids.
            Dim productosInventario As List(Of ProductoInventarioModel) = inventarioController.getAllProductos2(idSucursal, idInventario)

            ' The workbook must be fully written at file before it is opened for the response.
            inventarioDoExcel(file, posProd, productosInventario)

            ' DeleteOnClose removes the file under ~/tmp once the response stream is disposed.
            ' FileShare.Read still lets other readers open it meanwhile.
            Dim fs As FileStream = New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.Read, 4096, FileOptions.DeleteOnClose)

            Dim result As HttpResponseMessage = New HttpResponseMessage(HttpStatusCode.OK)
            result.Content = New StreamContent(fs)
            result.Content.Headers.ContentType = New MediaTypeHeaderValue("application/vnd.openxmlformats-officedocument.spreadsheetml.sheet")
            ' ContentDispositionHeaderValue formats the file name for the header, adding quotes
            ' when the name needs them.
            result.Content.Headers.ContentDisposition = New ContentDispositionHeaderValue("attachment") With {.FileName = fileName}

            Return result
        End Function

#End Region
    End Class
End Namespace
